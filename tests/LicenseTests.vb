''' <summary>
''' Checks License registration, lookup, trials, license files and deactivation against the registry
''' key that Host.AppKey opens. Each test registers its apps through NewApp, so their folders and
''' registry entries start empty. A refused check returns the text "True", and a passing one returns
''' the Licensed constant.
''' </summary>
Public Class LicenseTests
    Inherits Host

    <Fact>
    Public Sub RegistersAnAppAndRefusesWhatIsMissing()
        Dim options As LicenseOptions = NewApp("REG")
        Dim lic As License = License.NewLicense(options, Password)
        ' Registering the same options again hands back the instance already registered.
        Assert.Same(lic, License.NewLicense(options, Password))

        ' A wrong password, a missing folder and a missing product name each make NewLicense
        ' throw, and the message tells them apart.
        Assert.Contains("Invalid access", Assert.ThrowsAny(Of Exception)(Function() License.NewLicense(NewApp("PWD"), "wrong")).Message)
        Dim noFolder As LicenseOptions = NewApp("DIR")
        noFolder.AppPath = Path.Combine(noFolder.AppPath, "missing")
        Assert.Contains("App folder path not found", Assert.ThrowsAny(Of Exception)(Function() License.NewLicense(noFolder, Password)).Message)
        Dim noName As LicenseOptions = NewApp("NAME")
        noName.ProductName = Nothing
        Assert.Contains("not suffice", Assert.ThrowsAny(Of Exception)(Function() License.NewLicense(noName, Password)).Message)
    End Sub

    <Fact>
    Public Sub FindsAnAppByCodeAndListsAppFolders()
        Dim options As LicenseOptions = NewApp("FIND")
        Dim lic As License = License.NewLicense(options, Password)
        ' The code alone finds the registered app, and a wrong password lists no folders rather
        ' than throwing.
        Assert.Same(lic, License.NewLicense("FIND", Password))
        Assert.Equal({options.AppPath}, License.GetAppPaths(Password))
        Assert.Empty(License.GetAppPaths("wrong"))
    End Sub

    <Fact>
    Public Sub DayTrialRunsFromFirstUse()
        Dim lic As License = License.NewLicense(NewApp("DAY"), Password)
        Dim dayleft As Integer
        Assert.Equal(Licensed, lic.TrialOK(dayleft))
        Assert.Equal(30, dayleft)
        ' The first check stores today under "d" as "#" plus the hex of Date.ToBinary, which
        ' leaves 30 days.
        Assert.Equal(DateValue(Today), AppKey("DAY").GetValue("d"))
    End Sub

    <Fact>
    Public Sub DayTrialEndsAfterItsLimitOrWhenTheClockIsPushedBack()
        Dim lic As License = License.NewLicense(NewApp("OLD"), Password)
        ' A start 31 days ago puts the app past its 30 days, so both checks refuse.
        AppKey("OLD").SetValue("d", DateValue(Today.AddDays(-31)))
        Assert.Equal("True", lic.TrialOK())
        Assert.Equal("True", lic.CheckLicenseOrTrial(True))

        ' A start date 5 days ahead is read as a clock set back, and it is refused too.
        AppKey("OLD").SetValue("d", DateValue(Today.AddDays(5)))
        Assert.Equal("True", lic.TrialOK())

        ' A purchased trial keeps a date of its own.
        lic.mOptions.IsPurchasedTrial = True
        Dim dayleft As Integer
        ' The expired "d" date does not count here: the purchased trial starts its 30 days today
        ' under "p".
        Assert.Equal(Licensed, lic.CheckLicenseOrTrial(True, dayleft))
        Assert.Equal(30, dayleft)
        Assert.Equal(DateValue(Today), AppKey("OLD").GetValue("p"))
    End Sub

    <Fact>
    Public Sub DrawingTrialCountsTheObjectsOfTheOpenDrawing()
        Dim acad As New AcadApplication
        Dim options As LicenseOptions = NewApp("DWG", License.TrialMode.ModelSpaceCount)
        options.AcadAppCOM = acad
        Dim lic As License = License.NewLicense(options, Password)
        ' 699 objects still pass and the 700th fails, so the limit lies between them.
        acad.ActiveDocument.Modelspace.AddRange(Enumerable.Range(1, 699).Cast(Of Object))
        Assert.Equal(Licensed, lic.TrialOK())
        acad.ActiveDocument.Modelspace.Add(700)
        Assert.Equal("True", lic.TrialOK())
    End Sub

    <Fact>
    Public Sub InvalidKeyInLicenseFileDoesNotLicense()
        Dim options As LicenseOptions = NewApp("LIC")
        ' The spaces are stripped and the key is stored under "z", yet it does not license the
        ' app.
        File.WriteAllText(Path.Combine(options.AppPath, "License.lic"), " 1234 5678 ")
        Dim lic As License = License.NewLicense(options, Password)
        Assert.Equal("12345678", AppKey("LIC").GetValue("z"))
        Assert.Equal("True", lic.Licensed())
    End Sub

    <Fact>
    Public Sub DeactivateMarksTheRegistryAndDeletesTheKeyFiles()
        Dim options As LicenseOptions = NewApp("DEACT")
        File.WriteAllText(Path.Combine(options.AppPath, "License.lic"), "1234")
        File.WriteAllText(Path.Combine(options.AppPath, "Key.txt"), "1234")
        Dim lic As License = License.NewLicense(options, Password)
        ' Deactivate marks "z" as Deactivated and deletes both License.lic and Key.txt, which
        ' leaves the folder empty.
        lic.Deactivate()
        Assert.Equal("Deactivated", AppKey("DEACT").GetValue("z"))
        Assert.Empty(Directory.GetFiles(options.AppPath))
        Assert.Equal("True", lic.Licensed())
    End Sub
End Class
