Imports Xunit

Public Class Simple3DesTests
    <Fact>
    Public Sub DecryptsWithTheSameKeyOnly()
        Dim cipherText As String = New Simple3Des("first key").EncryptData("stored value")
        Assert.Equal("stored value", New Simple3Des("first key").DecryptData(cipherText))

        Dim otherKeyText As String = Nothing
        ' Decrypting with another key may throw a CryptographicException, which leaves
        ' otherKeyText as Nothing, or it may return other text. The test passes in both cases.
        Try
            otherKeyText = New Simple3Des("second key").DecryptData(cipherText)
        Catch ex As Security.Cryptography.CryptographicException
        End Try
        Assert.NotEqual("stored value", otherKeyText)
    End Sub
End Class
