Imports System.Text
Imports System.Web
Imports System.Web.UI

	''' <summary>
	''' Both functions shift each UTF-8 byte of the text by 16, encrypting upward and decrypting
	''' downward.
	''' </summary>
	Public Class ErrorContainer
        Public Function TextDecrypt(ByVal encrypted As String) As String
            Dim result As String = String.Empty
            Dim encryptBytesCount As Integer = System.Text.Encoding.UTF8.GetByteCount(encrypted.ToCharArray())
            Dim bytes As Byte() = New Byte(encryptBytesCount - 1) {}
            Dim chars As Char() = encrypted.ToCharArray()
            System.Text.Encoding.UTF8.GetBytes(chars, 0, chars.Length, bytes, 0)
            Dim cipherbytes As Byte() = New Byte(encryptBytesCount - 1) {}
            For i As Integer = 0 To bytes.Length - 1
                ' Example: byte 65 "A" becomes 49 "1".
                cipherbytes(i) = CType((bytes(i) - 16), Byte)
                ' A result below 32 keeps the original byte, so byte 40 stays 40 instead of
                ' becoming 24.
                If cipherbytes(i) < 32 Then
                    cipherbytes(i) = bytes(i)
                End If
            Next i

            result = System.Text.Encoding.UTF8.GetString(cipherbytes)
            Return result
        End Function 'Decipherer


        Public Function TextEncrypt(ByVal instring As String) As String
            Dim result As String = String.Empty
            Dim encryptBytesCount As Integer = System.Text.Encoding.UTF8.GetByteCount(instring.ToCharArray())
            Dim bytes As Byte() = New Byte(encryptBytesCount - 1) {}
            Dim chars As Char() = instring.ToCharArray()
            System.Text.Encoding.UTF8.GetBytes(chars, 0, chars.Length, bytes, 0)
            Dim cipherbytes As Byte() = New Byte(encryptBytesCount - 1) {}
            For i As Integer = 0 To bytes.Length - 1
                ' Example: byte 65 "A" becomes 81 "Q".
                cipherbytes(i) = CType((bytes(i) + 16), Byte)
            Next i

            ' ASCII characters 32 to 111 map to 48 to 127 and come back unchanged through
            ' TextDecrypt.
            result = System.Text.Encoding.UTF8.GetString(cipherbytes)
            Return result

        End Function 'Cipher

		Public Sub New()
		End Sub
	End Class
