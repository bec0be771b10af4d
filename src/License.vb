Option Explicit On
Imports System.IO
Imports Microsoft.Win32

''' <summary>
''' Each License instance holds one app's options, its activation key and its network server status.
''' Instances are cached in mCollection by app code, so later NewLicense calls with the same code
''' return the same object.
''' </summary>
Public Class License
    Public Shared Event networkLicenseChanged(ByVal msg As String)
    ''' <summary>
    ''' A Shared event can only be raised from inside its own class, so this wrapper lets other code
    ''' in the assembly raise it.
    ''' </summary>
    Friend Shared Sub networkLicenseChangedRaise(msg As String)
        RaiseEvent networkLicenseChanged(msg)
    End Sub
    ''' <summary>
    ''' Status holds one of these values. Apart from NotYetInit, which the constructor sets,
    ''' Connect2Server.Check is the only shown call that receives the instance and could set them;
    ''' NetworkStatus2Text turns each value into a message.
    ''' </summary>
    Enum ServerStatus
        NotYetInit = 0

        NoLicense = 1
        RunOutOfLicense = 2
        LicenseOK = 3
        OldLicenseOK = 4
        NoOldLicense = 5

        LicensesAreLocked = 6 'Server.LicensesAreLocked
    End Enum

    ''' <summary>
    ''' ModelSpaceCount limits the trial by the number of entities in the active drawing's model
    ''' space. RegistryRead limits it by days counted from a date stored in the registry.
    ''' </summary>
    Enum TrialMode
        ModelSpaceCount = 0
        RegistryRead = 1
    End Enum

    Friend Status As ServerStatus
    ''' <summary>
    ''' Hours, shown with up to two decimals by NetworkStatus2Text when Status is LicensesAreLocked.
    ''' </summary>
    Friend lockedTimePending As Double

    ''' <summary>
    ''' Licensed, TrialOK, CheckLicenseOrTrial and EnterActivationKey return this marker on success,
    ''' and callers compare against it. Failure paths return "True" or "" instead.
    ''' </summary>
    Friend Shared Function const_Licensed() As String
        Return "13A5W354SF874WER354A341G3D241G3"
    End Function

    Friend Shared Function const_Password() As String
        Return "<PASSWORD>"
    End Function

    ''' <summary>
    ''' On a wrong pass the list is returned empty rather than raising an error.
    ''' </summary>
    Public Shared Function GetAppPaths(pass As String) As List(Of String)
        Dim v As New List(Of String)
        If pass = const_Password() Then
            For Each item As License In mCollection
                v.Add(item.mOptions.AppPath)
            Next

        End If
        Return v
    End Function
    ''' <summary>
    ''' Does nothing on a wrong pass, and only shows a message when no license has been created yet.
    ''' </summary>
    Public Shared Sub ActivateApps(pass As String)
        If pass = const_Password() Then
        Else
            Exit Sub
        End If
        If mCollection.Count = 0 Then
            MessageBox.Show("No registered app found.", MessageBoxTitle)
            Exit Sub
        End If
        Call New frmActivateApps().ShowDialog()
    End Sub

    Private Shared ReadOnly Property NoServer() As Boolean
        Get
            Return Connect2Server.mMessenger.NoServer
        End Get
    End Property
    Shared Function NetworkStatus2Text(status As ServerStatus) As String
        Select Case status
            Case ServerStatus.LicenseOK
                Return "Network license received."
            Case ServerStatus.NoLicense
                Return "No license found on server."
            Case ServerStatus.NoOldLicense
                ' IIf returns Object, which is converted to String on return. NoServer separates a
                ' missing server from one that does not answer.
                Return IIf(NoServer, "No license. No Server.", "No license. Server does not respond.")
            Case ServerStatus.OldLicenseOK
                Return IIf(NoServer, "Temporarily using old license. No Server.", "Temporarily using old license. Server does not respond.")
            Case ServerStatus.RunOutOfLicense
                Return "All licenses on server are in use."
            Case ServerStatus.NotYetInit
                Return "Not yet check."
            Case ServerStatus.LicensesAreLocked
                Return "Licenses are locked for a period of time."
            Case Else
                Return "Error"
        End Select
    End Function
    ''' <summary>
    ''' Adds two cases before the shared mapping: keys that are not network keys, and the locked
    ''' state with its pending hours.
    ''' </summary>
    Function NetworkStatus2Text() As String
        If Me.IsNetworkLicense = False Then
            Return "This is not a network license."
        End If
        If Status = ServerStatus.LicensesAreLocked Then
            Return "Licenses are locked for " & Me.lockedTimePending.ToString("0.##") & " hrs"
        End If
        Return NetworkStatus2Text(Status)
    End Function
    Public ReadOnly Property NetworkStatus() As ServerStatus
        Get
            Return Status
        End Get
    End Property

    Friend Sub New()
        Status = ServerStatus.NotYetInit
    End Sub

    ''' <summary>
    ''' Keyed by iCode. Reading a missing key throws, and NewLicense relies on that to detect the
    ''' first request for an app.
    ''' </summary>
    Friend Shared mCollection As New Collection
    Public Shared Function NewLicense(initOptions As LicenseOptions, passWord As String) As License


        If passWord <> const_Password() Then
            Throw New Exception("Invalid access to License dll")
        End If

        If Not Directory.Exists(initOptions.AppPath) Then
            Throw New Exception("App folder path not found: " & initOptions.AppPath)
        End If

        Dim value As License
        Try
            ' A cache hit returns the existing instance and ignores the options passed in. Only
            ' the exception from a missing key leads to building a new instance.
            value = mCollection(initOptions.iCode)
        Catch ex As Exception
            ' Uses And, so all three fields are evaluated even when an earlier one is already
            ' empty.
            If initOptions.ProductName <> Nothing And initOptions.AppPath <> Nothing And initOptions.ProductVersion IsNot Nothing Then
            Else
                Throw New Exception("License info is not suffice. Please check Product Name, App Path, Product Version.")
            End If
            value = New License()
            value.InitLicense(initOptions, passWord)
            mCollection.Add(value, value.mOptions.iCode)
        End Try
        Return value
    End Function
    Public Shared Function NewLicense(appCode As String, passWord As String) As License
        If passWord <> const_Password() Then
            MsgBox("Invalid license")
            Return Nothing
        End If
        ' Only looks up an existing entry and never creates one. An unregistered appCode makes the
        ' Collection indexer throw to the caller.
        Dim value As License = mCollection(appCode)
        Return value
    End Function
    Friend Property ActivationKey As String
        Get
            Return mActivationKey
        End Get
        Set(ByVal value As String)
            ' Spaces are removed everywhere, not just at the ends, before the key is stored and
            ' saved as registry value "z".
            value = value.Trim()
            value = value.Replace(" ", "")
            mActivationKey = value

            Try
                Dim aregkey As RegistryKey
                aregkey = pGetRegistryKey()
                aregkey.SetValue("z", Me.mActivationKey)
                ' Network keys are only stored here; the server check happens later in Licensed.
                If Me.mActivationKey Like "Network*" Then
                Else
                    ' Non-network keys that prove to be a valid expiry extension switch the trial
                    ' to registry-date mode. The end date is then written with a ">" prefix, which
                    ' GetRegisteredDate reads as an end date instead of a start date. A Nothing
                    ' result compares equal to "", so nothing is written in that case.
                    Dim result As String = LicenseExtendedTo(mActivationKey)
                    If result <> "" Then
                        Call SwitchToReadRegMode()
                        If Me.mOptions.IsPurchasedTrial Then
                            aregkey.SetValue("p", ">" & result)
                        Else
                            aregkey.SetValue("d", ">" & result)
                        End If
                    Else
                    End If

                End If
            Catch ex As Exception
                MessageBox.Show("Can't save ActivationKey to activate the app: " & ex.Message,
                    "FENROTOR World")
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Only changes a ModelSpaceCount trial. A trial already in RegistryRead mode keeps its current
    ''' limit.
    ''' </summary>
    Private Sub SwitchToReadRegMode()
        If Me.mOptions.TrialMode <> TrialMode.ModelSpaceCount Then
            Exit Sub
        End If

        Me.mOptions.TrialMode = TrialMode.RegistryRead
        Me.mOptions.TrialLimit = 30
    End Sub
    Friend mActivationKey As String
    ''' <summary>
    ''' Accepts two lowercased forms: "expired…date=yyyyMMdd &gt; code", or eight date digits, then
    ''' "a", then the code. The code must equal Encrypt of the single-license computer ID plus
    ''' "expireddate=" plus the date, keyed by iCode. On a match the result is "#" plus the hex of
    ''' Date.ToBinary, the same encoding GetRegisteredDate decodes. Any mismatch or parse error
    ''' returns Nothing.
    ''' </summary>
    Friend Function LicenseExtendedTo(ByVal EnterKey As String) As String
        EnterKey = EnterKey.ToLower
        If EnterKey Like "expired*date*=*" OrElse EnterKey Like "########a*" Then

            Dim aPair() As String, paireddate As String
            paireddate = ""
            Dim tmp As String
            Try
                If EnterKey Like "expired*date*=*" Then
                    ' Without a ">" the value aPair(1) is out of range, and the Catch returns
                    ' Nothing.
                    aPair = EnterKey.Split(">"c)
                    paireddate = aPair(0).TrimEnd()
                    EnterKey = aPair(1).TrimStart()
                    paireddate = paireddate.Split("="c)(1).TrimStart()

                Else
                    paireddate = EnterKey.Substring(0, 8)
                    ' Substring(9) skips the eight date digits and the "a" separator.
                    EnterKey = EnterKey.Substring(9) ' 8 + a
                End If
                tmp = Encrypt(ComputerID_SingleLicense(Me.mOptions.UseComputerNameAsID) & "expireddate=" & paireddate, Me.mOptions.iCode)
                If tmp = EnterKey Then ' verified
                    Dim newdate As Date
                    ' A date part that is not a valid yyyyMMdd date throws here, and the Catch
                    ' returns Nothing.
                    newdate = DateTime.ParseExact(paireddate, "yyyyMMdd", Nothing)
                    paireddate = "#" & Hex(newdate.ToBinary)
                    Return paireddate
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Return Nothing
            End Try
        End If
        Return Nothing
    End Function


    ''' <summary>
    ''' Once set, Licensed returns at once without re-checking. It is set only by a matched machine
    ''' key, never by a network check, and Deactivate clears it.
    ''' </summary>
    Private mLicensed As Boolean = False
    Friend mOptions As LicenseOptions
    Private Sub InitLicense(initOptions As LicenseOptions, passWord As String)
        If passWord <> const_Password() Then
            MsgBox("Invalid license")
            Exit Sub
        End If
        Me.mOptions = initOptions
        Call readLicenselic()

    End Sub

    ''' <summary>
    ''' Reads the key from registry value "z". "Deactivated" gives an empty key and skips the
    ''' license files. The encrypted full computer ID written by Licensed is turned back into this
    ''' machine's key. Any other non-empty value is kept as is, and only an empty value falls
    ''' through to the files.
    ''' </summary>
    Private Sub readLicenselic()
        mActivationKey = ""
        Dim regkey As RegistryKey
        Try
            regkey = pGetRegistryKey()
            mActivationKey = regkey.GetValue("z")
            If mActivationKey = Nothing Then
                mActivationKey = ""
            End If
            If mActivationKey = "Deactivated" Then
                mActivationKey = ""
                Exit Sub
            End If
            ' This matches the value Licensed writes after a successful match, so later runs are
            ' licensed without the license files.
            If mActivationKey = Me.Encrypt(UCase(ComputerID()), mOptions.iCode) Then
                mActivationKey = KeyGen(ComputerID_SingleLicense(mOptions.UseComputerNameAsID))
                Exit Sub
            ElseIf mActivationKey = "" Then
            Else : Exit Sub
            End If

        Catch ex As Exception
        End Try

        Try
            'no license registry info defined
            'read file
            For Each str As String In {"License.lic", "Key.txt", "License.ini"}

                Dim licPath As String
                licPath = System.IO.Path.Combine(mOptions.AppPath, str)

                If File.Exists(licPath) Then

                    Try
                        Dim message As String = My.Computer.FileSystem.ReadAllText(licPath)
                        If message <> "" Then
                            Me.ActivationKey = message

                            If Licensed() = const_Licensed() Then
                                Exit Sub
                            End If

                        End If

                    Catch ex As Exception

                    End Try
                End If
            Next str
        Catch ex As Exception
            Me.mActivationKey = ""
        End Try

        Return
    End Sub

    ''' <summary>
    ''' Check License. Return const_Licensed if the license or the trial is OK.
    ''' Otherwise open the activation form and return its result, or return "True" if NoOpenAct is set.
    ''' </summary>
    ''' <param name="NoOpenAct"></param>
    ''' <param name="dayleft">Return day left</param>
    ''' <remarks></remarks>
    Public Function CheckLicenseOrTrial(Optional ByVal NoOpenAct As Boolean = False, Optional ByRef dayleft As Integer = 0, Optional ByVal CheckTrialOnly As Boolean = False) As String
        If Not CheckTrialOnly Then
            If Me.Licensed = const_Licensed() Then
                Return const_Licensed()
            End If
        End If

        If TrialOK(dayleft) = const_Licensed() Then
            Return const_Licensed()
        End If
        If Not NoOpenAct Then
            Return EnterActivationKey()
        Else
            Return "True"
        End If
    End Function

    Public Function EnterActivationKey(Optional ByVal Message As String = "",
                                       Optional ByVal parentHWN As Long = 0) As String
        ' The form receives this instance through mLicense. After the form closes, success is
        ' judged only by calling Licensed.
        Dim aForm As New frmActivate
        If Message <> "" Then
            aForm.lbMessage1.Text = Message
        End If
        aForm.mLicense = Me
        Try
            ' Without an explicit parent, the host application's main window is used. Any failure
            ' reading HWND is swallowed, and the dialog then opens without an owner.
            If parentHWN = 0& And Me.mOptions.AcadAppCOM IsNot Nothing Then
                parentHWN = Me.mOptions.AcadAppCOM.HWND
            End If
        Catch ex As Exception

        End Try
        If parentHWN > 0 Then
            Try
                ' NativeWindow wraps the existing handle only so it can own the dialog; the handle
                ' is released once the dialog closes.
                Dim parent As New NativeWindow
                parent.AssignHandle(New System.IntPtr(parentHWN))
                aForm.ShowDialog(parent)
                parent.ReleaseHandle()
            Catch ex As Exception
                aForm.ShowDialog()
                aForm.TopMost = True
                aForm.TopLevel = True
            End Try
        Else
            aForm.ShowDialog()
        End If


        If Licensed() = const_Licensed() Then Return const_Licensed()
        Return ""
    End Function

    Public ReadOnly Property IsNetworkLicense() As Boolean
        Get
            ' NoNetworkLicense overrides the key, so even a "Network…" key reports False.
            If Me.mOptions.NoNetworkLicense = True Then Return False
            Return mActivationKey Like "Network*"
        End Get
    End Property

    ''' <summary>
    ''' latestAttempt and noserverAttempts throttle how often Licensed forces the connecting screen
    ''' after earlier server failures. BlueBoxShown starts the throttle window.
    ''' </summary>
    Private latestAttempt As Date
    Private noserverAttempts As Integer
    Friend Sub BlueBoxShown()
        latestAttempt = Now
        noserverAttempts = 1
    End Sub

    ''' <summary>
    ''' Returns True while the counter is between 1 and 90 and less than 600 seconds have passed
    ''' since BlueBoxShown. A counter of 0 means no throttle. When the counter passes 90 it resets
    ''' to 0 and that call is not frozen; Licensed then increments it back to 1.
    ''' </summary>
    Private Function IsInFrozenAttempt() As Boolean
        Dim MaxAttempt As Integer = 90

        If noserverAttempts <= 0 Then Return False
        If noserverAttempts > MaxAttempt Then
            noserverAttempts = 0
            Return False
        End If
        Return Now.Subtract(latestAttempt).TotalSeconds < 600
    End Function

    Public Sub Deactivate()
        Dim regkey As RegistryKey
        regkey = pGetRegistryKey()
        Try
            ' readLicenselic treats this marker as "no key", so the license files are not reread
            ' even if they could not be deleted.
            regkey.SetValue("z", "Deactivated")
            For Each str As String In {"License.lic", "Key.txt", "License.ini"}

                Dim licPath As String
                licPath = System.IO.Path.Combine(mOptions.AppPath, str)
                If File.Exists(licPath) Then
                    Try
                        File.Delete(licPath)
                    Catch ex As Exception

                    End Try
                End If
            Next
        Catch ex As Exception
        End Try
        Me.mLicensed = False
        mActivationKey = ""
    End Sub


    ''' <summary>
    ''' Returns the cached success when set. Otherwise it reloads the key, sends "Network…" keys to
    ''' Connect2Server.Check, and compares all other keys with this machine's generated key. "True"
    ''' means not licensed.
    ''' </summary>
    Public Function Licensed(Optional ByVal showConnecting As Boolean = False,
                             Optional ByVal NoWaitingSearchingForServer As Boolean = False,
                             Optional ByVal IgnorePreFailedAttempts As Boolean = False) As String
        If Me.mLicensed Then
            Return const_Licensed()
        End If

        readLicenselic()
        If mActivationKey Like "Network*" Then
            ' With network licensing disabled, a network key is cleared, falls to the normal
            ' branch, and cannot match.
            If Me.mOptions.NoNetworkLicense = True Then
                mActivationKey = ""
            End If
        End If

        If mActivationKey Like "Network*" Then
            Dim frozenAttempt As Boolean = False
            ' Either flag skips the throttle and keeps showConnecting as passed. After an
            ' old-license or no-old-license result, the connecting screen is forced unless the
            ' call falls inside the frozen window.
            If IgnorePreFailedAttempts Or NoWaitingSearchingForServer Then
            ElseIf Me.Status = ServerStatus.NoOldLicense OrElse Me.Status = ServerStatus.OldLicenseOK Then
                frozenAttempt = IsInFrozenAttempt()
                noserverAttempts += 1
                If frozenAttempt Then
                Else
                    showConnecting = True
                End If
            Else
                'show connecting screen.
            End If

            Dim result As Boolean
            Dim errCatch As Integer = 1
            Try
                ' The first check after construction always shows the connecting screen.
                If Status = ServerStatus.NotYetInit Then showConnecting = True
                ' An exception leaves result at False, so the method falls through to "True".
                result = Connect2Server.Check(Me, showConnecting)
            Catch ex As Exception

            End Try
            If result = True Then
                ' not set mLicensed to avoid instant re-check from single license

                Return const_Licensed()
            End If

            If IgnorePreFailedAttempts Then
            Else

            End If

        Else : 'normal case
            ' A key equal to SpecialKey is replaced by this machine's key, so it always matches.
            ' Other keys may list several candidates separated by "-", ";", "," or newlines; for
            ' example "111-222" is tested as "111" and "222". Each candidate may also carry an "A"
            ' prefix.
            Dim Listactkey As String = mActivationKey
            Dim single_AcktivationKey As String
            If mOptions.SpecialKey <> "" AndAlso mActivationKey = mOptions.SpecialKey Then
                mActivationKey = KeyGen(ComputerID_SingleLicense(mOptions.UseComputerNameAsID))
                Listactkey = mActivationKey
                single_AcktivationKey = Listactkey
            Else
                single_AcktivationKey = KeyGen(ComputerID_SingleLicense(mOptions.UseComputerNameAsID))
                Listactkey = Listactkey.Replace("-", vbNewLine)
                Listactkey = Listactkey.Replace(";", vbNewLine)
                Listactkey = Listactkey.Replace(",", vbNewLine)
                Listactkey = Listactkey.Replace(" ", "")
            End If
            Dim Alicense() As String
            Alicense = Listactkey.Split({vbNewLine}, StringSplitOptions.None)
            Dim keygen1 As String
            For Each keygen1 In Alicense
                If keygen1 = single_AcktivationKey OrElse keygen1 = "A" & single_AcktivationKey Then
                    Me.mLicensed = True
                    Try
                        Dim aregkey As RegistryKey
                        aregkey = pGetRegistryKey()
                        ' Stores the encrypted full ComputerID, not the single-license ID, so
                        ' readLicenselic can recognize this machine on later runs.
                        aregkey.SetValue("z", Encrypt(ComputerID().ToUpper, mOptions.iCode))
                    Catch ex As Exception

                    End Try

                    Return const_Licensed()
                End If
            Next
        End If

        Return "True"
    End Function

    ''' <summary>
    ''' The same ID and iCode always give the same key, because Encrypt is deterministic.
    ''' </summary>
    Private Function KeyGen(ByVal ComputerID As String) As String
        'Encrypt the Computer ID
        Return Encrypt(UCase(ComputerID), mOptions.iCode)
    End Function

    ''' <summary>
    ''' Sums the squares of the character codes, starting from 1. For "AB" this is 1 + 4225 + 4356 =
    ''' 8582, and the last three digits, "582", are appended to myCode. The result is the total plus
    ''' the first code character plus the length, modulo 7, giving r in 0..6. 13^r is prefixed,
    ''' three rotate-and-take passes with shifts r+1 to r+3 scramble the text, and each character
    ''' becomes the first digit of its squared code. The output is digits only, one per character.
    ''' </summary>
    Private Function Encrypt(ByVal Text As String, ByVal myCode As String) As String
        'Security subroutine - encrypts the data of the software.

        Dim Index, CurrentLen As Integer
        Dim EncryptedText As String = ""
        Dim TextChar As String = ""
        Dim TextNum As Long = 1
        CurrentLen = Len(Text)
        For Index = 1 To CurrentLen
            TextChar = Mid(Text, Index, 1)
            TextNum += Asc(TextChar) ^ 2
        Next
        ' TextNum minus TextNum \ 1000 * 1000 is the remainder modulo 1000. Str adds a leading
        ' space for non-negative numbers, which LTrim removes; myCode is therefore never empty
        ' before Asc reads it.
        myCode &= LTrim(Str(TextNum - TextNum \ 1000 * 1000))
        TextNum = TextNum + Asc(myCode) + Len(Text)
        TextNum = TextNum - TextNum \ 7 * 7
        ' 13^r is at most 4826809 and is exact, so it joins the text as plain digits.
        Text = 13 ^ TextNum & Text & myCode

        For Index = 1 To 3
            TextNum += 1
            CurrentLen = Len(Text)
            ' Each step rotates the remaining text left by the shift, then moves its first
            ' character to the output. The length is unchanged after each pass.
            Do While CurrentLen > 0
                Text = SwapchsFor(Text, TextNum)
                EncryptedText += Mid(Text, 1, 1)
                Text = Mid(Text, 2, CurrentLen - 1)
                CurrentLen = Len(Text)
            Loop
            Text = EncryptedText
            EncryptedText = ""
        Next

        CurrentLen = Len(Text)
        For Index = 1 To CurrentLen
            TextChar = Mid(Text, Index, 1)
            ' For example, "A" has code 65, which squares to 4225, giving "4".
            TextNum = Asc(TextChar) ^ 2
            TextChar = CStr(TextNum)
            TextChar = Mid(TextChar, 1, 1)
            EncryptedText &= TextChar
        Next

        Encrypt = EncryptedText


    End Function

    ''' <summary>
    ''' Rotates left by number when the text is longer than number; for example "ABCDE" with 2 gives
    ''' "CDEAB". Shorter text is returned unchanged.
    ''' </summary>
    Private Function SwapchsFor(ByVal Text As String, ByVal number As Long)
        'Code subroutine - Used to encrypt the data of the software.

        Dim Length As Integer
        Length = Len(Text)
        If Length > number Then
            SwapchsFor = Mid(Text, 1 + number, Length - number) & Mid(Text, 1, number)
        Else
            SwapchsFor = Text
        End If

    End Function


    Public Function ThisDrawing()
        If Me.mOptions.AcadAppCOM Is Nothing Then Return Nothing
        Return Me.mOptions.AcadAppCOM.ActiveDocument
    End Function
    ''' <summary>
    ''' ModelSpaceCount mode passes when there is no drawing or the model space holds fewer entities
    ''' than TrialLimit. In registry mode the end date is the stored start date plus TrialLimit, or
    ''' the stored end date for an extended trial.
    ''' </summary>
    Public Function TrialOK(Optional ByRef dayleft As Integer = 0,
                            Optional ByRef isExtended As Boolean = False) As String
        'Purpose: to check whether the trial is still running

        If mOptions.IsPurchasedTrial Then
            Call SwitchToReadRegMode()
        End If
        If Me.mOptions.TrialMode = TrialMode.ModelSpaceCount Then
            If Me.ThisDrawing() Is Nothing Then
                Return (const_Licensed())
            End If
            If Me.ThisDrawing().Modelspace.Count < mOptions.TrialLimit Then
                Return (const_Licensed())
            End If
            Return "True"
        End If

        ' Holds today's date and is the date the end date is compared against.
        Dim gRegStartDate As Date = Today
        Dim strDate, endDate As Date
        Dim extended As Boolean = False


        Try
            strDate = GetRegisteredDate(extended)
        Catch ex As Exception
            MessageBox.Show("Error occurs when access Window Registry. Trial period can't start. " & vbNewLine & ex.Message, MessageBoxTitle)
            Return "True"
        End Try
        If extended Then
            endDate = strDate 'registry includes isExtended info.
        Else
            endDate = strDate.AddDays(mOptions.TrialLimit)
        End If
        isExtended = extended
        dayleft = (endDate - gRegStartDate).Days
        If extended Then
        Else
            ' With a 30-day limit and a stored start 5 days after the current clock, dayleft is
            ' 35. The comparison date then moves past the end date, and the trial fails.
            If dayleft > mOptions.TrialLimit Then ' wrong computer time. clock pushed back 
                gRegStartDate = endDate.AddDays(1)
            End If
        End If

        If (endDate >= gRegStartDate) Then
            Return (const_Licensed())
        End If
        Return "True"
    End Function


    ''' <summary>
    ''' The path is CLASSES under CurrentUser, or LocalMachine when TrialMode_UseLocalMachineRegKey
    ''' is set or CurrentUser fails. Below that come a fixed subkey and a key named from iCode, the
    ''' appendix and the hex serial of the current drive. Errors from CreateSubKey are swallowed, so
    ''' a key that cannot be created makes OpenSubKey return Nothing.
    ''' </summary>
    Private Function pGetRegistryKey() As RegistryKey
        Dim keyName As String
        keyName = "{" & mOptions.iCode & mOptions.iCode_Appendix & Hex(DriveSerialNumber("")) & "}"

        'methods
        Dim aregkey As RegistryKey
        Dim TrialMethod As Integer

        If mOptions.TrialMode_UseLocalMachineRegKey = False Then GoTo S01

