Option Explicit On
Imports Microsoft.Win32

Module md_AcadApp
    Private Declare Function GetVolumeInformation Lib "kernel32" Alias "GetVolumeInformationA" (ByVal lpRootPathName As String, ByVal lpVolumeNameBuffer As String, ByVal nVolumeNameSize As Integer, ByRef lpVolumeSerialNumber As Integer, ByRef lpMaximumComponentLength As Integer, ByRef lpFileSystemFlags As Integer, ByVal lpFileSystemNameBuffer As String, ByVal nFileSystemNameSize As Integer) As Integer
    ''' <summary>
    ''' An empty root means the root of the current directory's drive. The API's return value is
    ''' ignored, so a failed call leaves serial at 0; pGetRegistryKey therefore names its key after
    ''' whichever drive is current.
    ''' </summary>
    Function DriveSerialNumber(ByVal root As String) As Integer
        Dim serial, maxLength, flags As Integer
        If root = "" Then root = System.IO.Path.GetPathRoot(CurDir())
        GetVolumeInformation(root, "", 0, serial, maxLength, flags, "", 0)
        Return serial
    End Function
    Sub ShowModalDialog(ByVal frm As System.Windows.Forms.Form)
        Call frm.ShowDialog()
    End Sub

End Module
