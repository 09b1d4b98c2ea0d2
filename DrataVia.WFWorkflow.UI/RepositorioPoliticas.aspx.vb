''' <summary>
''' Fills the page's labels, links, placeholders and input values with text looked up by key in two
''' glossary services, then sets the browser title from the same glossary. Page_Load calls
''' TrataRegionalization, which assigns every string. No control state is read, so what this code
''' renders depends only on the glossary's answers for the keys.
''' </summary>
Public Class RepositorioPoliticas
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' There is no IsPostBack check, so every request, postbacks included, reassigns all these
    ''' texts and overwrites any values the controls restored from view state or posted form data.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Call TrataRegionalization()

        Page.Title = Services.MngGlossary.GetText("policiesrepository")
    End Sub

    Private Sub TrataRegionalization()
        ' The Globalization glossary takes a second argument, passed as Nothing here. Formatting
        ' with an empty string removes a {0} placeholder from the text, so a template such as "Add
        ' {0}" becomes "Add " with the trailing space kept.
        lnkadd.Text = String.Format(DrataVia.Globalization.Glossary.GetText("add", Nothing), "")
        lnkdelete.Text = String.Format(DrataVia.Globalization.Glossary.GetText("delete", Nothing), "")
        lnkdownload.Text = Services.MngGlossary.GetText("export")
        lnkupload.Text = Services.MngGlossary.GetText("import")
        lblsubportal.Text = DrataVia.Globalization.Glossary.GetText("subportal", Nothing)
        lblarea.Text = DrataVia.Globalization.Glossary.GetText("area", Nothing)
        lbltitulo.Text = Services.MngGlossary.GetText("title")
        buscarlbl1.Text = Services.MngGlossary.GetText("search")

        ' ToLower with no argument uses the current thread culture, so lowercasing follows that
        ' culture's casing rules.
        lblcadastro.Text = Services.MngGlossary.GetText("registration").ToLower()
        lblpoliticas1.Text = Services.MngGlossary.GetText("policies").ToLower()
        lblpoliticas2.Text = Services.MngGlossary.GetText("policies")
        lblpoliticas3.Text = Services.MngGlossary.GetText("policies")

        ' These set Value rather than Text, so the strings go into input elements' value
        ' attributes instead of visible label text. They are posted back with the form and then
        ' reset here on the next load.
        scoringlabelinput.Value = Services.MngGlossary.GetText("scoring")
        analiselabelinput.Value = Services.MngGlossary.GetText("analysis")
        versionlabelinput.Value = Services.MngGlossary.GetText("version")
        newpolicyrepository.Value = Services.MngGlossary.GetText("newpolicyrepository")

        ' Each numbered confirm and cancel control gets the same glossary text, so every new
        ' button of this kind needs its own assignment here.
        confirmlabel1.Text = Services.MngGlossary.GetText("confirm")
        confirmlabel2.Text = Services.MngGlossary.GetText("confirm")
        confirmlabel3.Text = Services.MngGlossary.GetText("confirm")
        confirmlabel4.Text = Services.MngGlossary.GetText("confirm")
        confirmlabel5.Text = Services.MngGlossary.GetText("confirm")
        cancellabel1.Text = Services.MngGlossary.GetText("cancel")
        cancellabel2.Text = Services.MngGlossary.GetText("cancel")
        cancellabel3.Text = Services.MngGlossary.GetText("cancel")
        cancellabel4.Text = Services.MngGlossary.GetText("cancel")
        cancellabel5.Text = Services.MngGlossary.GetText("cancel")
        cancellabel6.Text = Services.MngGlossary.GetText("cancel")

        labelscoring1.Text = Services.MngGlossary.GetText("scoring")
        labelanalise1.Text = Services.MngGlossary.GetText("analysis")
        namelabel1.Text = Services.MngGlossary.GetText("name")
        labelrepositorioregras1.Text = Services.MngGlossary.GetText("rulesrepository")
        labelrepositorioregras2.Text = Services.MngGlossary.GetText("rulerepository")
        typeofpolicies.Text = Services.MngGlossary.GetText("typeofpolicies")
        policyvisibleresults.Text = Services.MngGlossary.GetText("policyvisibleresults")
        ' Attributes.Add writes an HTML placeholder attribute onto the rendered input, which shows
        ' only while the field is empty.
        nameinput.Attributes.Add("placeholder", Services.MngGlossary.GetText("placeholdernamepolicyrepository"))

        whatarepolicies.Text = Services.MngGlossary.GetText("whatarepolicies")
        emptypolicies.Text = Services.MngGlossary.GetText("emptypolicies")
        ' Two lookups are combined here. For example, a "createsomething" text of "Create {0}" and
        ' a "policies" text of "Policies" yield "Create policies".
        labelcreatepolicies1.Text = String.Format(Services.MngGlossary.GetText("createsomething"), Services.MngGlossary.GetText("policies").ToLower)
        novapoliticainput.Attributes.Add("placeholder", String.Format(Services.MngGlossary.GetText("createyour"), Services.MngGlossary.GetText("policy").ToLower))

        inputbuscapolitica.Attributes.Add("placeholder", String.Format(Services.MngGlossary.GetText("searchsomething"), Services.MngGlossary.GetText("policies").ToLower()))
        deletepolicylabel.Text = Services.MngGlossary.GetText("delete")
        changepolicynamelabel.Text = String.Format(Services.MngGlossary.GetText("changesomething"), Services.MngGlossary.GetText("name"))

        cenarioslabel1.Text = Services.MngGlossary.GetText("scenaries")
        whatarescenaries.Text = Services.MngGlossary.GetText("whatarescenaries")
        emptyscenaries.Text = Services.MngGlossary.GetText("emptyscenaries")
        createscenaries1.Text = String.Format(Services.MngGlossary.GetText("createsomething"), Services.MngGlossary.GetText("scenaries").ToLower)

        policyinfo1.Text = Services.MngGlossary.GetText("policyinfo")
        newversionrepository.Text = Services.MngGlossary.GetText("newversionrepository")
        wanttocontinuenewversion.Text = Services.MngGlossary.GetText("wanttocontinue")

        lblcode1.Text = Services.MngGlossary.GetText("code")
        lbltile1.Text = Services.MngGlossary.GetText("title")
        lbltype.Text = Services.MngGlossary.GetText("type")
        lblversion.Text = Services.MngGlossary.GetText("version")
        lblpublisher.Text = Services.MngGlossary.GetText("publisher")
        lblpublishdate.Text = Services.MngGlossary.GetText("publishdate")

        lblproccessesthatuse.Text = Services.MngGlossary.GetText("proccessesthatuse")
        noregistries.Text = Services.MngGlossary.GetText("noregistries")

        ' The publish error title and message are stored in input values, like the scoring and
        ' analysis words above, rather than in visible labels.
        publisherrotitleinput.Value = Services.MngGlossary.GetText("publishpolicyerrortitle")
        publisherromessageinput.Value = Services.MngGlossary.GetText("publishpolicyerrormessage")

        loadafilelbl.Text = Services.MngGlossary.GetText("loadafile")
        subportaldestinylbl.Text = Services.MngGlossary.GetText("subportaldestiny")
        selportaloption.Text = Services.MngGlossary.GetText("selportal")
        selareaoption.Text = Services.MngGlossary.GetText("selarea")
        areadestinylbl.Text = Services.MngGlossary.GetText("areadestiny")
        importrepoconflitmessagelbl.Text = Services.MngGlossary.GetText("importrepoconflitmessage")
        createnewdecisionlbl.Text = Services.MngGlossary.GetText("createnewdecision")
        updatedecisionlbl.Text = Services.MngGlossary.GetText("updatedecision")
        warningimpot.Text = Services.MngGlossary.GetText("warningimport")
        ' This uses the same composition as the create labels: the lowercased "policies" text
        ' fills the {0} slot of the success message.
        successimport.Text = String.Format(Services.MngGlossary.GetText("successimport"), Services.MngGlossary.GetText("policies").ToLower)


        ' This is the last assignment; the method returns nothing and keeps no state beyond the
        ' control properties it sets.
        multipleprocesseslbl.Text = Services.MngGlossary.GetText("multipleprocesses")
    End Sub
End Class
