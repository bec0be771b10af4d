' Stand-in for the CAD program, which is not rebuilt here: the application object that a CAD
' add-in hands to AlviRio as LicenseOptions.AcadAppCOM. It has no window, and its drawing's model
' space holds the objects put into it.
Public Class AcadApplication
    Public ReadOnly Property HWND As Long = 0
    Public ReadOnly Property ActiveDocument As New AcadDocument
End Class

Public Class AcadDocument
    Public ReadOnly Property Modelspace As New List(Of Object)
End Class
