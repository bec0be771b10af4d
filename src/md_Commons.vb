Option Explicit On
Imports System.Globalization
Imports System.Threading

Module md_Commons
    ''' <summary>
    ''' The server sends its numbers with "." as the decimal point; the current thread reads them so.
    ''' </summary>
    Sub SetDecimalSymbol()
        Dim culture As CultureInfo = CType(Thread.CurrentThread.CurrentCulture.Clone(), CultureInfo)
        culture.NumberFormat.NumberDecimalSeparator = "."
        Thread.CurrentThread.CurrentCulture = culture
    End Sub

    Function MessageBoxTitle() As String
        Return "FENROTOR World"
    End Function

    ''' <summary>
    ''' The number of this computer, read from the serial number of its drive.
    ''' </summary>
    Function ComputerID() As String
        Return (DriveSerialNumber("") And &HFFFFFFFFL).ToString()
    End Function

    Function ComputerID_SingleLicense(ByVal UseComputerNameAsID As Boolean) As String
        If UseComputerNameAsID Then Return Environment.MachineName
        Return ComputerID()
    End Function
End Module
