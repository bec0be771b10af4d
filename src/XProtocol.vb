Option Explicit On
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml.Linq

Namespace XProtocol

    ''' <summary>
    ''' A message on the wire between Connect2ServerMessenger and the license server: the length of
    ''' its body in 4 bytes, then the body, an XML element in UTF-8.
    ''' </summary>
    Public Class XMessage
        Private mElement As XElement

        Public ReadOnly Property Element As XElement
            Get
                Return mElement
            End Get
        End Property

        Private Sub New(ByVal element As XElement)
            mElement = element
        End Sub

        ''' <summary>
        ''' A TextMessage holding the text encrypted with key, which travels with it so that the
        ''' reply can use it. An empty key is the key numbered 0, with an empty text.
        ''' </summary>
        Public Shared Function Encrypt(ByVal text As String, ByVal key As KeyValuePair(Of Integer, String)) As XMessage
            Dim secret As String = If(key.Value, "")
            Return New XMessage(New XElement("TextMessage", New XAttribute("id", key.Key), New XAttribute("key", secret), BrettCrypto.Encrypt(text, secret)))
        End Function

        ''' <summary>
        ''' Returns the text, and hands back in key the key that a reply is to use.
        ''' </summary>
        Public Function Decrypt(ByRef key As KeyValuePair(Of Integer, String)) As String
            key = New KeyValuePair(Of Integer, String)(CInt(mElement.Attribute("id").Value), mElement.Attribute("key").Value)
            Return BrettCrypto.Decrypt(mElement.Value, key.Value)
        End Function

        Public Function ToByteArray() As Byte()
            Dim body() As Byte = Encoding.UTF8.GetBytes(mElement.ToString(SaveOptions.DisableFormatting))
            Return BitConverter.GetBytes(body.Length).Concat(body).ToArray()
        End Function

        Public Shared Function FromByteArray(ByVal bytes() As Byte) As XMessage
            Return New XMessage(XElement.Parse(Encoding.UTF8.GetString(bytes, 4, BitConverter.ToInt32(bytes, 0))))
        End Function

        ''' <summary>
        ''' True when received holds a whole message. When more bytes follow it, returnBuffer gets the
        ''' message and remainingBuffer the bytes after it; when received is exactly one message, both
        ''' stay empty.
        ''' </summary>
        Public Shared Function IsMessageComplete(ByVal received As List(Of Byte), ByVal returnBuffer As List(Of Byte), ByVal remainingBuffer As List(Of Byte)) As Boolean
            If received.Count < 4 Then Return False
            Dim length As Integer = 4 + BitConverter.ToInt32(received.Take(4).ToArray(), 0)
            If received.Count < length Then Return False
            If received.Count > length Then
                returnBuffer.AddRange(received.Take(length))
                remainingBuffer.AddRange(received.Skip(length))
            End If
            Return True
        End Function
    End Class

    ''' <summary>
    ''' Encrypts a text with AES under a key made from a text; the result is in base 64, with the IV
    ''' first.
    ''' </summary>
    Public Class BrettCrypto
        Public Shared Function Encrypt(ByVal text As String, ByVal key As String) As String
            Using cipher As Aes = NewCipher(key)
                Dim plain() As Byte = Encoding.UTF8.GetBytes(text)
                Dim encrypted() As Byte = cipher.CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length)
                Return Convert.ToBase64String(cipher.IV.Concat(encrypted).ToArray())
            End Using
        End Function

        Public Shared Function Decrypt(ByVal text As String, ByVal key As String) As String
            Dim data() As Byte = Convert.FromBase64String(text)
            Using cipher As Aes = NewCipher(key)
                cipher.IV = data.Take(16).ToArray()
                Return Encoding.UTF8.GetString(cipher.CreateDecryptor().TransformFinalBlock(data, 16, data.Length - 16))
            End Using
        End Function

        Private Shared Function NewCipher(ByVal key As String) As Aes
            Dim cipher As Aes = Aes.Create()
            Using hash As SHA256 = SHA256.Create()
                cipher.Key = hash.ComputeHash(Encoding.UTF8.GetBytes(key))
            End Using
            Return cipher
        End Function
    End Class

End Namespace
