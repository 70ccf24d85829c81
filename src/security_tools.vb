Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Salt generation and hashing helpers.
''' </summary>
Public Class security_tools

	''' <summary>
	''' Returns a random, Base64 encoded salt that is 512 bits long.
	''' The range of characters in a salt is 500 bits of entropy or greater.
	''' </summary>
	Public Function GenerateRandomSalt() As String
		Dim generator As RNGCryptoServiceProvider = New RNGCryptoServiceProvider()
		' 64 bytes is 512 bits, which encodes to an 88-character Base64 string.
		Dim saltData() As Byte = New Byte(64 - 1) {}

		generator.GetBytes(saltData)
		Return Convert.ToBase64String(saltData)
	End Function

	''' <summary>
	''' Returns the SHA512 hash of a string.
	''' Throws a System.ArgumentException if a null or empty string is passed in.
	''' </summary>
	''' <param name="s">string to be hashed</param>
	Public Function get_hash(ByVal s As String) As String
		If String.IsNullOrEmpty(s) Then
			Throw New System.ArgumentException("An empty string value cannot be hashed.")
		End If
		' UTF-8 makes the same text always give the same bytes. No salt is added here, so any salt
		' must already be part of s. The 64-byte digest also encodes to 88 Base64 characters.
		Dim data() As Byte = Encoding.UTF8.GetBytes(s)
		Dim result() As Byte = New SHA512CryptoServiceProvider().ComputeHash(data)
		Return Convert.ToBase64String(result)
	End Function

End Class
