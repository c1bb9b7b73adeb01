''' <summary>
''' Checks that DecryptText gives back what EncryptText produced for text with digits and umlauts,
''' and that an empty key leaves the text unchanged both ways.
''' </summary>
Public Class CryptoTests
    <Fact>
    Public Sub DecryptGivesBackWhatWasEncrypted()
        Dim secret = EncryptText("Wert 4711 für Müller", "kennwort")
        Assert.NotEqual("Wert 4711 für Müller", secret)
        Assert.Equal("Wert 4711 für Müller", DecryptText(secret, "kennwort"))
        Assert.Equal("Klartext", EncryptText("Klartext", ""))
        Assert.Equal("Klartext", DecryptText("Klartext", ""))
    End Sub
End Class
