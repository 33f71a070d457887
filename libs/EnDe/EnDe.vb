Imports System.Security.Cryptography
Imports System.Text

Namespace EnDe

    ''' <summary>
    ''' Decodes the settings the payment code keeps encrypted in the parameter INI file.
    ''' Format: the stored text is Base64 of AES-256-CBC with PKCS7 padding over the UTF-8 bytes of
    ''' the plain value; the AES key is SHA-256 of the UTF-8 key text and the IV is MD5 of the same
    ''' key text (16 bytes).
    ''' </summary>
    Public Module EnDe

        ''' <summary>The plain value of sText under the key text sKey; "" gives "". Text that is not
        ''' in the format above throws (FormatException or CryptographicException).</summary>
        Public Function DeAes(ByVal sText As String, ByVal sKey As String) As String
            If String.IsNullOrEmpty(sText) Then Return ""
            Dim bKeyText() As Byte = Encoding.UTF8.GetBytes(If(sKey, ""))
            Using oAes As Aes = Aes.Create(), oSha As SHA256 = SHA256.Create(), oMd5 As MD5 = MD5.Create()
                oAes.Mode = CipherMode.CBC
                oAes.Padding = PaddingMode.PKCS7
                oAes.Key = oSha.ComputeHash(bKeyText)
                oAes.IV = oMd5.ComputeHash(bKeyText)
                Dim bIn() As Byte = Convert.FromBase64String(sText.Trim())
                Using oDec As ICryptoTransform = oAes.CreateDecryptor()
                    Return Encoding.UTF8.GetString(oDec.TransformFinalBlock(bIn, 0, bIn.Length))
                End Using
            End Using
        End Function
    End Module
End Namespace
