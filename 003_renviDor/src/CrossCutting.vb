Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.ApplicationBlocks.Data
Imports System.Data.SqlClient

Public Class qqLog
    Public Shared Sub AddLog(ByVal ErrMsg As String)
        Dim param(0) As SqlParameter
        param(0) = New SqlParameter("@ErrDes", ErrMsg)
        param(0).Size = 500
        SqlHelper.ExecuteNonQuery(strConnect, CommandType.StoredProcedure, "Proc_ErrLog", param)
    End Sub
End Class
Public Class qqCrypt
    Private Const CodeVersion As String = "01.00.00"
    Private m_sPassPhrase As String
    Private mbytKey() As Byte
    Private mbytIV() As Byte
    Private mbKeyIsSet As Boolean = False
    Private mksKeyNotSetException As String = "Crypto passphrase is not set. qqtesting"
    Private mksPassphraseTooSmall As String = "PassPhrase length must be at least {0} characters."
    Public Sub New() ' constructor uses default key
        Dim DefaultKey As String = "YOUR_ENCRYPTION_PASSPHRASE"
        PassPhrase = DefaultKey  ' sets up the key
    End Sub

    Public Property PassPhrase() As String
        Get
            Return m_sPassPhrase
        End Get
        Set(ByVal Value As String)

            m_sPassPhrase = Value.Trim

            If Value.Length > 0 - 1 Or True Then
                'hashing process only supports sources less than 1,073,741,824 bytes (1 gb) in size
                Dim myHash As New SHA256Managed
                'hash to get a key
                mbytKey = myHash.ComputeHash(BytesFromString(m_sPassPhrase))
                'truncate to get an IV
                Dim sIV As String = Convert.ToBase64String(mbytKey)
                mbytIV = System.Text.Encoding.ASCII.GetBytes(sIV.Remove(0, sIV.Length - 16))
                'flag that we're ready to do crypto stuff
                mbKeyIsSet = True
                'shred it
                myHash = Nothing
            Else
                mbKeyIsSet = False
                Throw New Exception(String.Format(mksPassphraseTooSmall, 0.ToString))
            End If
        End Set
    End Property
    Public Function DecryptStream(ByVal EncryptedStream As MemoryStream) As MemoryStream
        'If the member key is set, takes a MemoryStream containing encrypted data,
        'decrypts it, and returns a MemoryStream of plain data.
        If mbKeyIsSet Then
            Try
                Dim tmpRijndael As New RijndaelManaged

                tmpRijndael.Key = mbytKey
                tmpRijndael.IV = mbytIV

                Dim decryptor As ICryptoTransform
                decryptor = tmpRijndael.CreateDecryptor()
                Dim cs As New CryptoStream(EncryptedStream, decryptor, CryptoStreamMode.Read)

                Dim TmpArr(EncryptedStream.Length - 1) As Byte
                Dim nBytes As Integer = cs.Read(TmpArr, 0, EncryptedStream.Length)
                cs.Close()

                Dim PlainStream As New MemoryStream
                PlainStream.Write(TmpArr, 0, nBytes)

                Return PlainStream
            Catch ex As Exception
                Return Stream.Null
            End Try
        Else
            Throw New Exception(mksKeyNotSetException)
        End If
    End Function

    Public Function DecryptString(ByVal EncryptedString As String) As String
        If mbKeyIsSet Then
            Return _DecryptString(EncryptedString, True)
        Else
            Throw New Exception(mksKeyNotSetException)
        End If
    End Function

    Public Function EncryptStream(ByVal PlainStream As MemoryStream) As MemoryStream
        'if the member key is set, takes a memory stream containing plain data
        'and returns a memory stream of encrypted data
        If mbKeyIsSet Then
            Try
                Dim EncryptedStream As New MemoryStream
                Dim tmpRijndael As New RijndaelManaged
                tmpRijndael.Key = mbytKey
                tmpRijndael.IV = mbytIV

                Dim encryptor As ICryptoTransform
                encryptor = tmpRijndael.CreateEncryptor()

                Dim cs As New CryptoStream(EncryptedStream, encryptor, CryptoStreamMode.Write)
                Dim TmpArr() As Byte = PlainStream.ToArray

                cs.Write(TmpArr, 0, PlainStream.Length)
                cs.FlushFinalBlock()
                cs.Close()
                Return EncryptedStream
            Catch ex As Exception
                Return Stream.Null
            End Try
        Else
            Throw New Exception(mksKeyNotSetException)
        End If
    End Function

    Public Function EncryptString(ByVal PlainText As String) As String
        If mbKeyIsSet Then
            Return _EncryptString(PlainText, True)
        Else
            Throw New Exception(mksKeyNotSetException)
        End If
    End Function

    Public Function GetHashString(ByVal InputValue As String) As String
        'takes a secure hash of the provided string
        Try
            'calculate and return the SHA-1 hash of the string, as hex
            Dim shaM As New SHA1Managed
            Dim PlainBytes() As Byte = BytesFromString(InputValue)

            Dim HashBytes() As Byte = shaM.ComputeHash(PlainBytes)

            Return BytesToHexString(HashBytes)
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

#Region " Private Implementation "

    Private Function _DecryptString(ByVal EncryptedString As String, _
        ByVal Base64 As Boolean) As String

        'take a (by default) base-64 encoded string of encrypted data (such as from the database)
        'and create a (byte) stream from whence it may be decrypted
        'by the Stream decryption function
        Dim ArrayBytes() As Byte
        Try

            If Base64 Then
                ArrayBytes = Convert.FromBase64String(EncryptedString)
            Else
                ArrayBytes = BytesFromString(EncryptedString)
            End If
            Dim StringStream As New MemoryStream(ArrayBytes)

            Dim PlainStream As MemoryStream = DecryptStream(StringStream)

            Return BytesToString(PlainStream.ToArray)
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    Private Function _EncryptString(ByVal PlainText As String, _
        ByVal Base64 As Boolean) As String
        'take a string and encrypt it - the result is a base-64 encoded 
        'string so that it may be stored in a database or passed in a query string
        Dim ArrayBytes() As Byte
        Try

            ArrayBytes = BytesFromString(PlainText)

            Dim PlainStream As New MemoryStream(ArrayBytes)

            Dim EncryptedStream As MemoryStream = EncryptStream(PlainStream)

            If Base64 Then
                Return Convert.ToBase64String(EncryptedStream.ToArray)
            Else
                Return BytesToString(EncryptedStream.ToArray)
            End If
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    Private Function BytesFromString(ByVal StringValue As String) As Byte()
        'returns the bytes representing the provided string, encoded as Unicode
        'use BytesToString to perform the reverse operation.
        Dim enc As New UnicodeEncoding
        Dim b() As Byte = enc.GetBytes(StringValue)
        Return b
    End Function

    Private Function BytesToHexString(ByVal byteArray() As Byte) As String
        'converts an array of bytes to the equivalent hexadecimal string,
        'padding each value to occupy two digits

        Dim sb As New StringBuilder(40)
        Dim b As Byte
        For Each b In byteArray
            sb.AppendFormat(b.ToString("x2").ToUpper)
        Next

        Return sb.ToString
    End Function

    Private Function BytesToString(ByVal byteArray() As Byte) As String
        'returns the string representing the set of bytes provided. Only use this
        'function if the byte array represents Unicode characters - otherwise
        'use BytesToHexString

        Return New UnicodeEncoding().GetString(byteArray)
    End Function

#End Region

End Class
