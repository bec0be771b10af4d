' Keeps one TCP connection to the server address and port taken from Connect2Server, sends text as
' encrypted XMessages and raises NewMessageReceived for each decrypted incoming TextMessage.
' Connect starts an asynchronous connect, and callback_Connect finishes it, posts a read and
' flushes the text that Send queued while offline. callback_Read appends bytes to the shared
' received list, cuts out the complete messages, then calls callback_Connect(Nothing) to post the
' next read. Every failure path ends in Disconnect, which closes and clears client and raises
' Disconnected. mPendingMessages is both the offline queue and the lock shared by Send and the
' flush.
Imports System.IO
Imports System.Net.Sockets
Imports AlviRio.XProtocol

Friend Class Connect2ServerMessenger


    Private client As TcpClient
    Private received As New List(Of Byte)

    ''' <summary>
    ''' When a message is received from the connected client we handover an asynchronous notification in form of a String event to any registered listeners.
    ''' </summary>
    Public Event NewMessageReceived(ByVal Msg As String, ByVal key2reply As KeyValuePair(Of Integer, String))

    ''' <summary>
    ''' Occurs when the connected client disconnects.
    ''' </summary>
    Public Event Disconnected()

    ''' <summary>
    ''' Occurs when the instance of Connect2ServerMessenger is being finalized.
    ''' </summary>
    Public Event Finalized()


    Public ReadOnly Property TcpClient As TcpClient
        Get
            Return client
        End Get
    End Property

    Private mTextMsg As String
    Public ReadOnly Property LatestMessageReceived As String
        Get
            Return mTextMsg
        End Get
    End Property


    Private mNoServer As Boolean
    Public mPortNumber As String

    ''' <summary>
    ''' An empty customPort falls back to Connect2Server.PortNumber. The call does nothing while a
    ''' client exists. A port that CInt cannot convert throws, which sets mNoServer and disconnects.
    ''' </summary>
    Sub Connect(Optional customPort As String = "")

        If customPort = "" Then
            ' use assigned port number
            customPort = Connect2Server.PortNumber
        End If
        If client Is Nothing Then
            client = New TcpClient
            Try
                mPortNumber = customPort
                client.BeginConnect(Connect2Server.ServerAddress, CInt(mPortNumber), AddressOf callback_Connect, Nothing)
            Catch ex As Exception
                mNoServer = True
                Disconnect()
            End Try
        End If
    End Sub

    Private Sub callback_Connect(ar As IAsyncResult)

        ' Disconnect may already have cleared client before this callback runs.
        If client Is Nothing Then Return

        ' EndConnect completes the attempt; a failed one leaves client.Connected False.
        Try
            ' With ar Nothing, as when called from callback_Read, this only re-arms a read on the
            ' open connection.
            If ar IsNot Nothing Then client.EndConnect(ar)
        Catch ex As Exception
        End Try

        If client.Connected Then
            mNoServer = False
            Try
                Dim stream As NetworkStream = client.GetStream()
                ' The buffer is passed as AsyncState so that callback_Read can recover it and copy
                ' out what was read.
                Dim buffer(client.ReceiveBufferSize - 1) As Byte
                stream.BeginRead(buffer, 0, buffer.Length, AddressOf callback_Read, buffer)
                SyncLock mPendingMessages
                    If mPendingMessages.Count > 0 Then
                        ' Send is called while this thread already holds the lock, which it may
                        ' take again. Queued entries keep only their text, so they are encrypted
                        ' with the default key.
                        For Each msg In mPendingMessages
                            Send(msg)
                        Next
                        mPendingMessages.Clear()
                    End If
                End SyncLock
            Catch ex As ObjectDisposedException
                Disconnect()
            Catch ex As Exception
                Disconnect()
            End Try
        Else
            mNoServer = True
            Disconnect()
        End If
    End Sub

    ''' <summary>
    ''' This function is asynchronously called when ever a new chunk of data is received.
    ''' Once a whole message is received we fire NewMessageReceived.
    ''' </summary>
    ''' <param name="ar"></param>
    ''' <remarks></remarks>
    Private Sub callback_Read(ar As IAsyncResult)
        Dim recv As Integer
        Dim myBuffer() As Byte = Nothing
        Try
            Dim stream As NetworkStream = client.GetStream()

            myBuffer = TryCast(ar.AsyncState, Byte())
            If myBuffer Is Nothing Then
                callback_Connect(Nothing)
                Return
            End If

            recv = stream.EndRead(ar)

            If recv > 0 Then
                ' Only the first recv bytes are valid. A partial message stays in received until
                ' later reads complete it.
                received.AddRange(myBuffer.Take(recv))

                'Parse group of available messages
                Dim msg As XMessage
                While True

                    Dim returnBuffer As New List(Of Byte)
                    Dim remainingBuffer As New List(Of Byte)
                    ' An empty returnBuffer makes the code parse all of received. remainingBuffer
                    ' holds the bytes that become received for the next pass.
                    If XMessage.IsMessageComplete(received, returnBuffer, remainingBuffer) Then
                        Try
                            If returnBuffer.Count = 0 Then
                                msg = XMessage.FromByteArray(received.ToArray())
                            Else
                                msg = XMessage.FromByteArray(returnBuffer.ToArray())
                            End If
                        Catch ex1 As Exception
                            ' A message that fails to parse discards the buffered bytes, but
                            ' processing still continues with remainingBuffer.
                            received.Clear()
                            GoTo NextMessage
                        End Try

                        'Clear the Buffer now that we have the XMessage Object
                        received.Clear()

                        Select Case msg.Element.Name
                            Case "TextMessage" ' MESSAGE RECEIVED
                                Dim outKey As New KeyValuePair(Of Integer, String)
                                mTextMsg = msg.Decrypt(outKey)
                                ' While this instance is one of the port searchers, a TextMessage
                                ' equal to this fixed marker reports the port as found instead of
                                ' raising the event.
                                If Connect2Server.mSearchersForPort IsNot Nothing AndAlso Connect2Server.mSearchersForPort.Contains(Me) Then
                                    If mTextMsg = "A1003264Db93434fA410" Then
                                        Connect2Server.SearchingForPort_Found(Me)
                                    Else
                                        RaiseEvent NewMessageReceived(mTextMsg, outKey)
                                    End If
                                Else
                                    RaiseEvent NewMessageReceived(mTextMsg, outKey)
                                End If

                                Exit Select
                            Case Else
                                Exit Select
                        End Select
NextMessage:
                        ' If the leftover bytes are not yet a full message, the next pass exits
                        ' with them kept in received.
                        If remainingBuffer Is Nothing OrElse remainingBuffer.Count = 0 Then
                            Exit While
                        End If
                        received = remainingBuffer
                    Else
                        Exit While
                    End If
                End While

                'Use a recursive call to ourself to asynchronously wait for more data.
                callback_Connect(Nothing)

            Else
                'When recv is zero the connection to the server has been closed.
                Disconnect()
            End If

        Catch ex As Exception
            Disconnect()
        End Try
    End Sub

    ''' <summary>
    ''' Closes the connection.
    ''' </summary>
    ''' <remarks></remarks>
    Sub Disconnect()
        ' Disconnected is raised even when client was already Nothing, so listeners may see it
        ' more than once.
        Try
            If client IsNot Nothing Then
                client.Close()
                client = Nothing
            End If

        Catch ex As Exception
        End Try

        RaiseEvent Disconnected()
    End Sub

    Public ReadOnly Property Connected As Boolean
        Get
            Return client IsNot Nothing AndAlso client.Connected
        End Get
    End Property

    Dim mPendingMessages As New List(Of String)

    Sub Send(ByVal TextMsg As String, Optional encKey As KeyValuePair(Of Integer, String) = Nothing)

        SyncLock mPendingMessages
            If Connected Then
                Dim stream As NetworkStream = client.GetStream()
                Dim msg As XMessage = XMessage.Encrypt(TextMsg, encKey)
                Dim buffer() As Byte = msg.ToByteArray()

                Try
                    stream.Write(buffer, 0, buffer.Length)
                Catch e As IOException
                    Disconnect()
                Catch ex As ObjectDisposedException
                    Disconnect()
                Catch ex As Exception
                    Disconnect()
                End Try
            Else
                ' While offline the text is queued, and the flush in callback_Connect sends it
                ' after the next successful connect.
                mPendingMessages.Add(TextMsg)
            End If
        End SyncLock

    End Sub

    Protected Overrides Sub Finalize()
        ' This runs on the finalizer thread, so handlers must not assume a UI thread.
        RaiseEvent Finalized()
        MyBase.Finalize()
    End Sub

    ''' <summary>
    ''' Returns True after a failed connect attempt, and a successful connect resets it to False.
    ''' </summary>
    Public Function NoServer() As Boolean
        Return mNoServer
    End Function

End Class
