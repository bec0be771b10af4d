' Keeps one shared connection to a license server and works out each license's status from server
' replies, a saved list of offline allowances and the timing of requests. Check is the entry
' point. It promotes a connection found by a port search, judges the license locally with
' license_Check and counts requests to decide when to start a search. It then connects, sends the
' request and can block on a wait dialog. Replies reach mMessenger_NewMessageReceived, which
' updates the matching license and closes the dialog. The shared constructor loads the saved
' allowances, and Save writes them back with the settings.
Imports AlviRio.License

Friend Class Connect2Server
    ''' <summary>
    ''' Declared WithEvents, so assigning a new instance in Check moves the Handles-clause handlers
    ''' (Finalized, Disconnected, NewMessageReceived) onto that instance.
    ''' </summary>
    Friend Shared WithEvents mMessenger As Connect2ServerMessenger
    Friend Shared ServerAddress As String
    ''' <summary>
    ''' Held as text; the shared constructor replaces it with "56750" unless it starts with "567"
    ''' and is neither empty nor "0".
    ''' </summary>
    Friend Shared PortNumber As String
    ''' <summary>
    ''' Set to True only while Check shows the modal wait dialog.
    ''' </summary>
    Friend Shared freezeNotification As Boolean

#Region "For Search Port"
    Friend Shared Event NewPortFound()


    ''' <summary>
    ''' In seconds. It is the minimum gap between port searches and, multiplied by 1000, the wait
    ''' dialog's close time in milliseconds.
    ''' </summary>
    Private Const const_waitingforConnect As Integer = 5

    ''' <summary>
    ''' After a passing check, a search starts once more than 10 requests are counted and more than
    ''' 2 seconds have passed since the first one counted.
    ''' </summary>
    Private Const const_timetostartSearch1 As Integer = 2
    Private Const const_counttostartSearch1 As Integer = 10

    ''' <summary>
    ''' After a failing check the thresholds are lower: more than 5 requests over more than 1
    ''' second. Check also reuses the count of 5 as the point where statuses are downgraded.
    ''' </summary>
    Private Const const_timetostartSearch0 As Integer = 1
    Private Const const_counttostartSearch0 As Integer = 5

    Private Const const_timebwtSearching As Integer = 5


    ''' <summary>
    ''' Keyed by license code; each value is the number of offline days allowed, as a Double.
    ''' </summary>
    Private Shared starter_licenses As New Collection

