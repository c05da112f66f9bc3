Imports WebSync
Imports Xunit

Public Class BlowFishTests
    <Fact>
    Public Sub EncryptThenDecryptGivesBackTheText()
        ' With the same key tag, "D" gives back what "E" produced, and the ciphertext must differ
        ' from the text.
        Dim encrypted = solbeniaBlowFishEncFromLic.getBlowFishValue("E", "api token", "key tag")
        Assert.NotEqual("api token", encrypted)
        Assert.Equal("api token", solbeniaBlowFishEncFromLic.getBlowFishValue("D", encrypted, "key tag"))
    End Sub

    <Fact>
    Public Sub OtherEncTypeOrEmptyKeyGivesNothing()
        ' Only "E" and "D" give a value; any other enc type, or leaving out the key tag, gives
        ' Nothing.
        Assert.Null(solbeniaBlowFishEncFromLic.getBlowFishValue("X", "api token", "key tag"))
        Assert.Null(solbeniaBlowFishEncFromLic.getBlowFishValue("E", "api token"))
    End Sub
End Class
