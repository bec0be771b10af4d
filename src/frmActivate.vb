''' <summary>
''' Shows a licensing dialog with a single-license tab (index 0) and a network-license tab (index
''' 1), and drives activation, deactivation and network license requests through the shared license
''' object in mLicense, which must be set before the form loads. Load fills the labels, trial text
''' and server settings, then checks the current license and calls either IfLicensed or the status
''' helpers. IfLicensed makes the key box read-only once a single license is active; that read-only
''' state then decides both the button caption and which path cmdOK_Click takes. Changes to the
''' server or port are applied and saved just before a network request is sent.
''' </summary>
Friend Class frmActivate
    Public mLicense As AlviRio.License
    Private NewPortF As Boolean
    Private Delegate Sub RaiseEvent1Callback()

    Private Sub frmActivate_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        lbDesc.Text = ""

        lbAssemblyVer.Text = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString

        ' When network licensing is turned off, the network tab is removed, so index 1 no longer
        ' exists and the code that checks SelectedIndex = 1 never runs.
        If mLicense.mOptions.NoNetworkLicense Then
            tabControl.TabPages.RemoveAt(1) '' remove network type license instructions
        Else
            If mLicense.IsNetworkLicense Then
                tabControl.SelectTab(1) '' select network license information
            Else
                tabControl.SelectTab(0)
            End If
        End If

        If mLicense.mOptions.AlternativeMessage1 <> "" Then
                lbMessage1.Text = mLicense.mOptions.AlternativeMessage1
                lbMessage1.Text &= Environment.NewLine
                lbMessage1.Text &= mLicense.mOptions.AlternativeMessage2
        Else
            If mLicense.mOptions.TrialMode = AlviRio.License.TrialMode.RegistryRead Then
                lbMessage1.Visible = False
                lbMessage30days.Visible = True
                ' The label's design-time text holds a default of 30 days, which is replaced by
                ' the configured trial limit.
                lbMessage30days.Text = lbMessage30days.Text.Replace("30", mLicense.mOptions.TrialLimit.ToString)
            Else
                If mLicense.mOptions.AcadAppCOM Is Nothing Then
                    lbMessage1.Text = "Your computer is not licensed. You can use this trial license for evaluation purpose only. "
                    lbMessage1.Text &= "Please refer to the application documents for more information."
                Else
                    ' Here the design-time text holds 700, which is swapped for the configured
                    ' limit in the same way.
                    lbMessage1.Text = lbMessage1.Text.Replace("700", mLicense.mOptions.TrialLimit.ToString)
                End If
            End If
        End If

        txComNumber.Text = ComputerID_SingleLicense(mLicense.mOptions.UseComputerNameAsID)

        lbAppName.Text = mLicense.mOptions.ProductName
        lbVersion.Text = mLicense.mOptions.ProductVersion.ToString

        txtServer.Text = Connect2Server.ServerAddress

        ' Fills the list with the two-digit suffixes "01" to "50"; the "0#" format pads single
        ' digits, so 5 becomes "05".
        For li As Integer = 1 To 50
            cbPortNumber.Items.Add(li.ToString("0#"))
        Next
        ' Only the last two digits of the stored port are shown; a port of "56705" appears as
        ' "05".
        cbPortNumber.Text = Connect2Server.PortNumber.Substring(Connect2Server.PortNumber.Length - 2)
        ' The port-discovery event can fire at any time while the form is open and update the
        ' combo box.
        AddHandler Connect2Server.NewPortFound, AddressOf NewPortFound

        Dim lStatus As String
        lStatus = mLicense.Licensed(True, True, False)

        If lStatus = License.const_Licensed Then
            IfLicensed()

        Else

            If mLicense.IsNetworkLicense Then
                UpdateNetworkStatus()
            Else
                lbStatus.Text = TrialStatus() '' this status replace network license status.
            End If

        End If

    End Sub

    ''' <summary>
    ''' Builds the status line for a registry-based trial and also rewrites the trial label when the
    ''' trial is active; any other trial mode just returns "Trial License". For example, 1 remaining
    ''' day gives "Trial - 1 day left", 5 gives "Trial - 5 days left", and -2 gives "Trial -
    ''' Expired".
    ''' </summary>
    Private Function TrialStatus() As String

        If mLicense.mOptions.TrialMode = AlviRio.License.TrialMode.RegistryRead Then
            Dim lRemainingDays As Integer = 0
            Dim lTrialActive As Boolean
            mLicense.TrialOK(lRemainingDays, lTrialActive)

            If lTrialActive Then
                lbMessage30days.Text = "Your computer is not fully licensed. "
                If lRemainingDays < 0 Then

                    lbMessage30days.Text &= "Your trial license is expired"
                Else
                    lbMessage30days.Text &= " You can use this trial license for evaluation purpose only. Trial license will expire in " & lRemainingDays.ToString & " day" & IIf(lRemainingDays > 1, "s", "").ToString
                End If
            End If

            ' This is checked outside the lTrialActive block, so the returned status reports
            ' expiry whether or not the label was updated.
            If lRemainingDays < 0 Then
                Return "Trial - Expired"
            End If

            Return "Trial - " & lRemainingDays.ToString & " day" & IIf(lRemainingDays > 1, "s", "").ToString & " left"
        Else
            Return "Trial License"
        End If
    End Function

    ''' <summary>
    ''' The event may be raised on a background thread, so the call is passed to the UI thread
    ''' through Invoke and runs this method again, where InvokeRequired is then false.
    ''' </summary>
    Private Sub NewPortFound()
        If cbPortNumber.InvokeRequired Then
            Dim d As New RaiseEvent1Callback(AddressOf NewPortFound)
            cbPortNumber.Invoke(d, New Object() {})
        Else
            cbPortNumber.Text = Connect2Server.PortNumber.Substring(Connect2Server.PortNumber.Length - 2)
            NewPortF = True
        End If
    End Sub

    Private Sub UpdateNetworkStatus()
        ' Does nothing unless the network tab is selected, so the single-license status text is
        ' left alone.
        If tabControl.SelectedIndex = 1 Then
            Dim ls As License.ServerStatus = mLicense.NetworkStatus
            If ls = AlviRio.License.ServerStatus.LicenseOK OrElse ls = AlviRio.License.ServerStatus.OldLicenseOK Then
                lbStatus.Text = "Network License Activated"
            Else

                lbStatus.Text = "No Network License received" & vbCrLf & TrialStatus()
            End If

            ' A missing server or a bad port takes priority over the license status text in
            ' lbMessage4.
            If Connect2Server.mMessenger.NoServer Then
                lbMessage4.Text = "Server not found, or Port Number is invalid."
            Else
                lbMessage4.Text = License.NetworkStatus2Text(ls)
            End If
        End If
    End Sub

    Private Sub IfLicensed()
        ' The caller's selected tab decides which kind of license display is used, not
        ' IsNetworkLicense.
        If tabControl.SelectedIndex = 1 Then
            lbStatus.Text = "Network License Activated"
            lbMessage4.Text = License.NetworkStatus2Text(mLicense.NetworkStatus)
        Else
            If txAK.Text = "" Then
                txAK.Text = mLicense.mActivationKey
            End If

            lbStatus.Text = "Single License Activated"

            lbMessage1.Text = "Your computer is licensed."
            lbMessage30days.Text = lbMessage1.Text
            lbMessage2.Visible = False
            ' Making the key box read-only marks the single license as active;
            ' tabControl_SelectedIndexChanged and cmdOK_Click both read this flag to switch to
            ' deactivation.
            txAK.ReadOnly = True
            cmdOK.Text = "Deactivate"
        End If

        If mLicense.IsNetworkLicense Then
            ''' restricted network settings
        Else
            ''' restricted single settings
            TabPage2.Enabled = False
        End If
    End Sub

    Private Sub cmdOK_Click(sender As Object, e As System.EventArgs) Handles cmdOK.Click
        Dim mLicense_key As String

        '' single license instruction 
        If tabControl.SelectedIndex = 0 Then
            ' An editable key box means activation; a read-only one means the Deactivate button
            ' was pressed.
            If txAK.ReadOnly = False Then
                mLicense_key = txAK.Text
                mLicense_key = mLicense_key.Trim
                ' The key is set on the license object first because Licensed then checks that
                ' key.
                mLicense.ActivationKey = mLicense_key
                If mLicense.Licensed(False, False, False) = License.const_Licensed() Then
                    lbDesc.Text = "Congratulation! Your computer is now fully licensed."

                    IfLicensed()
                    txAK.Text = mLicense_key

                    My.Computer.Audio.PlaySystemSound(System.Media.SystemSounds.Asterisk)

                Else

                    txAK.SelectAll()
                    ' A key that does not give a full license can still extend the trial, which
                    ' LicenseExtendedTo shows by returning a non-empty value.
                    If mLicense.LicenseExtendedTo(mLicense.ActivationKey) <> "" Then
                        lbDesc.Text = "New Trial period is activated."
                        My.Computer.Audio.PlaySystemSound(System.Media.SystemSounds.Asterisk)
                    Else
                        lbDesc.Text = "Invalid Activation Key."
                    End If

                End If

                lbStatus.Text = TrialStatus()


            Else
                Dim lAnswer As DialogResult
                lAnswer = MessageBox.Show("Do you really want to remove license from this computer?", MessageBoxTitle(), MessageBoxButtons.OKCancel)
                If lAnswer = DialogResult.OK Then
                    mLicense.Deactivate()
                    Me.Close()
                End If
            End If

        Else

            '' update port number if changed
            updatePortNumber()
            Dim lStatus As String

            ' A network request uses this fixed text as its activation key instead of a key the
            ' user typed.
            mLicense_key = "Network License"
            mLicense.ActivationKey = mLicense_key

            ''' This will send license request to the server

            lStatus = mLicense.Licensed(True, False, True)
            If lStatus = License.const_Licensed() Then


                IfLicensed()

                My.Computer.Audio.PlaySystemSound(System.Media.SystemSounds.Asterisk)
            Else
                UpdateNetworkStatus()
            End If

        End If


    End Sub

    Private Sub updatePortNumber()
        Dim pn As String
        ' The port is built as "567" plus the two-digit suffix, so "05" gives "56705".
        pn = "567" & cbPortNumber.Text
        If PortNumber <> pn OrElse ServerAddress <> txtServer.Text.Trim Then
            ' Before switching servers, licenses held from the old server are returned and the
            ' connection is closed; any error here is ignored so the new settings are still
            ' applied.
            Try
                Connect2Server.ReturnAllLicenses()
                Connect2Server.mMessenger.Disconnect()
            Catch
            End Try

            PortNumber = pn
            ServerAddress = txtServer.Text.Trim
            ' Every license is set back to NotYetInit so none keeps the status it got from the old
            ' server, and then Save stores the new address and port.
            For Each lic As License In License.mCollection
                lic.Status = License.ServerStatus.NotYetInit
            Next
            Save()
        End If
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As System.EventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    Private Sub tabControl_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles tabControl.SelectedIndexChanged
        ' On the single tab the caption follows the read-only flag that IfLicensed sets; the
        ' network tab always offers a request.
        If tabControl.SelectedIndex = 0 Then
            If txAK.ReadOnly Then
                cmdOK.Text = "Deactivate"
            Else
                cmdOK.Text = "Activate"
            End If
        Else
            cmdOK.Enabled = True
            cmdOK.Text = "Send Request"
        End If

    End Sub

    Private Sub lbMessage2_LinkClicked(sender As Object, e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lbMessage2.LinkClicked
        Try
            ' Opens the default mail client with a request for an activation key; spaces in the
            ' product name are encoded as %20 and the computer number goes in the body. Any
            ' failure to start the client is ignored.
            System.Diagnostics.Process.Start("mailto:info@nord.example?subject=" & mLicense.mOptions.ProductName.Replace(" ", "%20") & "%20%28request%20for%20single%20license%20activation%20key%29&body=Computer%20Number%3A%20" & txComNumber.Text)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub LinkLabel1_LinkClicked(sender As Object, e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        Try
            ' Same mailto approach as above, asking about a network license with an empty body.
            System.Diagnostics.Process.Start("mailto:info@nord.example?subject=" & mLicense.mOptions.ProductName.Replace(" ", "%20") & "%20%28Inquiry%20about%20network%20license%29&body=")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub txtServer_TextChanged(sender As Object, e As System.EventArgs) Handles txtServer.TextChanged
        ' The default-server label appears only while the address box is empty.
        lbDefaultServer.Visible = (txtServer.Text = "")
    End Sub
End Class