#Region "Start Licenses Save Load"
    ''' <summary>
    ''' Start time for the offline allowance: loaded from settings and set to Now on every granting
    ''' reply. A license expires at thatDate plus its days.
    ''' </summary>
    Private Shared thatDate As Date

    ''' <summary>
    ''' The decrypted text has the binary Date on its first line, then one "code|days" line per
    ''' license. For example, a line "ABC|3" stores 3.0 under key "ABC".
    ''' </summary>
    Private Shared Sub starter_licenses_load()
        starter_licenses.Clear()
        Try
            Dim key_Code As String

            Dim str0 As String = ""
            str0 = My.MySettings.Default.starter_licenses
            ' With no saved text the collection stays empty, so every license still at NotYetInit
            ' becomes NoOldLicense in license_Check.
            If str0 = "" Then Exit Sub

            str0 = XProtocol.BrettCrypto.Decrypt(str0, "ENCRYPTION_KEY_PLACEHOLDER")

            Dim strArr() As String = str0.Split({vbCrLf}, StringSplitOptions.None)
            Dim today As Date = Now
            Dim saveDate As Long = Long.Parse(strArr(0))
            thatDate = Date.FromBinary(saveDate)
            ' A saved date later than now discards every entry, but thatDate keeps that future
            ' value.
            If thatDate.CompareTo(today) > 0 Then Exit Sub

            Dim av As String
            Dim val() As String
            Dim days As Double
            For n As Integer = 1 To strArr.Length - 1
                av = strArr(n)
                val = av.Split({"|"c})
                key_Code = val(0)
                days = Double.Parse(val(1))

                ' A duplicate code makes Collection.Add throw, which goes to the Catch; entries
                ' already added stay.
                starter_licenses.Add(days, key_Code)
            Next


        Catch ex As Exception
            ' Any failure to decrypt or parse ends here with a message; nothing is rethrown.
            MessageBox.Show("Can not restore saved licenses.", "FENROTOR World")
        End Try
    End Sub
    ''' <summary>
    ''' Saves only licenses that currently pass, have no hour limit and have a positive
    ''' ServerDownAllow. Hour-limited licenses are therefore not saved and load as NoOldLicense
    ''' after a restart.
    ''' </summary>
    Private Shared Sub starter_licenses_save()
        Dim str0 As String = ""
        ' thatDate is saved unchanged, so the allowance keeps counting from the last granting
        ' reply, not from when it was saved.
        str0 = thatDate.ToBinary.ToString

        For Each Lic As License In License.mCollection
            With Lic
                If .Status = License.ServerStatus.LicenseOK OrElse .Status = License.ServerStatus.OldLicenseOK Then

                    If .mOptions.MaxHoursToUse > 0 Then

                    ElseIf .mOptions.ServerDownAllow > 0 Then
                        ' The "0.#" format keeps at most one decimal, so for example 2.04 is saved
                        ' as "2".
                        str0 &= vbCrLf & .mOptions.iCode & "|" & .mOptions.ServerDownAllow.ToString("0.#")

                    End If


                End If
            End With

        Next

        str0 = XProtocol.BrettCrypto.Encrypt(str0, "ENCRYPTION_KEY_PLACEHOLDER")
        My.MySettings.Default.starter_licenses = str0

    End Sub
#End Region

    ''' <summary>
    ''' Moves a license between statuses using local data only, and returns True for LicenseOK or
    ''' OldLicenseOK. An unknown code makes the lookup throw; the Catch leaves lic as Nothing, so
    ''' the result is False.
    ''' </summary>
    Private Shared Function license_Check(ByVal code As String) As Boolean
        Dim lic As License = Nothing
        Try

            lic = mCollection(code)

            Dim dateCheck As Date

            ' First check since start uses the saved list. For example, with thatDate 10 days ago,
            ' 3 days has expired and is removed, while 15 days gives OldLicenseOK.
            If lic.Status = AlviRio.License.ServerStatus.NotYetInit Then
                'check starter collection
                If starter_licenses.Contains(code) Then
                    Dim days As Double = CDbl(starter_licenses.Item(code))
                    lic.mOptions.ServerDownAllow = days

                    dateCheck = thatDate.AddDays(days)
                    If dateCheck.CompareTo(Now) < 0 Then
                        starter_licenses.Remove(code)
                        lic.Status = License.ServerStatus.NoOldLicense
                    Else
                        lic.Status = License.ServerStatus.OldLicenseOK
                    End If

                Else
                    lic.Status = License.ServerStatus.NoOldLicense
                End If
            ElseIf lic.Status = AlviRio.License.ServerStatus.OldLicenseOK Then
                ' OldLicenseOK is checked again on every call, so the allowance can run out during
                ' a session.
                dateCheck = thatDate.AddDays(lic.mOptions.ServerDownAllow)
                If dateCheck.CompareTo(Now) < 0 Then
                    If starter_licenses.Contains(code) Then starter_licenses.Remove(code)
                    lic.Status = License.ServerStatus.NoOldLicense
                Else
                    lic.Status = License.ServerStatus.OldLicenseOK
                End If

            ElseIf lic.Status = AlviRio.License.ServerStatus.LicenseOK _
            AndAlso lic.mOptions.MaxHoursToUse > 0 Then
                ' Once the hour limit is passed, the next three checks still pass while
                ' RunCountAfter goes 1, 2, 3. The fourth check sets RunOutOfLicense.
                Dim SpanTime As TimeSpan = Now.Subtract(lic.mOptions.StartUsageTime)

                If SpanTime.TotalHours > lic.mOptions.MaxHoursToUse Then
                    If lic.mOptions.RunCountAfter >= 3 Then
                        lic.Status = License.ServerStatus.RunOutOfLicense
                    Else
                        lic.mOptions.RunCountAfter += 1
                        lic.Status = License.ServerStatus.LicenseOK
                    End If
                End If
            End If


        Catch ex As Exception

        End Try

        If lic Is Nothing Then Return False

        Return lic.Status = License.ServerStatus.LicenseOK _
            OrElse lic.Status = License.ServerStatus.OldLicenseOK

    End Function
