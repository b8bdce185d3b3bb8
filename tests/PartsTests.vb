Imports Xunit

Public Class PartsTests

    ' 003 writes the opt-out link's id with its Encryption; 004's Optout page reads it back with its own.
    <Fact>
    Public Sub OptOutIdWrittenBySenderIsReadBackByOptoutPage()
        Dim code As String = renviDor.Encryption.Encrypt(1001)
        Assert.Equal(16, code.Length)
        Assert.Equal(1001, mailing.Encryption.Decrypt(code))
        ' A changed check digit, a wrong length or no number at all give 0, which unsubscribes no one.
        Dim bad As String = code.Substring(0, 15) & ((CInt(code.Substring(15)) + 1) Mod 10).ToString
        Assert.Equal(0, mailing.Encryption.Decrypt(bad))
        Assert.Equal(0, mailing.Encryption.Decrypt(code.Substring(1)))
        Assert.Equal(0, mailing.Encryption.Decrypt("abcdefghijklmnop"))
        ' 003's qqCrypt gives back exactly the text it encrypted.
        Dim crypt As New renviDor.qqCrypt
        Assert.Equal("1001", crypt.DecryptString(crypt.EncryptString("1001")))
    End Sub
End Class
