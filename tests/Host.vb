''' <summary>
''' What the calling app does before it uses AlviRio, anew for each test: the registry key that
''' Windows always has, no app registered yet, and an empty folder for each app.
''' </summary>
Public MustInherit Class Host
    Protected Shared ReadOnly Password As String = License.const_Password()
    Protected Shared ReadOnly Licensed As String = License.const_Licensed()

    Protected Sub New()
        ' The key is opened by the path that AlviRio uses, so that Mono's registry shares its cache.
        Registry.CurrentUser.CreateSubKey("SOFTWARE\\CLASSES").DeleteSubKeyTree("AutoLispFile", False)
        License.mCollection.Clear()
    End Sub

    Protected Shared Function NewApp(ByVal code As String, Optional ByVal mode As License.TrialMode = License.TrialMode.RegistryRead) As LicenseOptions
        Dim folder As String = Path.Combine(Path.GetTempPath(), "AlviRio.Tests", code)
        If Directory.Exists(folder) Then Directory.Delete(folder, True)
        Directory.CreateDirectory(folder)
        Return New LicenseOptions With {.AppPath = folder, .iCode = code, .ProductName = code & " App",
                                        .ProductVersion = New Version(1, 2), .TrialMode = mode}
    End Function

    ''' <summary>The registry key where AlviRio keeps the app's dates and key.</summary>
    Protected Shared Function AppKey(ByVal code As String) As RegistryKey
        Dim classes As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\\CLASSES", True)
        Return classes.OpenSubKey("AutoLispFile", True).OpenSubKey("{" & code & Hex(DriveSerialNumber("")) & "}", True)
    End Function

    Protected Shared Function DateValue(ByVal day As Date) As String
        Return "#" & Hex(day.ToBinary)
    End Function

    Protected Shared Function WaitFor(ByVal condition As Func(Of Boolean), ByVal seconds As Integer) As Boolean
        Dim deadline As Date = Now.AddSeconds(seconds)
        While Not condition() AndAlso Now < deadline
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        End While
        Return condition()
    End Function
End Class