#End Region


    'not use
    Private Sub New()

    End Sub

    ''' <summary>
    ''' Runs before any shared member is first used, so the decimal symbol is set and the saved
    ''' allowances are loaded before the first Check.
    ''' </summary>
    Shared Sub New()
        md_Commons.SetDecimalSymbol()

        ServerAddress = My.MySettings.Default.ServerAddress
        PortNumber = My.MySettings.Default.PortNumber
        If ServerAddress = "" Then ServerAddress = ""
        ' For example, "8080" becomes "56750", while "56712" is kept.
        If PortNumber = "" OrElse PortNumber = "0" OrElse PortNumber Like "567*" = False Then PortNumber = "56750"


        starter_licenses_load()

    End Sub
    ''' <summary>
    ''' Settings are always saved; the allowance list is written only when a messenger exists and
    ''' its NoServer is False.
    ''' </summary>
    Public Shared Sub Save()
        My.MySettings.Default.ServerAddress = ServerAddress
        My.MySettings.Default.PortNumber = PortNumber

        If mMessenger IsNot Nothing AndAlso mMessenger.NoServer = False Then
            starter_licenses_save()
        End If

        My.Settings.Save()

    End Sub
    Private Shared Sub FinalizeEvent() Handles mMessenger.Finalized
        Save()
    End Sub

    ''' <summary>
    ''' Clears the saved allowances and marks every license NoOldLicense, so none passes until a new
    ''' grant. If connected, it then sends the return message with the reply key from the last
    ''' grant.
    ''' </summary>
    Public Shared Sub ReturnAllLicenses()
        starter_licenses.Clear()
        'return all
        For Each Lic As License In mCollection
            Lic.Status = AlviRio.License.ServerStatus.NoOldLicense
        Next

        If mMessenger IsNot Nothing Then
            If mMessenger.Connected Then
                ' mExitReplyKey is the key2reply stored by the last granting reply, or the default
                ' value if there has been none.
                mMessenger.Send("09AWE4638435safa3ew409AUWEFJ", mExitReplyKey)
            End If
        End If

        networkLicenseChangedRaise("All licenses returned to server.")

    End Sub

#Region "Search Server Port"
    ''' <summary>
    ''' Non-Nothing while a search is running; Check then calls SearchingForPort, which returns at
    ''' once inside the 5-second window.
    ''' </summary>
    Public Shared mSearchersForPort As List(Of Connect2ServerMessenger)
    Private Shared mTimer As Timer
    ''' <summary>
    ''' The searcher taken over by SearchingForPort_Found. It keeps a manually added reply handler
    ''' until the next Check makes it mMessenger.
    ''' </summary>
    Private Shared mFoundMessenger As Connect2ServerMessenger
    Private Shared waitForm As frmConnecting
    ''' <summary>
    ''' The license the wait dialog is waiting for. Its request is sent first to a newly found port,
    ''' and a reply with its code closes the dialog.
    ''' </summary>
    Private Shared waitLicense As License

    Private Shared mExitReplyKey As KeyValuePair(Of Integer, String)
    ''' <summary>
    ''' Set just before the disconnect on a "New Port:" message, so the Disconnected handler skips
    ''' starting a search that one time.
    ''' </summary>
    Private Shared IsSwitchingPort As Boolean = False

    Private Shared lastSearchTime As Date
    ''' <summary>
    ''' Runs at most once per 5 seconds. It first demotes statuses: LicenseOK becomes OldLicenseOK
    ''' and anything other than OldLicenseOK becomes NoOldLicense. It then opens a probe on each
    ''' port from 56701 to 56750 except the current one, so 49 probes when PortNumber is "56750".
    ''' </summary>
    Public Shared Sub SearchingForPort()
        If (Now - lastSearchTime).TotalSeconds < const_waitingforConnect Then
            Exit Sub
        End If

        Dim msg As String = "6545666y54434se354gser54ge454"
        Dim port As String
        Dim searcher As Connect2ServerMessenger

        SearchingForPort_Clear()

        'just for wait time
        For Each lic As License In License.mCollection
            With lic
                If .Status = License.ServerStatus.LicenseOK Then
                    .Status = License.ServerStatus.OldLicenseOK
                ElseIf .Status = License.ServerStatus.OldLicenseOK Then
                    Continue For
                Else
                    .Status = License.ServerStatus.NoOldLicense
                End If

            End With
        Next

        lastSearchTime = Now
        mSearchersForPort = New List(Of Connect2ServerMessenger)
        For n As Integer = 1 To 50 '567 01 - 567 50
            ' "0#" pads to two digits, so n = 7 gives "56707".
            port = "567" + n.ToString("0#")
            If port <> PortNumber Then
                searcher = New Connect2ServerMessenger
                searcher.Connect(port)
                mSearchersForPort.Add(searcher)
                searcher.Send(msg, Nothing)
            End If
        Next

    End Sub
    Private Shared Sub SearchingForPort_End()
        SearchingForPort_Clear()
        mTimer.Dispose()
        mTimer = Nothing

    End Sub
    ''' <summary>
    ''' Takes the port of the answering searcher. The handler is attached by hand because
    ''' mFoundMessenger is not WithEvents. Every license is reset to NotYetInit, so license_Check
    ''' reads the saved list again until replies arrive. Requests are then resent, the waited
    ''' license's first.
    ''' </summary>
    Public Shared Sub SearchingForPort_Found(ByVal searchMessenger As Connect2ServerMessenger)
        'check current connection
        PortNumber = searchMessenger.mPortNumber
        mFoundMessenger = searchMessenger
        AddHandler mFoundMessenger.NewMessageReceived, AddressOf mMessenger_NewMessageReceived

        If waitLicense IsNot Nothing Then _
        mFoundMessenger.Send(waitLicense.mOptions.RequestMsg, Nothing)

        For Each item As License In License.mCollection
            item.Status = AlviRio.License.ServerStatus.NotYetInit
            If item Is waitLicense Then
                Continue For
            End If

            If item.mOptions.RequestMsg <> "" Then
                mFoundMessenger.Send(item.mOptions.RequestMsg, Nothing)
            End If
        Next

        ' Resets the count so the new port gets a fresh window before another search can start.
        requestCount = 0

        ' Clear skips mFoundMessenger, so that connection stays open.
        SearchingForPort_Clear()

        RaiseEvent NewPortFound()

    End Sub

    Private Shared Sub SearchingForPort_Clear()
        If mSearchersForPort Is Nothing Then Exit Sub

        For Each searcher As Connect2ServerMessenger In mSearchersForPort
            If searcher IsNot mFoundMessenger Then searcher.Disconnect()
        Next

        mSearchersForPort.Clear()
        mSearchersForPort = Nothing

    End Sub

