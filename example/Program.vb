' Starts AlviRio as a CAD add-in app would: registers two apps, checks their license or trial, and
' opens the apps list. The command line gives the number of objects in the drawing (none when empty).
Module Program
    Private Const Password As String = "<PASSWORD>"

    <STAThread>
    Sub Main(ByVal args As String())
        ' Windows always has this key; Mono's registry starts empty.
        Registry.CurrentUser.CreateSubKey("Software\Classes")

        Dim acad As New AcadApplication
        For n As Integer = 1 To If(args.Length > 0, CInt(args(0)), 0)
            acad.ActiveDocument.Modelspace.Add(n)
        Next

        For Each app As LicenseOptions In {AppOptions("Day Trial App", "EXDAY", License.TrialMode.RegistryRead, Nothing),
                                           AppOptions("Drawing Trial App", "EXDWG", License.TrialMode.ModelSpaceCount, acad)}
            Dim lic As License = License.NewLicense(app, Password)
            Dim dayleft As Integer = 0
            Dim result As String = lic.CheckLicenseOrTrial(False, dayleft)
            Console.WriteLine(app.ProductName & ": CheckLicenseOrTrial = " & result & ", days left = " & dayleft)
        Next

        License.ActivateApps(Password)
    End Sub

    Private Function AppOptions(ByVal name As String, ByVal code As String, ByVal mode As License.TrialMode, ByVal acad As AcadApplication) As LicenseOptions
        Dim folder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Apps", code)
        Directory.CreateDirectory(folder)
        Return New LicenseOptions With {.AppPath = folder, .iCode = code, .ProductName = name,
                                        .ProductVersion = New Version(1, 0), .TrialMode = mode, .AcadAppCOM = acad}
    End Function
End Module
