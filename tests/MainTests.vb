Imports Xunit

Public Class MainTests
    ' The login that LoginWindow stores encrypted is the one the Check button decrypts.
    <Fact>
    Public Sub StoredPasswordDecryptsToTheOriginal()
        Dim data As Byte() = AES_Encrypt("S3cret password!", AESPassword)
        Assert.Equal("S3cret password!", AES_Decrypt(data, AESPassword))
    End Sub

    <Fact>
    Public Sub TryConnectGivesNothingWhenNoServerAnswers()
        Assert.Null(TryConnect("127.0.0.1,1", "master", SQLUserID, SQLUserPassword))
    End Sub
End Class
