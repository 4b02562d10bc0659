' Tests of the string encryptor that both the client and the core use for saved passwords.
Imports Xunit

Public Class EncryptorTests
    <Fact>
    Public Sub PasswordSavedThroughOneInstanceDecryptsThroughAnother()
        Dim Saved As String = New clsEncryptor().EncryptString("s3cret £")
        Assert.NotEqual("s3cret £", Saved)
        Assert.Equal("s3cret £", New clsEncryptor().DecryptString(Saved))
    End Sub
End Class
