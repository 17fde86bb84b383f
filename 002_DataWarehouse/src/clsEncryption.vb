Imports System.Security.Cryptography
Imports System.IO

Public NotInheritable Class clsEncryption

	' define the triple des provider
	Private TripleDes As New TripleDESCryptoServiceProvider

	Private Function TruncateHash(
	ByVal key As String,
	ByVal length As Integer) As Byte()

		Dim sha1 As New SHA1CryptoServiceProvider

		' Hash the key
		Dim keyBytes() As Byte =
		System.Text.Encoding.Unicode.GetBytes(key)
		Dim hash() As Byte = sha1.ComputeHash(keyBytes)

		' Truncate the hash
		ReDim Preserve hash(length - 1)
		Return hash
	End Function

	Sub New(ByVal key As String)
		' Initialize the crypto provider with the key
		TripleDes.Key = TruncateHash(key, TripleDes.KeySize \ 8)
		TripleDes.IV = TruncateHash("", TripleDes.BlockSize \ 8)
	End Sub

	Public Function EncryptData(
	ByVal plaintext As String) As String

		' Convert the plaintext string to a byte array. 
		Dim plaintextBytes() As Byte =
		System.Text.Encoding.Unicode.GetBytes(plaintext)

		' Create the stream.

		Dim ms As System.IO.MemoryStream =
		New System.IO.MemoryStream

		' Create the encoder to write to the stream.
		Dim encStream As New CryptoStream(ms,
		TripleDes.CreateEncryptor(),
		System.Security.Cryptography.CryptoStreamMode.Write)

		' Write the bytes into the encoder and close the stream.
		encStream.Write(plaintextBytes, 0, plaintextBytes.Length)
		encStream.FlushFinalBlock()

		' Convert the encrypted stream to a printable string.
		Return Convert.ToBase64String(ms.ToArray)
	End Function

	Public Function DecryptData(
	   ByVal encryptedtext As String) As String

		' Convert the encrypted string to a byte array. 
		Dim encryptedBytes() As Byte =
			Convert.FromBase64String(encryptedtext)

		' Create the stream.
		Dim ms As System.IO.MemoryStream =
			 New System.IO.MemoryStream

		' Create the decoder to write to the stream.
		Dim decStream As New CryptoStream(ms,
		TripleDes.CreateDecryptor(),
		System.Security.Cryptography.CryptoStreamMode.Write)

		' Write the bytes into the decoder and close the stream.
		decStream.Write(encryptedBytes, 0, encryptedBytes.Length)
		decStream.FlushFinalBlock()

		' Convert the plaintext stream to a printable string.
		Return System.Text.Encoding.Unicode.GetString(ms.ToArray)
	End Function
End Class