#End Region

    Private Shared requestCount As Integer
    Private Shared requestTime As Date

    Public Shared Function Check(ByVal License As License, Optional ByVal showConnecting As Boolean = False) As Boolean
        Dim options As LicenseOptions = License.mOptions

        If mSearchersForPort IsNot Nothing Then
            SearchingForPort()
        End If

        ' The handler is removed because assigning to the WithEvents field attaches the
        ' Handles-clause handler; keeping both would deliver each reply twice.
        If mFoundMessenger IsNot Nothing Then
            'disconnect the current
            If mMessenger IsNot Nothing Then _
            mMessenger.Disconnect()

            mMessenger = mFoundMessenger
            RemoveHandler mFoundMessenger.NewMessageReceived, AddressOf mMessenger_NewMessageReceived
            mFoundMessenger = Nothing

        ElseIf mMessenger Is Nothing Then
            mMessenger = New Connect2ServerMessenger

        End If


        ' This first result decides which search threshold applies below.
        Dim result As Boolean = license_Check(options.iCode)


        'analyse the trace of requese
        If requestCount = 0 Then requestTime = Now

        ' Seconds are rounded by CInt. For example, with passing checks, the count reaches 11 and
        ' the next check after more than 2 seconds starts a search.
        Dim _timespan As Integer = CInt((Now - requestTime).TotalSeconds)

        'sending
        If result Then
            If _timespan > const_timetostartSearch1 AndAlso requestCount > const_counttostartSearch1 Then
                requestCount = 0 'reset
                SearchingForPort()

            Else
                requestCount += 1
            End If

        Else
            If _timespan > const_timetostartSearch0 AndAlso requestCount > const_counttostartSearch0 Then
                requestCount = 0 'reset
                SearchingForPort()

            Else
                requestCount += 1
            End If

        End If


        ' Any license reply resets requestCount to 0. Once more than 5 requests are counted
        ' without one, the status drops to its offline form. LicensesAreLocked becomes
        ' RunOutOfLicense and its pending lock time is cleared.
        If requestCount > const_counttostartSearch0 Then
            Select Case License.Status
                Case AlviRio.License.ServerStatus.LicenseOK
                    License.Status = AlviRio.License.ServerStatus.OldLicenseOK
                Case AlviRio.License.ServerStatus.NoLicense
                    License.Status = AlviRio.License.ServerStatus.NoOldLicense
                Case AlviRio.License.ServerStatus.NoOldLicense
                Case AlviRio.License.ServerStatus.OldLicenseOK
                Case AlviRio.License.ServerStatus.RunOutOfLicense
                    License.Status = AlviRio.License.ServerStatus.NoOldLicense
                Case AlviRio.License.ServerStatus.NotYetInit
                Case AlviRio.License.ServerStatus.LicensesAreLocked
                    License.Status = AlviRio.License.ServerStatus.RunOutOfLicense
                    License.lockedTimePending = 0
            End Select

        End If

        'check current connection
        mMessenger.Connect(PortNumber)


        ' Built once from product name, code and version, separated by CRLF. It must be assigned
        ' back because LicenseOptions is a structure, so options is a copy.
        If options.RequestMsg = "" Then
            options.RequestMsg = options.ProductName & vbCrLf & options.iCode & vbCrLf & options.ProductVersion.ToString
            License.mOptions = options
        End If

        mMessenger.Send(options.RequestMsg, Nothing)


        ' Judged again after sending, because the reply may already have been handled.
        result = license_Check(options.iCode)
        ' If NetworkStatus is not LicenseOK and showConnecting is set, this blocks on a dialog
        ' that closes after 5 seconds or on a matching reply, then judges the license once more.
        If License.NetworkStatus = License.ServerStatus.LicenseOK Then

        ElseIf showConnecting Then
            freezeNotification = True
            waitForm = New frmConnecting With {.DefaultMessage = "FENROTOR License is connecting to server ...", _
                                                .CloseAfter = const_waitingforConnect * 1000}
            waitLicense = License
            waitForm.ShowDialog()
            freezeNotification = False
            License.BlueBoxShown()
            result = license_Check(options.iCode) 'set again

        End If

        Return result

    End Function


    ''' <summary>
    ''' Receive message.
    ''' Read and infinite loop reading
    ''' </summary>
    ''' <param name="Msg"></param>
    ''' <remarks></remarks>
    Private Shared Sub mMessenger_NewMessageReceived(ByVal Msg As String, ByVal key2reply As KeyValuePair(Of Integer, String)) Handles mMessenger.NewMessageReceived
        ' Handles three kinds of message: a fixed return-all command, "New Port: NN", and a
        ' CRLF-separated reply. The reply holds a message code, the license code and an expiry
        ' value; a grant adds the hour limit and the offline days.
        Dim strArr() As String = Msg.Split({vbCrLf}, StringSplitOptions.None)
        Dim key_Code As String = ""
        If Msg = "82354SDKIHE09235se340965" Then
            ReturnAllLicenses()


        ElseIf Msg Like "New Port: *" Then
            ReturnAllLicenses()

            'change port immediately
            Connect2Server.PortNumber = "567" & Msg.Substring(Msg.IndexOf(": ") + 2).Trim

            IsSwitchingPort = True
            ' The next Check reconnects using the new PortNumber.
            mMessenger.Disconnect()

        Else
            Dim msgCode As String
            'the format is
            '-license code
            msgCode = strArr(0)
            '-code
            key_Code = strArr(1)
            '-information
            Dim ExpireDate_Value As String = strArr(2)

            ' Any license reply shows the server can be reached, so the count is reset and the
            ' probes are stopped.
            requestCount = 0 'vi chac chan server online
            '-byby: shutdown the searching
            SearchingForPort_Clear()

            Dim mOptions As License = Nothing
            Try
                mOptions = mCollection(key_Code)

            Catch ex As Exception
                ' Replies for unknown codes are ignored.
                Exit Sub
            End Try

            mOptions.lockedTimePending = 0

            SetDecimalSymbol()


            ' Any value other than the fixed marker is a number: negative means NoLicense,
            ' positive means LicensesAreLocked with the value kept as lockedTimePending, and zero
            ' means RunOutOfLicense.
            If ExpireDate_Value <> "A1003264Db93434fA410" Then
                Dim expireDateInterger As Double = Double.Parse(ExpireDate_Value)

                If expireDateInterger < 0 Then
                    mOptions.Status = License.ServerStatus.NoLicense
                ElseIf expireDateInterger > 0 Then
                    mOptions.Status = AlviRio.License.ServerStatus.LicensesAreLocked
                    mOptions.lockedTimePending = expireDateInterger
                ElseIf expireDateInterger = 0 Then
                    mOptions.Status = AlviRio.License.ServerStatus.RunOutOfLicense
                End If
            Else

                Dim ServerMaxHoursToUse As Double
                Dim ServerDownAllow As Double
                ' Missing or unreadable fields leave 0, meaning no hour limit and no offline
                ' allowance.
                Try
                    ServerMaxHoursToUse = Double.Parse(strArr(3))
                    ServerDownAllow = Double.Parse(strArr(4))

                Catch ex As Exception
                End Try

                If mOptions.Status <> License.ServerStatus.LicenseOK Then


                End If

                mOptions.Status = License.ServerStatus.LicenseOK
                mOptions.mOptions.ServerDownAllow = ServerDownAllow
                mOptions.mOptions.MaxHoursToUse = ServerMaxHoursToUse
                ' Hour-limited grants restart the usage clock and the extra-run counter.
                If ServerMaxHoursToUse > 0 Then mOptions.mOptions.StartUsageTime = Now

                If ServerMaxHoursToUse > 0 Then mOptions.mOptions.RunCountAfter = 0

                ' thatDate is shared, so any grant restarts the allowance period of every license.
                thatDate = Now
                mExitReplyKey = key2reply

            End If

            networkLicenseChangedRaise(mOptions.mOptions.ProductName & ": " & mOptions.NetworkStatus2Text)

            If waitLicense IsNot Nothing _
            AndAlso waitLicense.mOptions.iCode = key_Code Then
                ' The dialog closes only for a reply to the license it is waiting for.
                close_frmWait_CrossThread()

            End If

        End If


    End Sub
    ''' <summary>
    ''' A disconnect that is not a port switch, while the dialog is open, starts a search and pushes
    ''' the dialog's close time back by 5 seconds.
    ''' </summary>
    Private Shared Sub mMessenger_Disconnected() Handles mMessenger.Disconnected
        If IsSwitchingPort Then
            IsSwitchingPort = False
        ElseIf waitForm IsNot Nothing Then
            SearchingForPort() 'searching M2
            waitForm.DefaultMessage = "FENROTOR License is searching for Port ..."
            waitForm.CloseAfter += (const_waitingforConnect * 1000)
        End If
    End Sub

#Region "CloseFrmWait"
    Private Delegate Sub RaiseEvent1Callback()
    ''' <summary>
    ''' When called off the dialog's thread, it calls itself again through Invoke on the UI thread,
    ''' which clears waitLicense and closes the dialog.
    ''' </summary>
    Private Shared Sub close_frmWait_CrossThread()
        If waitForm Is Nothing Then Exit Sub

        If waitForm.Visible Then
            If waitForm.InvokeRequired Then
                Dim d As New RaiseEvent1Callback(AddressOf close_frmWait_CrossThread)
                waitForm.Invoke(d, {})
            Else
                If waitForm.Visible Then
                    waitLicense = Nothing
                    waitForm.Close()
                    waitForm = Nothing
                End If
            End If

        End If
    End Sub
#End Region

End Class
