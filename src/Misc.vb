' Holds the helpers used by license registration. DecryptKey turns a Base64 license key into text
' with AES, CheckSum scores a ten-digit string, and Decrypt and Encode shift each UTF-8 byte by 16
' in opposite directions. DecryptKey takes its passphrase from the string Decrypt returns, so any
' change to Decrypt's shifting changes the derived key. The class keeps no state.
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security

Imports System.Web.Security
Imports System.Security.Cryptography
Imports System.Text
Imports System.IO

Public Class Misc


    ''' <summary>
    ''' Decrypted string from a base-64 string
    ''' </summary>
    Public Function DecryptKey(ByVal base64String As String) As String

        ' The passphrase is the 8 characters starting at index 15 of this result, so the Substring
        ' below needs a result at least 23 characters long.
        Dim s As String = Decrypt("")
        Dim encrypted() As Byte = Nothing
        Try
            encrypted = Convert.FromBase64String(base64String)
        Catch te As System.FormatException
            ' Bad Base64 is rethrown as a new FormatException without the original message.
            Throw New System.FormatException
        End Try
        ' If decryption raises a CryptographicException this single zero byte stays, so the method
        ' returns a one-character string rather than String.Empty.
        Dim decrypted() As Byte = {0}
        Dim pass As String = s.Substring(15, 8)
        Dim salt() As Byte = System.Text.Encoding.ASCII.GetBytes("8uf84uyk")
        Try

            ' Key and IV come from one PBKDF2 stream with a fixed ASCII salt. The key must be read
            ' first because each GetBytes call continues where the last one stopped. With
            ' RijndaelManaged defaults that is 32 key bytes, then 16 IV bytes.
            Dim UnlockKey As New Rfc2898DeriveBytes(pass, salt)
            Dim aes As New RijndaelManaged()
            aes.GenerateKey()
            aes.Key = UnlockKey.GetBytes(aes.KeySize \ 8)
            aes.IV = UnlockKey.GetBytes(aes.BlockSize \ 8)

            ' Create a decrytor to perform the stream transform.
            Dim decryptor As ICryptoTransform = aes.CreateDecryptor()

            ' Create the streams used for decryption.
            Dim msDecrypt As New MemoryStream

            Dim csDecrypt As New CryptoStream(msDecrypt, decryptor, CryptoStreamMode.Write)
            csDecrypt.Write(encrypted, 0, encrypted.Length)
            ' Closing the CryptoStream writes the final block and strips padding, so it must come
            ' before ToArray. A wrong passphrase or corrupt data typically fails here as a
            ' CryptographicException.
            csDecrypt.Close()
            msDecrypt.Close()
            decrypted = msDecrypt.ToArray()

        Catch cre As System.Security.Cryptography.CryptographicException

        End Try
        If decrypted IsNot Nothing Then

            Return System.Text.Encoding.UTF8.GetString(decrypted)

        End If
        Return String.Empty

    End Function


    ''' <summary>
    ''' Returns 0 unless the trimmed code has ten characters. Otherwise it maps each digit above 5
    ''' to itself minus one and every other digit to itself plus one, then sums them, giving 10 to
    ''' 80. For "0123456789" that is 21 plus 26, or 47. A non-digit makes Convert.ToInt32 throw a
    ''' FormatException.
    ''' </summary>
    Public Function CheckSum(ByVal code As String) As Integer
        Dim number(10) As Integer
        Dim result As Integer = 0

        If code.Trim.Length <> 10 Then
            Return 0
        End If

        For counter As Integer = 0 To 9
            number(counter) = System.Convert.ToInt32(code.Substring(counter, 1))
        Next

        For counter As Integer = 0 To 9
            result += If(number(counter) > 5, number(counter) - 1, number(counter) + 1)
        Next
        Return result




    End Function
    ''' <summary>
    ''' Subtracts 16 from each UTF-8 byte, but a byte whose shifted value would fall below a space
    ''' (32) is kept, so bytes 16 to 47 pass through unchanged. For example "Q" (81) becomes "A"
    ''' (65). A byte under 16 goes negative and Convert.ToByte throws an OverflowException.
    ''' </summary>
    Public Function Decrypt(ByVal encrypted As String) As String
        Dim clearTxt As String = String.Empty
        Dim bytesCharcnt As Integer = System.Text.Encoding.UTF8.GetByteCount(encrypted.ToCharArray)
        Dim encryptedBytes(bytesCharcnt - 1) As Byte
        Dim encryptedChars() As Char = encrypted.ToCharArray()
        System.Text.Encoding.UTF8.GetBytes(encryptedChars, 0, encryptedChars.Length, encryptedBytes, 0)
        Dim bmp(bytesCharcnt - 1) As Byte
        For i As Integer = 0 To encryptedBytes.Length - 1
            bmp(i) = System.Convert.ToByte(encryptedBytes(i) - 16)
            If bmp(i) < Asc(" ") Then
                bmp(i) = encryptedBytes(i)
            End If
        Next
        clearTxt = System.Text.Encoding.UTF8.GetString(bmp)
        Return clearTxt
    End Function
    ''' <summary>
    ''' Adds 16 to each UTF-8 byte, so "A" (65) becomes "Q" (81), and a byte above 239 makes
    ''' Convert.ToByte throw an OverflowException. Shifted bytes of 128 or more may not form valid
    ''' UTF-8 and get replaced on decoding, so only bytes 32 to 111 survive Encode then Decrypt
    ''' unchanged.
    ''' </summary>
    Public Function Encode(ByVal instring As String) As String
        Dim encodedString As String = String.Empty
        Dim bytesCharcnt As Integer = System.Text.Encoding.UTF8.GetByteCount(instring.ToCharArray)
        Dim encodedBytes(bytesCharcnt - 1) As Byte
        Dim inputChars() As Char = instring.ToCharArray()
        System.Text.Encoding.UTF8.GetBytes(inputChars, 0, inputChars.Length, encodedBytes, 0)
        Dim bmp(bytesCharcnt - 1) As Byte
        For i As Integer = 0 To encodedBytes.Length - 1
            bmp(i) = System.Convert.ToByte(encodedBytes(i) + 16)
        Next
        encodedString = System.Text.Encoding.UTF8.GetString(bmp)
        Return encodedString
    End Function


End Class