S00:        'LocalMachine only
        TrialMethod = 1
        aregkey = Registry.LocalMachine
        aregkey = aregkey.OpenSubKey("SOFTWARE\\CLASSES", RegistryKeyPermissionCheck.ReadWriteSubTree)
        GoTo S02

S01:        'CurrentUser ' if access is denied, try Local
        Try
            aregkey = Registry.CurrentUser
            aregkey = aregkey.OpenSubKey("SOFTWARE\\CLASSES", RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
            GoTo S00
        End Try

S02:        Try
            aregkey.CreateSubKey("AutoLispFile")
        Catch ex As Exception

        End Try
        aregkey = aregkey.OpenSubKey("AutoLispFile",
                                     RegistryKeyPermissionCheck.ReadWriteSubTree)
        Try
            aregkey.CreateSubKey(keyName)
        Catch ex As Exception
        End Try
        aregkey = aregkey.OpenSubKey(keyName, RegistryKeyPermissionCheck.ReadWriteSubTree)
        Return aregkey
    End Function
    ''' <summary>
    ''' Reads value "p" for purchased trials and "d" otherwise. A missing value starts the trial by
    ''' storing today as "#" plus the hex of ToBinary. A "&gt;" prefix marks an end date, and the
    ''' date itself is either "#hex" binary or yyyyMMdd.
    ''' </summary>
    Private Function GetRegisteredDate(ByRef IsEndingDate As Boolean) As Date

        'Purpose: to return a Date Registry key or create one if it doesn't exist
        Dim keyName As String
        keyName = "{" & mOptions.iCode & mOptions.iCode_Appendix & Hex(DriveSerialNumber("")) & "}"

        'methods
        Dim aregkey As RegistryKey
        aregkey = pGetRegistryKey()

        Dim k As String
        Dim aString As String
        If mOptions.IsPurchasedTrial Then k = "p" Else k = "d"

        Try
            aString = aregkey.GetValue(k)
            If aString Is Nothing Then Throw New InvalidOperationException("Trial date not found.")

        Catch ex As Exception

MakeNewTrial:   'd not found. first time trial
            GetRegisteredDate = Today
            aString = "#" & Hex(GetRegisteredDate.ToBinary)
            ' An exception from SetValue inside this Catch propagates to TrialOK, which shows the
            ' registry error.
            aregkey.SetValue(k, aString)
            Return Today
        End Try
        Try

            If aString.Substring(0, 1) = ">" Then
                aString = aString.Substring(1)
                IsEndingDate = True
            End If

            If aString.Substring(0, 1) = "#" Then
                aString = aString.Substring(1)
                GetRegisteredDate = Date.FromBinary(Long.Parse(aString, Globalization.NumberStyles.HexNumber))
            Else
                GetRegisteredDate = DateTime.ParseExact(aString, "yyyyMMdd", Nothing)
            End If

        Catch ex As Exception
            ' An unreadable value becomes an end date of yesterday, so TrialOK reports the trial
            ' as over.
            IsEndingDate = True
            GetRegisteredDate = Today - New TimeSpan(1, 0, 0, 0)
        End Try

    End Function

End Class
