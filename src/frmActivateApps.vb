''' <summary>
''' Lists each license in License.mCollection as a list view row holding its product name, version,
''' status text and license type, and lets the user activate or open the selected product. Each
''' row's Tag keeps the product's iCode, which the Activate and Open handlers match against the
''' collection to find the license again. Loading the form sets Connect2Server.freezeNotification to
''' True, and closing it sets it back to False.
''' </summary>
Friend Class frmActivateApps

    Private Sub frmActivateApps_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        For Each oLic As License In License.mCollection
            Dim Opt As LicenseOptions = oLic.mOptions
            Dim lvItem As ListViewItem = lvApps.Items.Add(Opt.ProductName)
            lvItem.Tag = Opt.iCode
            lvItem.SubItems.Add(Opt.ProductVersion.ToString)
            ' The two empty subitems create columns 2 and 3, which updateLvItem indexes directly
            ' for status and type.
            lvItem.SubItems.Add("")
            lvItem.SubItems.Add("")
            updateLvItem(lvItem, oLic)
        Next

        ' Preselecting the first row lets Activate and Open work without a click.
        If lvApps.Items.Count > 0 Then lvApps.Items(0).Selected = True
        Connect2Server.freezeNotification = True
    End Sub

    Private Sub updateLvItem(ByVal lvItem As ListViewItem, ByVal Lic As License)
        Dim Opt As LicenseOptions = Lic.mOptions
        ' The status is picked in priority order: network, full license, then the trial check,
        ' whose iCount value after the call is shown as the days left.
        Dim iCount As Integer = 0
        Dim lvSubItem As ListViewItem.ListViewSubItem = lvItem.SubItems(2)
        Dim lvSubItemType As ListViewItem.ListViewSubItem = lvItem.SubItems(3)
        ' Stays "Single" unless the license is a network license.
        lvSubItemType.Text = "Single"

        If Lic.IsNetworkLicense Then
            lvSubItemType.Text = "Network"
            lvSubItem.Text = Lic.NetworkStatus2Text()
        ElseIf Lic.Licensed(False, False, False) = License.const_Licensed() Then
            lvSubItem.Text = "Single license activated"
        ElseIf Lic.CheckLicenseOrTrial(True, iCount, False) = License.const_Licensed() Then
            ' Trials of this mode show no day count, since it is not counted in days here.
            If Opt.TrialMode = License.TrialMode.ModelSpaceCount Then
                lvSubItem.Text = "Trial license."
            Else
                lvSubItem.Text = "Trial license. " & iCount & " day(s) left."
            End If
        Else
            If Opt.TrialMode = License.TrialMode.ModelSpaceCount Then
                lvSubItem.Text = "Trial license. Not available in current drawing."
            Else
                lvSubItem.Text = "Trial license expired."
            End If
        End If
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    Private Sub cmdActivate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdActivate.Click
        Dim lvItem As ListViewItem = Nothing
        Try
            ' SelectedItems(0) throws when nothing is selected, so the catch turns that into a
            ' prompt.
            lvItem = lvApps.SelectedItems(0)
        Catch ex As Exception
            MessageBox.Show(Me, "Select an App in the list first.", MessageBoxTitle)
            Exit Sub
        End Try

        Dim iCode As String = lvItem.Tag
        ' Every license with a matching iCode is handled, not only the first.
        For Each oLicense As License In License.mCollection
            If oLicense.mOptions.iCode = iCode Then
                oLicense.EnterActivationKey("", 0L)
                ' Refreshing the row after activation shows the resulting state.
                updateLvItem(lvItem, oLicense)
            End If
        Next
    End Sub

    Private Sub lvApps_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lvApps.SelectedIndexChanged

    End Sub

    Private Sub lvApps_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvApps.DoubleClick
        ' Double-clicking a row takes the same path as the Activate button.
        cmdActivate.PerformClick()
    End Sub

    Private Sub cmdOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOpen.Click
        Dim lvItem As ListViewItem = Nothing
        Try
            lvItem = lvApps.SelectedItems(0)
        Catch ex As Exception
            MessageBox.Show(Me, "Select an App in the list first.", MessageBoxTitle)
            Exit Sub
        End Try

        Dim iCode As String = lvItem.Tag
        For Each oLicense As License In License.mCollection
            If oLicense.mOptions.iCode = iCode Then
                Try
                    ' A failed start is reported with the path and error rather than raised.
                    Process.Start(oLicense.mOptions.AppPath)
                Catch ex As Exception
                    MessageBox.Show(Me, "Error when open application path: " & vbCrLf & vbCrLf & oLicense.mOptions.AppPath & vbCrLf & vbCrLf & ex.Message, MessageBoxTitle)
                End Try
            End If
        Next
    End Sub

    Private Sub frmActivateApps_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        Connect2Server.freezeNotification = False
    End Sub

End Class
