Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Contains methods and properties to Encrypt and Decrypt
''' string values. Encryption uses the Rijndael encryption
''' used in the .Net framework. Decyption uses the accompanying
''' Rijndael decryption.
''' </summary>
Public Class qqCrypt

	' Version "constants"
	Private Const CodeVersion As String = "01.00.00"

	' The passphrase.
	Private m_sPassPhrase As String

	' These member-level variables store the key value and the
	' initialization vector used for encryption and decryption
	Private mbytKey() As Byte
	Private mbytIV() As Byte
	Private mbKeyIsSet As Boolean = False
	Private mksKeyNotSetException As String = "Crypto passphrase is not set. qqtesting"
	Private mksPassphraseTooSmall As String = "PassPhrase length must be at least {0} characters."
	' Constructor
	Sub New()
		PassPhrase = "YOUR_ENCRYPTION_PASSPHRASE"
	End Sub


	Public Property PassPhrase() As String
		Get
			Return m_sPassPhrase
		End Get
		Set(ByVal Value As String)
			Dim objShaHash As SHA256Managed
			Dim sSalt As String

			' Trim passphrase
			m_sPassPhrase = Value.Trim()

			' Check Passphrase length.
			If ((Value.Length > -1) Or 1) Then

				' Build PassPhrase through a SHA256 hashing.
				' Since the output of the SHA256Managed algorithm is 256 bits
				' (32 bytes) we can use this as the key for the rijndael AES (256)
				' encryption.
				objShaHash = New SHA256Managed()

				' Assign the Key value from the hash.
				mbytKey = objShaHash.ComputeHash(BytesFromString(m_sPassPhrase))

				' The initialization vector in our decryption method is
				' created by taking the last 16 characters of the Base64 form
				' of the key.
				' This is a compromise between the need to store and routinely
				' change the IV as a separate field from the password and protecting
				' the Initialization Vector. Although the IV will not be difficult to
				' get, it is still non-trivial and does require some processing of the
				' key once it is acquired. In environments which are more
				' security-conscious, use an IV which is stored with the UserId
				' in a lookup table.
				sSalt = Convert.ToBase64String(mbytKey)

				' Assign the Initialization Vector key
				mbytIV = Encoding.ASCII.GetBytes(sSalt.Remove(0, sSalt.Length - 16))
				mbKeyIsSet = True
				objShaHash = Nothing
			Else
				' Raise an error if the PassPhrase is not of sufficient length
				mbKeyIsSet = False
				Throw New Exception(String.Format(mksPassphraseTooSmall, (0).ToString()))
			End If
		End Set
	End Property


	Public Function DecryptStream(ByVal EncryptedStream As MemoryStream) As MemoryStream
		' The EncryptedStream parameter holds the encrypted bytes
		' to be decrypted. This object is of type MemoryStream.

		If mbKeyIsSet Then
			Try
				Dim objRijndael As RijndaelManaged
				Dim objDecryptor As ICryptoTransform
				Dim objCryptoStream As CryptoStream
				Dim iRead As Integer
				Dim baInput() As Byte
				Dim msOutput As MemoryStream

				' Assign a new Rijndael Key
				objRijndael = New RijndaelManaged

				' Assign the Key and the Initialization Vector
				' This is important as the Key-IV pair must
				' match between the encryption and the decryption
				' methods
				objRijndael.Key = mbytKey
				objRijndael.IV = mbytIV

				' The CreateDecryptor method performs the inverse of the Encryptor Method.
				objDecryptor = objRijndael.CreateDecryptor()

				' Create a CryptoStream object with the EncryptionStream parameter,
				' the ICryptoTransform object and CryptoStreamMode.Read value so the 
				' CryptoStream knows when it creates the pipeline, that this is for decrypting
				' a stream taken by an outside source.
				objCryptoStream = New CryptoStream(EncryptedStream, _
				objDecryptor, CryptoStreamMode.Read)

				' Read the decrypted bytes from the CryptoStream into a buffer
				' the size of the encrypted stream.
				ReDim baInput(EncryptedStream.Length - 1)
				iRead = objCryptoStream.Read(baInput, 0, EncryptedStream.Length)
				objCryptoStream.Close()
				msOutput = New MemoryStream()
				msOutput.Write(baInput, 0, iRead)
				Return msOutput
			Catch ex As Exception
				Return Stream.Null
			End Try
		Else
			Throw New Exception(mksKeyNotSetException)
		End If
	End Function


	Public Function DecryptString(ByVal EncryptedString As String) As String
		' The EncryptedString parameter is simply, the Base64 string to Decrypt.

		If mbKeyIsSet Then
			Return _DecryptString(EncryptedString, True)
		Else
			Throw New Exception(mksKeyNotSetException)
		End If
	End Function


	Public Function EncryptStream(ByVal PlainStream As MemoryStream) As MemoryStream
		' The PlainTextStream is the Memory Stream object that stores the
		' plain text to be encrypted.
		' The method returns a MemoryStream object that contains the encrypted
		' text.
		If mbKeyIsSet Then
			Try
				Dim objRijndael As RijndaelManaged
				Dim objEncryptor As ICryptoTransform
				Dim objCryptoStream As CryptoStream
				Dim objStreamOnPlainText As MemoryStream
				Dim baInput() As Byte

				' This MemoryStream object receives
				' the encrypted output
				objStreamOnPlainText = New MemoryStream()

				' The Rijndael instance created
				objRijndael = New RijndaelManaged

				' Assign the Key and the Initialization Vector
				objRijndael.Key = mbytKey
				objRijndael.IV = mbytIV

				' The CreateEncryptor() method is used on the object to
				' create a Encryption object
				objEncryptor = objRijndael.CreateEncryptor()

				' A Cryptostream object is created and initialized with the
				' MemoryStream object,the Encryption object, and the CryptostreamMode
				' value. What is written to the Cryptostream is written to the
				' MemoryStream object in encrypted form.
				objCryptoStream = New CryptoStream(objStreamOnPlainText, _
				objEncryptor, CryptoStreamMode.Write)

				' Get the array of bytes to encrypt
				' from the parameter.
				baInput = PlainStream.ToArray()

				' The encryption is performed by writing the data through
				' the write method of the CryptoStream object.
				objCryptoStream.Write(baInput, 0, PlainStream.Length)

				' The FlushFinalBlock() method is used, with the Cryptographic
				' process complete as there is no need for any
				' further data-appending to source text for purposes of
				' encoding.
				objCryptoStream.FlushFinalBlock()
				objCryptoStream.Close()

				' Return the CryptoMemoryStream, to the calling method
				' as a MemoryStream object
				Return objStreamOnPlainText
			Catch ex As Exception
				Return Stream.Null
			End Try
		Else
			Throw New Exception(mksKeyNotSetException)
		End If
	End Function


	Public Function EncryptString(ByVal PlainText As String) As String
		If mbKeyIsSet Then
			' Returns a Base64 Encoded string.
			Return _EncryptString(PlainText, True)
		Else
			Throw New Exception(mksKeyNotSetException)
		End If
	End Function


	Public Function GetHashString(ByVal InputValue As String) As String
		Try
			Dim byteSource() As Byte
			Dim byteHash() As Byte

			byteSource = BytesFromString(InputValue)
			byteHash = New SHA1Managed().ComputeHash(byteSource)

			' Return a hexadecimal string (not Base64) from the bytes.
			Return BytesToHexString(byteHash)
		Catch ex As Exception
			Return String.Empty
		End Try
	End Function


	Private Function _DecryptString(ByVal EncryptedString As String, ByVal Base64 As Boolean) As String
		Try
			Dim byteTemp() As Byte
			Dim msDecrypt As MemoryStream

			' Determine whether the EncryptStream is in Base64 format.
			If Base64 Then
				byteTemp = Convert.FromBase64String(EncryptedString)
			Else
				' Convert the string to a byte array.
				byteTemp = BytesFromString(EncryptedString)
			End If

			' Create the Byte Stream from the encoded string.
			msDecrypt = New MemoryStream(byteTemp)

			' Get the decrypted MemoryStream
			msDecrypt = DecryptStream(msDecrypt)

			' Return the string.
			' Convert (not just cast) Binary value to unicode String.
			Return BytesToString(msDecrypt.GetBuffer())
		Catch ex As Exception
			Return String.Empty
		End Try
	End Function


	Private Function _EncryptString(ByVal PlainText As String, ByVal Base64 As Boolean) As String
		' Return Encrypted Base64 OR Unicode String, which is essentially:
		'    String > ByteArray > MemoryStream > EncryptMemoryStream >
		'       MemoryByteArray > Base64 Encoded String
		Try
			Dim byteTemp() As Byte
			Dim msCipher As MemoryStream
			Dim sTemp As String

			' Convert the plain string to binary.
			byteTemp = BytesFromString(PlainText)

			' Convert the Binary into a Memory Stream instance
			' for manipulation (encryption)
			msCipher = New MemoryStream(byteTemp)

			' Encrypt to Cipher (ie: Encrypted) MemoryStream 
			msCipher = EncryptStream(msCipher)

			' Return as a Unicode string or Base64-encoded string
			If Base64 Then
				' Convert MemoryStream's Buffer to Base64 EncodedString.
				' This is really useful when encrypting text that contains
				' unprintable characters.
				sTemp = Convert.ToBase64String(msCipher.ToArray())
			Else
				' Convert the bytes to a Unicode string.
				sTemp = BytesToString(msCipher.ToArray())
			End If

			Return sTemp
		Catch ex As Exception
			Return String.Empty
		End Try
	End Function


	' These three functions translate byte arrays to 
	' strings and vice versa.
	Private Function BytesFromString(ByVal StringValue As String) As Byte()
		' Converts the string to a Unicode (UTF-16) Encoded Byte Array
		Return New UnicodeEncoding().GetBytes(StringValue)

	End Function


	Private Function BytesToHexString(ByVal byteArray() As Byte) As String
		Dim b As Byte
		Dim sb As StringBuilder
		sb = New StringBuilder(40)
		For Each b In byteArray
			sb.AppendFormat(b.ToString("x2").ToUpper())
		Next
		Return sb.ToString()
	End Function


	Private Function BytesToString(ByVal byteArray() As Byte) As String
		' Converts a Unicode (UTF-16) encoded Byte array into a String.
		Return (New UnicodeEncoding()).GetString(byteArray)
	End Function

End Class
