Friend Module Encryption

	''' <summary>
	''' Decrypts Base64 text encrypted with AES (CBC, PKCS7), whose key and IV are derived from the passphrase and
	''' sSalt (the yyyyMMdd date the callers pass) by PBKDF2 (Rfc2898DeriveBytes, 1000 iterations).
	''' </summary>
	Public Function Decrypt(ByVal sText As String, ByVal sPassphrase As String, ByVal sSalt As String) As String
		Using oKey As New Security.Cryptography.Rfc2898DeriveBytes(sPassphrase, Text.Encoding.UTF8.GetBytes(sSalt), 1000)
			Using oAes As Security.Cryptography.Aes = Security.Cryptography.Aes.Create()
				oAes.Key = oKey.GetBytes(32)
				oAes.IV = oKey.GetBytes(16)
				Dim oData() As Byte = Convert.FromBase64String(sText)
				Using oDecryptor As Security.Cryptography.ICryptoTransform = oAes.CreateDecryptor()
					Return Text.Encoding.UTF8.GetString(oDecryptor.TransformFinalBlock(oData, 0, oData.Length))
				End Using
			End Using
		End Using
	End Function

End Module
