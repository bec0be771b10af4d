' Stand-in for the network license server, another program that is not here. It listens on
' 127.0.0.1 at the port given on its command line (56750 when none is given), answers the port
' probe that AlviRio sends while it searches for the server, and refuses every license request.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports AlviRio.XProtocol

Public Module LicenseServer
    Sub Main(ByVal args As String())
        Dim port As Integer = If(args.Length > 0, CInt(args(0)), 56750)
        Listen(port)
        Console.WriteLine("License server stand-in listening on 127.0.0.1:" & port)
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' Starts listening; each client is served on a thread of its own until the listener stops.
    ''' </summary>
    Public Function Listen(ByVal port As Integer) As TcpListener
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Dim accepting As New Thread(Sub()
                                        Dim clients As New List(Of TcpClient)
                                        Try
                                            Do
                                                Dim client As TcpClient = listener.AcceptTcpClient()
                                                clients.Add(client)
                                                Dim serving As New Thread(Sub() Serve(client)) With {.IsBackground = True}
                                                serving.Start()
                                            Loop
                                        Catch ex As Exception
                                            clients.ForEach(Sub(client) client.Close())
                                        End Try
                                    End Sub) With {.IsBackground = True}
        accepting.Start()
        Return listener
    End Function

    Private Sub Serve(ByVal client As TcpClient)
        Dim received As New List(Of Byte)
        Dim buffer(4095) As Byte
        Try
            Dim stream As NetworkStream = client.GetStream()
            Dim count As Integer = stream.Read(buffer, 0, buffer.Length)
            While count > 0
                received.AddRange(buffer.Take(count))
                Dim message As New List(Of Byte), remaining As New List(Of Byte)
                While XMessage.IsMessageComplete(received, message, remaining)
                    Dim key As New KeyValuePair(Of Integer, String)
                    Dim reply As String = Answer(XMessage.FromByteArray(If(message.Count = 0, received, message).ToArray()).Decrypt(key))
                    If reply IsNot Nothing Then
                        Dim bytes() As Byte = XMessage.Encrypt(reply, key).ToByteArray()
                        stream.Write(bytes, 0, bytes.Length)
                    End If
                    received = remaining
                    message = New List(Of Byte)
                    remaining = New List(Of Byte)
                End While
                count = stream.Read(buffer, 0, buffer.Length)
            End While
        Catch ex As Exception
        End Try
        client.Close()
    End Sub

    ''' <summary>
    ''' The reply to the port probe, or a refusal of a license request (product, code and version,
    ''' one a line): the code on the second line and -1, "no license found", on the third.
    ''' </summary>
    Private Function Answer(ByVal text As String) As String
        If text = "6545666y54434se354gser54ge454" Then Return "A1003264Db93434fA410"
        Dim lines() As String = text.Split({vbCrLf}, StringSplitOptions.None)
        If lines.Length < 3 Then Return Nothing
        Return lines(0) & vbCrLf & lines(1) & vbCrLf & "-1"
    End Function
End Module
