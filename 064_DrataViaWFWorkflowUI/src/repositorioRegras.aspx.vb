Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Domain
Imports DrataVia.DataMapper.DMPAttributes
Imports System.Web.UI.WebControls
Imports DrataVia.WFWorkflow.Objects
Imports System.Web.UI
Imports DrataVia.Globalization

Partial Public Class RepositorioRegras
    Inherits System.Web.UI.Page


    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        TrataRegionalization()
        Me.Page.Title = MngGlossary.GetText("rulesrepository")
    End Sub

    Private Sub TrataRegionalization()
        ' The glossary text is used as a format string, and the empty argument blanks out any {0}
        ' slot in it. Literal braces in the text would make String.Format throw.
        lnkadd.Text = String.Format(Glossary.GetText("add", Nothing), "")
        lnkdelete.Text = String.Format(Glossary.GetText("delete", Nothing), "")
        lnkdownload.Text = MngGlossary.GetText("export")
        lnkupload.Text = MngGlossary.GetText("import")
        lblsubportal.Text = Glossary.GetText("subportal", Nothing)
        lblarea.Text = Glossary.GetText("area", Nothing)
        lbltitulo.Text = MngGlossary.GetText("title")
        loadafilelbl.Text = MngGlossary.GetText("loadafile")
        subportaldestinylbl.Text = MngGlossary.GetText("subportaldestiny")
        selportaloption.Text = MngGlossary.GetText("selportal")
        selareaoption.Text = MngGlossary.GetText("selarea")
        areadestinylbl.Text = MngGlossary.GetText("areadestiny")

        ' Each cancel and confirm literal is a separate control and needs its own assignment, even
        ' though the text is the same.
        cancellabel1.Text = MngGlossary.GetText("cancel")
        cancellabel2.Text = MngGlossary.GetText("cancel")
        cancellabel3.Text = MngGlossary.GetText("cancel")
        cancellabel4.Text = MngGlossary.GetText("cancel")
        cancellabel5.Text = MngGlossary.GetText("cancel")
        cancellabel6.Text = MngGlossary.GetText("cancel")
        cancellabel7.Text = MngGlossary.GetText("cancel")

        confirmlabel1.Text = MngGlossary.GetText("confirm")
        confirmlabel2.Text = MngGlossary.GetText("confirm")
        confirmlabel3.Text = MngGlossary.GetText("confirm")
        confirmlabel4.Text = MngGlossary.GetText("confirm")
        confirmlabel5.Text = MngGlossary.GetText("confirm")

        importrepoconflitmessagelbl.Text = MngGlossary.GetText("importrepoconflitmessage")
        createnewdecisionlbl.Text = MngGlossary.GetText("createnewdecision")
        updatedecisionlbl.Text = MngGlossary.GetText("updatedecision")

        multiplepolicylbl.Text = MngGlossary.GetText("multiplepolicy")
        ' Lowercased "rules" fills the {0} slot of the "successimport" text, so the word reads
        ' mid-sentence.
        successimport.Text = String.Format(MngGlossary.GetText("successimport"), MngGlossary.GetText("rules").ToLower)
        ' HtmlInputText has no Placeholder property, so the attribute is written straight into the
        ' rendered tag.
        novaregrainput.Attributes.Add("placeholder", String.Format(MngGlossary.GetText("createyour"), MngGlossary.GetText("rule").ToLower))

        labelcreaterules1.Text = String.Format(MngGlossary.GetText("createsomething"), MngGlossary.GetText("rules").ToLower)
        ' ToLower follows the current thread culture, so the casing can differ by locale.
        lblcadastro.Text = MngGlossary.GetText("registration").ToLower
        lblparametros.Text = MngGlossary.GetText("parameters").ToLower
        lblregras.Text = MngGlossary.GetText("rules").ToLower

        lblselectparameter.Text = MngGlossary.GetText("selectparameter")
        lblselectoperator.Text = MngGlossary.GetText("selectoperator")
    End Sub


End Class
