Imports AlviRio.License

Public Structure LicenseOptions

    Public AppPath As String


    Public AcadAppCOM As Object

    '----server information if available
    Public iCode As String
    '-- iCode suffix including version information. In order to get the FENROTOR key operating on licenses
    'that our clients are using, we need to use iCode+iCode_Appendix
    Public iCode_Appendix As String

    Public ProductName As String
    Public ProductVersion As Version
    '---------------------------------------------------------------------------former design using the same project to protect different product
    Public SpecialKey As String

    Public TrialMode As TrialMode
    Public TrialMode_UseLocalMachineRegKey As Boolean

    Private mTrialLimit As Integer

    Public AlternativeMessage1 As String
    Public AlternativeMessage2 As String
    Public AlternativeMessage3 As String

    Friend ServerDownAllow As Double
    Friend MaxHoursToUse As Double

    Friend StartUsageTime As Date
    Friend RunCountAfter As Integer
    Friend RequestMsg As String

    Public Property TrialLimit As Integer
        Get
            If mTrialLimit = 0 Then
                If TrialMode = TrialMode.ModelSpaceCount Then
                    mTrialLimit = 700
                Else
                    mTrialLimit = 30
                End If
            End If

            Return mTrialLimit
        End Get
        Set(ByVal Value As Integer)
            mTrialLimit = Value

            mTrialLimit = Me.TrialLimit
        End Set
    End Property

    Public UseComputerNameAsID As Boolean
    'can enable trial mode despite a transaction failure.
    Public IsPurchasedTrial As Boolean
    'switch between on|off to check with internet or not
    Public NoNetworkLicense As Boolean

    Public NoServer_MaxAttempt As Integer
    Public NoServer_MinAttemptInternal As Integer
    Public NoServer_FrozenAfterAttempts As Integer
End Structure
