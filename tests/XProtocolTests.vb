Imports AlviRio.XProtocol

''' <summary>
''' Feeds XMessage bytes to IsMessageComplete in pieces and in pairs, then decrypts what it returns.
''' </summary>
Public Class XProtocolTests
    <Fact>
    Public Sub MessagesComeBackWholeHoweverTheBytesArrive()
        Dim key As New KeyValuePair(Of Integer, String)(7, "secret")
        Dim first() As Byte = XMessage.Encrypt("Product" & vbCrLf & "CODE" & vbCrLf & "1.0", key).ToByteArray()
        Dim second() As Byte = XMessage.Encrypt("second", Nothing).ToByteArray()

        ' Every proper prefix of the first message is incomplete, including the four length bytes
        ' alone.
        For split As Integer = 1 To first.Length - 1
            Dim returnBuffer As New List(Of Byte), remainingBuffer As New List(Of Byte)
            Assert.False(XMessage.IsMessageComplete(first.Take(split).ToList(), returnBuffer, remainingBuffer))
        Next

        Dim both As List(Of Byte) = first.Concat(second).ToList()
        Dim firstBuffer As New List(Of Byte), rest As New List(Of Byte)
        Assert.True(XMessage.IsMessageComplete(both, firstBuffer, rest))
        Dim replyKey As New KeyValuePair(Of Integer, String)
        Assert.Equal("Product" & vbCrLf & "CODE" & vbCrLf & "1.0", XMessage.FromByteArray(firstBuffer.ToArray()).Decrypt(replyKey))
        ' The reply key comes back as the sent pair, 7 and "secret".
        Assert.Equal(key, replyKey)

        Dim secondBuffer As New List(Of Byte), none As New List(Of Byte)
        Assert.True(XMessage.IsMessageComplete(rest, secondBuffer, none))
        ' rest holds exactly one message, so secondBuffer stays empty and rest itself is parsed.
        Assert.Empty(secondBuffer)
        Assert.Equal("second", XMessage.FromByteArray(rest.ToArray()).Decrypt(replyKey))

        ' BrettCrypto on its own round-trips under the same text key.
        Assert.Equal("saved seats", BrettCrypto.Decrypt(BrettCrypto.Encrypt("saved seats", "k"), "k"))
    End Sub
End Class
