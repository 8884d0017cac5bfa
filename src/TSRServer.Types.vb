Imports System.ServiceProcess
Imports System.IO
Imports System.Text
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Mail
Imports System.Net.Sockets


Partial Public Class TSRServer
    Inherits System.ServiceProcess.ServiceBase

    Public Class EmbeddedResourceReader
        Friend Function GetFromResources(ByVal resourceName As String) As String
            Dim resourceAssembly As Reflection.Assembly
            resourceAssembly = Me.GetType().Assembly
            'Get a Stream for the file in the Embedded Resources.
            Using resourceStream As Stream = resourceAssembly.GetManifestResourceStream(resourceName)
                Try
                    'Copy the embedded resource stream into a StreamReader
                    Using sr As New StreamReader(resourceStream)
                        Return sr.ReadToEnd()
                    End Using
                Catch
                    Return ""
                End Try
            End Using
        End Function
        Friend Function GetBinaryFromResources(ByVal resourceName As String) As Byte()
            Dim resourceAssembly As Reflection.Assembly
            resourceAssembly = Me.GetType().Assembly
            'Get a Stream for the file in the Embedded Resources.
            Try
                Using resourceStream As Stream = resourceAssembly.GetManifestResourceStream(resourceName)
                    Dim data() As Byte = New Byte(resourceStream.Length - 1) {}
                    resourceStream.Read(data, 0, data.Length)
                    Return data
                End Using
            Catch ex As Exception
                Return Nothing
            End Try
        End Function
    End Class

    Public Structure RouteEntry
        Public RegEx As String
        Public URI As String
    End Structure

    Public Structure SendPacket
        Public message As String
        Public errorpacket As String
        Public sendto As String
        Public sendtoport As Integer
        Public sender As String
        Public senderport As Integer
        Public callid As String
        Public branch As String
        Public receivedport As Integer
        Public transport As String
        Public command As String
        Public parameter As String
    End Structure

    Public NotInheritable Class Simple3Des
        Private TripleDes As New TripleDESCryptoServiceProvider

        Private Function TruncateHash(ByVal key As String, ByVal length As Integer) As Byte()

            Dim sha1 As New SHA1CryptoServiceProvider

            ' Hash the key  
            Dim keyBytes() As Byte = System.Text.Encoding.Unicode.GetBytes(key)
            Dim hash() As Byte = sha1.ComputeHash(keyBytes)

            ' Truncate or pad the hash  
            ReDim Preserve hash(length - 1)
            Return hash
        End Function

        Sub New(ByVal key As String)
            ' Initialize the crypto provider.
            TripleDes.Key = TruncateHash(key, TripleDes.KeySize \ 8)
            TripleDes.IV = TruncateHash("", TripleDes.BlockSize \ 8)
        End Sub

        Public Function EncryptData(ByVal plaintext As String) As String

            Dim encryptedtext As String = ""
            Try
                ' Convert the plaintext string to a byte array.
                Dim plaintextBytes() As Byte = System.Text.Encoding.Unicode.GetBytes(plaintext)

                ' Create the stream.
                Dim ms As New System.IO.MemoryStream
                ' Create the encoder to write to the stream.
                Dim encStream As New CryptoStream(ms, _
                  TripleDes.CreateEncryptor(), _
                  System.Security.Cryptography.CryptoStreamMode.Write)

                ' Use the crypto stream to write the byte array to the stream.
                encStream.Write(plaintextBytes, 0, plaintextBytes.Length)
                encStream.FlushFinalBlock()

                ' Convert the encrypted stream to a printable string.
                encryptedtext = Convert.ToBase64String(ms.ToArray)
                encStream.Close()
                ms.Close()
            Catch
                Return encryptedtext
            End Try

            ' Return the encrypted string.
            Return encryptedtext
        End Function

        Public Function DecryptData(ByVal encryptedtext As String) As String

            Dim plaintext As String = ""
            Try
                ' Convert the encrypted text string to a byte array.
                Dim encryptedBytes() As Byte = Convert.FromBase64String(encryptedtext)
                Dim ms As New System.IO.MemoryStream
                ' Create the stream.
                ' Create the decoder to write to the stream.
                Dim decStream As New CryptoStream(ms, _
                  TripleDes.CreateDecryptor(), _
                  System.Security.Cryptography.CryptoStreamMode.Write)

                ' Use the crypto stream to write the byte array to the stream.
                decStream.Write(encryptedBytes, 0, encryptedBytes.Length)
                decStream.FlushFinalBlock()

                ' Convert the plaintext stream to a string.
                plaintext = System.Text.Encoding.Unicode.GetString(ms.ToArray)
                decStream.Close()
                ms.Close()
            Catch
                Return plaintext
            End Try

            ' Return the decrypted string.
            Return plaintext
        End Function

    End Class
End Class
