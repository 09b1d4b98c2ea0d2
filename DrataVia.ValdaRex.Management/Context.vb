' Context.List builds a fresh dictionary that maps display labels, mostly translated through
' Glossary or MngGlossary, to the placeholder token strings they stand for.
Imports System.Web
Imports DrataVia.Globalization
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.Security


Public Class Context
    ''' <summary>
    ''' Keys are labels, not tokens, so Dictionary.Add throws ArgumentException if two lookups ever
    ''' return the same text; each label must come out distinct.
    ''' </summary>
    Public Shared Function List() As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)()
        result.Add(Glossary.GetText("name", Nothing), "%%NAME%%")
        result.Add(MngGlossary.GetText("company"), "%%COMPANY%%")
        ' Both image entries share the "image" label and stay unique only through the " #1" and "
        ' #2" suffixes.
        result.Add(Glossary.GetText("image", Nothing) & " #1", "%%IMAGE1%%")
        result.Add(Glossary.GetText("image", Nothing) & " #2", "%%IMAGE2%%")
        result.Add(Glossary.GetText("login", Nothing), "%%LOGIN%%")
        result.Add(Glossary.GetText("email", Nothing), "%%EMAIL%%")
        result.Add(Glossary.GetText("birthdate", Nothing), "%%WFUser.BirthDate%%")
        result.Add(Glossary.GetText("page", Nothing) & " - " & Glossary.GetText("title", Nothing), "%%WFRequest.CurrentPage.Title%%")
        result.Add(Glossary.GetText("page", Nothing) & " - " & Glossary.GetText("msgalias", Nothing), "%%WFRequest.CurrentPage.Alias%%")
        result.Add(Glossary.GetText("page", Nothing) & " - " & Glossary.GetText("id", Nothing), "%%IDPAGINA%%")
        ' The " [CRYPT]" suffix keeps the encrypted-id entry apart from the plain-id entry built
        ' from the same two labels; the portal and area pairs follow the same pattern.
        result.Add(Glossary.GetText("page", Nothing) & " - " & Glossary.GetText("id", Nothing) & " [CRYPT]", "%%IDPAGINAENC%%")
        result.Add(Glossary.GetText("page", Nothing) & " - " & Glossary.GetText("strculture", Nothing), "%%WFRequest.CurrentCulture%%")
        result.Add("Breadcrumbs", "%%BREADCRUMBS%%")
        result.Add(Glossary.GetText("subportal", Nothing) & " - " & Glossary.GetText("name", Nothing), "%%WFRequest.CurrentPage.Area.Portal.Name%%")
        result.Add(Glossary.GetText("subportal", Nothing) & " - " & Glossary.GetText("id", Nothing), "%%IDPORTAL%%")
        result.Add(Glossary.GetText("subportal", Nothing) & " - " & Glossary.GetText("id", Nothing) & " [CRYPT]", "%%IDPORTALENC%%")
        result.Add(Glossary.GetText("area", Nothing) & " - " & Glossary.GetText("name", Nothing), "%%WFRequest.CurrentPage.Area.Name%%")
        result.Add(Glossary.GetText("area", Nothing) & " - " & Glossary.GetText("id", Nothing), "%%IDAREA%%")
        result.Add(Glossary.GetText("area", Nothing) & " - " & Glossary.GetText("id", Nothing) & " [CRYPT]", "%%IDAREAENC%%")
        result.Add(MngGlossary.GetText("currentdate"), "%%DATE%%")
        result.Add(MngGlossary.GetText("currentdatetime"), "%%DATETIME%%")
        result.Add(MngGlossary.GetText("currentyear"), "%%YEAR%%")
        ' These values nest a %%...%% token inside a %#NAME(...)#% wrapper, and the string is
        ' stored exactly as written.
        result.Add(MngGlossary.GetText("testroleaccess"), "%#INROLE(%%WFRequest.CurrentPage.Editors%%)#%")
        result.Add(MngGlossary.GetText("getusername"), "%#GETUSER(%%WFUser.Id%%)#%")
        ' The three complement entries appear only when the current user's complement has a UserId
        ' above zero, so at zero or below the list is three entries shorter.
        If Settings.CurrentUserComplement.UserId > 0 Then
            result.Add(MngGlossary.GetText("getuserphone"), "%%WFUserComplement.PhoneHome%%")
            result.Add(MngGlossary.GetText("cpf"), "%%WFUserComplement.CPF%%")
            result.Add(MngGlossary.GetText("cnpj"), "%%WFUserComplement.CNPJ%%")
        End If

        ' One value carries both the %%START%% and %%END%% markers, separated by two spaces.
        result.Add(MngGlossary.GetText("personalizationblock"), "%%START%%  %%END%%")
        ' From here on the labels are fixed English strings rather than glossary lookups.
        result.Add("Path - Site", "%%PORTAL%%")
        result.Add("Path - Content", "%%CONTENT%%")
        result.Add("Path - Root", "%%ROOTPATH%%")
        result.Add("Site - URL", "%%RAWURL%%")
        result.Add("Site - IP", "%%IPADDRESS%%")
        result.Add("Client - IP", "%%CLIENTIP%%")
        Return result
    End Function
End Class
