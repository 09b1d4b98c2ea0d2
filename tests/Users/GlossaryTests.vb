Imports DrataVia.BaseProviders
Imports DrataVia.DataMapper
Imports DrataVia.Globalization
Imports DrataVia.Objects
Imports Xunit

''' <summary>
''' Texts from the glossaries' resources, and a part's glossary (GlossaryFactory) overridden by a
''' translation kept in WFMET_MENUTRANSLATION.
''' </summary>
Public Class GlossaryTests
    Inherits UsersTest

    <Fact>
    Public Sub MainGlossaryReadsItsResource()
        Assert.Equal("Save", Glossary.GetText("save", "en-US"))
        Assert.Equal("Save", Glossary.GetText("SAVE", "en-US"))
        Assert.Equal("January", Glossary.GetText("month01", "en-GB"))
        Assert.Equal(String.Empty, Glossary.GetText(String.Empty, "en-US"))
    End Sub

    <Fact>
    Public Sub PartGlossaryPrefersTheDatabaseTranslation()
        ' a culture no other test reads, as the database terms of a language are loaded once
        Dim translation As New MenuTranslation With {.Language = "fr-CA", .NameKey = "GLOSSARY.notfound", .Message = "Utilisateur introuvable."}
        DBContext.AddItem(translation)

        Assert.Equal("Utilisateur introuvable.", LocalGlossary.Text("notfound", "fr-CA"))
        Assert.Equal("The user is locked out.", LocalGlossary.Text("locked", "fr-CA"))
        Assert.Equal("The user was not found.", LocalGlossary.Text("notfound", "en-US"))
        DBContext.DeleteItem(translation)
    End Sub

End Class
