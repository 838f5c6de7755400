Imports System.Security.Cryptography
Imports System.IO

Namespace Zenvitor.CommUtilities
Public Class WxgwHelper

    ''' <summary>
    ''' Builds a provider with 128-bit block and key, CBC and PKCS7 padding from a key string that
    ''' must encode to exactly 16 UTF-8 bytes. The same bytes are set as both key and IV, so Encrypt
    ''' and Decrypt get matching transforms for the same key string.
    ''' </summary>
    Private Shared Function getRijndaelManaged(ByVal secrectKey As String) As RijndaelManaged

        Dim keyBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(secrectKey)

        ' The length is checked in bytes, not characters, so a 16-character key that contains
        ' multi-byte UTF-8 characters is rejected.
        If (keyBytes.Length <> 16) Then
            Throw New Exception("NQBiAGYAYwAnAGoAWwB2AG0ASABpAFgAMQB7AEsALGB3AFsAfwArADcATwBdAENFa1Y4awA=")
        End If

        Dim provider As RijndaelManaged = New RijndaelManaged()
        provider.Mode = CipherMode.CBC
        provider.BlockSize = 128
        provider.KeySize = 128
        provider.IV = keyBytes
        provider.Key = keyBytes
        provider.Padding = PaddingMode.PKCS7

        Return provider

    End Function

    ''' <summary>
    ''' Returns the Base64 form of the encrypted UTF-8 text. Null or empty input returns an empty
    ''' string before any key is checked. Errors are logged and rethrown, unlike in Decrypt.
    ''' </summary>
    Shared Function Encrypt(ByVal plainText As String, Optional ByVal secrectKey As String = "") As String

        If (String.IsNullOrEmpty(plainText)) Then
            Return ""
        End If

        Dim result As String

        Try
            ' An empty or omitted key falls back to the fixed key, which Decrypt also uses.
            If (String.IsNullOrEmpty(secrectKey)) Then
                secrectKey = "YOUR_16_BYTE_KEY"
            End If

            ' Despite its name, this holds the plaintext bytes, not key material.
            Dim keyBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(plainText)

            Using provider As RijndaelManaged = getRijndaelManaged(secrectKey)
                Dim transform As ICryptoTransform = provider.CreateEncryptor(provider.Key, provider.IV)

                Using stream As MemoryStream = New MemoryStream()
                    Using stream2 As CryptoStream = New CryptoStream(stream, transform, CryptoStreamMode.Write)
                        stream2.Write(keyBytes, 0, keyBytes.Length)
                        ' Writes the padded final block. For example, 5 plaintext bytes become one
                        ' 16-byte block, which is 24 Base64 characters.
                        stream2.FlushFinalBlock()
                    End Using
                    result = Convert.ToBase64String(stream.ToArray())
                End Using
            End Using

        Catch ex As Exception
            Logger.e(String.Format("MwBhBzdfYURqBQknHRFwQF9UZmUuSl84X11RbH1ZAFg+dmsuKiwGL1FXITIdJS8qdl9ae1pyP2YuG2U3XjRXPmx3By1xIVsfG1o5", "***", ex.Message))
            Throw
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Reverses Encrypt under the same key rules. On any failure, such as bad Base64, a wrong key
    ''' or bad padding, it logs and returns the input unchanged instead of throwing.
    ''' </summary>
    Shared Function Decrypt(ByVal encryptedText As String, Optional ByVal secrectKey As String = "") As String

        If (String.IsNullOrEmpty(encryptedText)) Then
            Return ""
        End If

        Dim result As String

        Try
            Dim bs As Byte() = Convert.FromBase64String(encryptedText)
            ' Padded ciphertext is never shorter than its plaintext, so a buffer of the ciphertext
            ' length can hold the result.
            Dim bs2 As Byte() = New Byte(bs.Length - 1) {}

            If (String.IsNullOrEmpty(secrectKey)) Then
                secrectKey = "YOUR_16_BYTE_KEY"
            End If

            Using provider As RijndaelManaged = getRijndaelManaged(secrectKey)
                Dim transform As ICryptoTransform = provider.CreateDecryptor(provider.Key, provider.IV)

                Using stream As MemoryStream = New MemoryStream(bs)
                    Using stream2 As CryptoStream = New CryptoStream(stream, transform, CryptoStreamMode.Read)
                        ' Only the byte count returned by Read is decoded, so the padding bytes
                        ' are excluded.
                        result = System.Text.Encoding.UTF8.GetString(bs2, 0, stream2.Read(bs2, 0, bs2.Length))
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Logger.e(String.Format("QQGnZwsgJENoUHt1eF9bNK9iVCY4QFmtrKBAoF9bOSAmIPq1Nh8lH0ZSPwI2X1eKe5Fqf5CYkaRzYC0sJXpjpjCvQytUNzAVUIqYd5d479i79Xh6Z2QsO0BnNytVbR1qOipKxJszbI3iXpBVOF9SRU9Rd30HbA4tDKpXB6dXdQKJV2kFeLJtVzMyABJ+KT9lf2tfEl5ODXWVx5xWqqc=", encryptedText, ex.Message))
            result = encryptedText
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Formats each byte with the given format string and joins the results in input order.
    ''' </summary>
    Private Shared Function BytesToString(ByVal md5Bytes As Byte()) As String

        Dim builder As New System.Text.StringBuilder()

        Dim i As Integer

        For i = 0 To md5Bytes.Length - 1
            builder.Append(md5Bytes(i).ToString("MABmAC0AYQAyAHMAMA=="))
        Next

        Dim str As String
        str = builder.ToString()

        Return str

    End Function

    Private Shared Function CalcMD5(ByVal str As String) As String

        Dim strBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(str)

        Using md5 As MD5 = MD5.Create()
            Dim md5Bytes As Byte() = md5.ComputeHash(strBytes)
            Dim MD5Str As String = BytesToString(md5Bytes)
            Return MD5Str
        End Using

    End Function

    ''' <summary>
    ''' The header is built from a nonce, the consumer ID and a hash over the request. The consumer
    ''' key goes into the hash but not into the header text.
    ''' </summary>
    Shared Function GetHttpEncryptHeader(ByVal consumerID As String, ByVal consumerkey As String, ByVal requestUrl As String, ByVal requestMethod As String, ByVal requestBody As String) As String

        Dim str As String
        Dim query As String

        ' The nonce is seconds since 1970 measured against local time, not UTC. Convert.ToInt64
        ' rounds the value, so 12.6 seconds becomes 13.
        Dim temp As TimeSpan = DateTime.Now - New DateTime(1970, 1, 1, 0, 0, 0, 0)
        Dim nonce As Int64 = Convert.ToInt64(temp.TotalSeconds)

        Dim nonceStr As String = nonce.ToString()

        ' A relative or malformed URL throws here. The query keeps its leading "?", so the result
        ' is, for example, "/api/x?id=1".
        Dim uri As Uri = New Uri(requestUrl.Trim())
        str = uri.AbsolutePath
        query = uri.Query

        If (Not String.IsNullOrEmpty(query)) Then
            str = str + query
        End If

        ' The hash input is the path and query, the upper-cased method, the trimmed body, the
        ' nonce, the ID and the key. Whoever checks the header must join them in exactly this
        ' order to get the same hash.
        Dim md5Str As String = CalcMD5(str & requestMethod.ToUpper() & requestBody.Trim() & nonceStr & consumerID & consumerkey)

        Dim header As String = nonceStr & "zGxDa81qVCVUyl7Sm2mfnoiNk5CSywChSuJPkY14lrWvfgYX5jYwQtYOxUnseP+u" & consumerID & "IW3QppISgrc1aUouFA/W2/6kZciK5YfhDS/0GVn2LvCIkxzkHsStOrXXxIeAEcph" & md5Str

        Return header

    End Function

End Class
End Namespace
