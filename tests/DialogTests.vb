''' <summary>
''' Shows each AlviRio form without a user and reads its controls, after Host has cleared the
''' registered apps and their registry key. The first test types a key into the activation form of a
''' new day trial app and clicks OK. The second registers a day trial app and a drawing trial app,
''' then compares each list row as its cell texts joined with "|".
''' </summary>
Public Class DialogTests
    Inherits Host

    <Fact>
    Public Sub ActivationDialogShowsTheTrialAndRefusesAnInvalidKey()
        Dim lic As License = License.NewLicense(NewApp("ACT"), Password)
        Using dialog As New frmActivate With {.mLicense = lic}
            dialog.Show()
            Assert.Equal("ACT App", dialog.lbAppName.Text)
            Assert.Equal("1.2", dialog.lbVersion.Text)
            Assert.Equal("Trial - 30 days left", dialog.lbStatus.Text)
            Assert.Equal(ComputerID_SingleLicense(False), dialog.txComNumber.Text)
            dialog.txAK.Text = "1234-5678"
            dialog.cmdOK.PerformClick()
            Assert.Equal("Invalid Activation Key.", dialog.lbDesc.Text)
        End Using
    End Sub

    <Fact>
    Public Sub AppsListShowsARowForEachApp()
        License.NewLicense(NewApp("LISTDAY"), Password)
        Dim drawing As LicenseOptions = NewApp("LISTDWG", License.TrialMode.ModelSpaceCount)
        drawing.AcadAppCOM = New AcadApplication
        License.NewLicense(drawing, Password)
        Using list As New frmActivateApps
            list.Show()
            Dim rows = list.lvApps.Items.Cast(Of ListViewItem).Select(Function(row) String.Join("|", row.SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(cell) cell.Text)))
            ' The drawing trial row shows no days, since that trial counts model space objects
            ' rather than days.
            Assert.Equal({"LISTDAY App|1.2|Trial license. 30 day(s) left.|Single", "LISTDWG App|1.2|Trial license.|Single"}, rows)
        End Using
    End Sub
End Class
