Imports Blog.Localizer

Public Class TraduzioniTests

    <Fact>
    Public Sub TraduciGivesTheItalianAndTheEnglishTextOfAKey()
        Assert.Equal("Annulla", Traduzioni.Traduci("login.barannulla", "it"))
        ' Upper-case "EN" works because Traduci lowercases the language.
        Assert.Equal("Cancel", Traduzioni.Traduci("login.barannulla", "EN"))
    End Sub

    <Fact>
    Public Sub TraduciGivesAnEmptyTextForAnUnknownKey()
        Assert.Equal("", Traduzioni.Traduci("no.such.key", "en"))
    End Sub

End Class
