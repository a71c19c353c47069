Option Explicit On

Imports System.Text
Imports System.Security.Cryptography


Public Class Crypto

    Public Class cTripleDES

        ''' <summary>
        ''' Encrypts the ASCII bytes of sIn with TripleDES in ECB mode and returns Base64.
        ''' Characters outside ASCII are replaced during encoding, so they do not survive a round
        ''' trip.
        ''' </summary>
        Public Shared Function EncryptTripleDES(ByVal sIn As String, ByVal sKey As String) As String

            Dim DES As New TripleDESCryptoServiceProvider
            Dim hashMD5 As New MD5CryptoServiceProvider
            Dim DESEncrypter As ICryptoTransform
            Dim Buffer As Byte()

            sKey = ScrambleKey(sKey)
            ' The key is the 16-byte MD5 hash of the reversed key string, so EncryptTripleDES and
            ' DecryptTripleDES derive the same key only from the same sKey.
            DES.Key = hashMD5.ComputeHash(ASCIIEncoding.ASCII.GetBytes(sKey))
            DES.Mode = CipherMode.ECB
            DESEncrypter = DES.CreateEncryptor
            Buffer = ASCIIEncoding.ASCII.GetBytes(sIn)
            Return Convert.ToBase64String(DESEncrypter.TransformFinalBlock(Buffer, 0, Buffer.Length))

        End Function


        ''' <summary>
        ''' Reverses EncryptTripleDES using the same key derivation. Any error, such as invalid
        ''' Base64 or a wrong key failing padding, jumps to the handler and returns the string "0"
        ''' instead of throwing.
        ''' </summary>
        Public Shared Function DecryptTripleDES(ByVal sOut As String, ByVal sKey As String) As String

            Dim DES As New TripleDESCryptoServiceProvider
            Dim hashMD5 As New MD5CryptoServiceProvider
            Dim DESDecrypter As ICryptoTransform
            Dim Buffer As Byte()

            On Error GoTo Err_DecryptTripleDES

            sKey = ScrambleKey(sKey)
            DES.Key = hashMD5.ComputeHash(ASCIIEncoding.ASCII.GetBytes(sKey))
            DES.Mode = CipherMode.ECB
            DESDecrypter = DES.CreateDecryptor
            Buffer = Convert.FromBase64String(sOut)
            Return ASCIIEncoding.ASCII.GetString(DESDecrypter.TransformFinalBlock(Buffer, 0, Buffer.Length))

Err_DecryptTripleDES:
            Return "0"

        End Function


        ''' <summary>
        ''' Returns the string reversed using 1-based Mid, so "abc" becomes "cba" and an empty
        ''' string stays empty.
        ''' </summary>
        Private Shared Function ScrambleKey(ByVal v_strKey As String) As String
            Dim l_sbKey As New StringBuilder
            Dim l_iR As Integer
            Dim l_iIndex As Integer

            For l_iR = 1 To v_strKey.Length
                l_iIndex = v_strKey.Length - l_iR + 1
                l_sbKey.Append(Mid(v_strKey, l_iIndex, 1))
            Next l_iR

            Return l_sbKey.ToString

        End Function

    End Class

End Class
