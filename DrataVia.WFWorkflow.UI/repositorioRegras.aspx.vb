' Localizes the rules repository page on each load by filling its labels, links, options and an
' input placeholder with text looked up by key. Page_Load calls TrataRegionalization first, then
' sets the page title. Text comes from two lookups, Glossary.GetText(key, Nothing) and
' Services.MngGlossary.GetText(key), which are not interchangeable keys.
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Domain
Imports DrataVia.DataMapper.DMPAttributes
Imports System.Web.UI.WebControls
Imports DrataVia.WFWorkflow.Objects
Imports System.Web.UI
Imports DrataVia.Globalization

Partial Public Class RepositorioRegras
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Load runs on postbacks too, so every text is set again on each request rather than once.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        TrataRegionalization()
        Me.Page.Title = Services.MngGlossary.GetText("rulesrepository")
    End Sub

    Private Sub TrataRegionalization()
        ' The looked-up text is used as a format pattern, so any {0} slot is filled with an empty
        ' string and a text without a slot comes back unchanged.
        lnkadd.Text = String.Format(Glossary.GetText("add", Nothing), "")
        lnkdelete.Text = String.Format(Glossary.GetText("delete", Nothing), "")
        lnkdownload.Text = Services.MngGlossary.GetText("export")
        lnkupload.Text = Services.MngGlossary.GetText("import")
        lblsubportal.Text = Glossary.GetText("subportal", Nothing)
        lblarea.Text = Glossary.GetText("area", Nothing)
        lbltitulo.Text = Services.MngGlossary.GetText("title")
        loadafilelbl.Text = Services.MngGlossary.GetText("loadafile")
        subportaldestinylbl.Text = Services.MngGlossary.GetText("subportaldestiny")
        selportaloption.Text = Services.MngGlossary.GetText("selportal")
        selareaoption.Text = Services.MngGlossary.GetText("selarea")
        areadestinylbl.Text = Services.MngGlossary.GetText("areadestiny")

        ' Each cancel label does its own lookup of the same key, so a new cancel label needs its
        ' own line here.
        cancellabel1.Text = Services.MngGlossary.GetText("cancel")
        cancellabel2.Text = Services.MngGlossary.GetText("cancel")
        cancellabel3.Text = Services.MngGlossary.GetText("cancel")
        cancellabel4.Text = Services.MngGlossary.GetText("cancel")
        cancellabel5.Text = Services.MngGlossary.GetText("cancel")
        cancellabel6.Text = Services.MngGlossary.GetText("cancel")
        cancellabel7.Text = Services.MngGlossary.GetText("cancel")

        confirmlabel1.Text = Services.MngGlossary.GetText("confirm")
        confirmlabel2.Text = Services.MngGlossary.GetText("confirm")
        confirmlabel3.Text = Services.MngGlossary.GetText("confirm")
        confirmlabel4.Text = Services.MngGlossary.GetText("confirm")
        confirmlabel5.Text = Services.MngGlossary.GetText("confirm")

        importrepoconflitmessagelbl.Text = Services.MngGlossary.GetText("importrepoconflitmessage")
        createnewdecisionlbl.Text = Services.MngGlossary.GetText("createnewdecision")
        updatedecisionlbl.Text = Services.MngGlossary.GetText("updatedecision")

        multiplepolicylbl.Text = Services.MngGlossary.GetText("multiplepolicy")
        ' Nested lookup: the lowercased "rules" text fills the slot of the "successimport"
        ' pattern. For example, a pattern "{0} imported" with "Rules" gives "rules imported".
        successimport.Text = String.Format(Services.MngGlossary.GetText("successimport"), Services.MngGlossary.GetText("rules").ToLower)
        ' Sets an HTML placeholder attribute on the input, built the same way from "createyour"
        ' and the lowercased "rule" text.
        novaregrainput.Attributes.Add("placeholder", String.Format(Services.MngGlossary.GetText("createyour"), Services.MngGlossary.GetText("rule").ToLower))

        labelcreaterules1.Text = String.Format(Services.MngGlossary.GetText("createsomething"), Services.MngGlossary.GetText("rules").ToLower)
        ' ToLower follows the current culture, so the lowercased result depends on the request's
        ' culture.
        lblcadastro.Text = Services.MngGlossary.GetText("registration").ToLower
        lblparametros.Text = Services.MngGlossary.GetText("parameters").ToLower
        lblregras.Text = Services.MngGlossary.GetText("rules").ToLower

        lblselectparameter.Text = Services.MngGlossary.GetText("selectparameter")
        lblselectoperator.Text = Services.MngGlossary.GetText("selectoperator")
    End Sub


End Class
