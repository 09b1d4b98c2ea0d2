Option Strict On
Option Explicit On


Partial Public Class RepositorioPoliticas

    '''<summary>
    '''Control lnkadd.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkadd As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control lnkdelete.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkdelete As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control lnkdownload.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkdownload As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control lnkupload.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkupload As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control lblsubportal.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblsubportal As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control lblarea.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblarea As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control lbltitulo.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbltitulo As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control buscarlbl1.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents buscarlbl1 As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control scoringlabelinput.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents scoringlabelinput As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''Control analiselabelinput.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents analiselabelinput As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''Control newpolicyrepository.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents newpolicyrepository As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''Control versionlabelinput.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents versionlabelinput As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''Control publisherrotitleinput.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents publisherrotitleinput As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''Control publisherromessageinput.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents publisherromessageinput As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''Control confirmlabel1.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents confirmlabel1 As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control cancellabel1.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cancellabel1 As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control confirmlabel2.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents confirmlabel2 As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control newversionrepository.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents newversionrepository As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control wanttocontinuenewversion.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents wanttocontinuenewversion As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control cancellabel2.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cancellabel2 As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control confirmlabel3.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents confirmlabel3 As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control lblcode1.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblcode1 As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control lbltile1.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbltile1 As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control lbltype.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbltype As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control lblversion.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblversion As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control lblpublisher.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblpublisher As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control lblpublishdate.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblpublishdate As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control labelrepositorioregras2.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents labelrepositorioregras2 As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control lblproccessesthatuse.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblproccessesthatuse As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control noregistries.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents noregistries As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control multipleprocesseslbl.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents multipleprocesseslbl As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control lblcadastro.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblcadastro As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control lblpoliticas1.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblpoliticas1 As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control cancellabel3.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cancellabel3 As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control cancellabel4.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cancellabel4 As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control confirmlabel4.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents confirmlabel4 As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control cancellabel5.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cancellabel5 As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control confirmlabel5.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents confirmlabel5 As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control namelabel1.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents namelabel1 As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control nameinput.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents nameinput As Global.System.Web.UI.HtmlControls.HtmlInputText

    '''<summary>
    '''Control typeofpolicies.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents typeofpolicies As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control labelanalise1.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents labelanalise1 As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control labelscoring1.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents labelscoring1 As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control labelrepositorioregras1.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents labelrepositorioregras1 As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control policyvisibleresults.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents policyvisibleresults As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control lblpoliticas2.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblpoliticas2 As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control whatarepolicies.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents whatarepolicies As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control emptypolicies.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents emptypolicies As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control labelcreatepolicies1.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents labelcreatepolicies1 As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control cenarioslabel1.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cenarioslabel1 As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control whatarescenaries.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents whatarescenaries As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control emptyscenaries.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents emptyscenaries As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control createscenaries1.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents createscenaries1 As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control deletepolicylabel.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents deletepolicylabel As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control changepolicynamelabel.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents changepolicynamelabel As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control lblpoliticas3.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblpoliticas3 As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control policyinfo1.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents policyinfo1 As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control inputbuscapolitica.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents inputbuscapolitica As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''Control novapoliticainput.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents novapoliticainput As Global.System.Web.UI.HtmlControls.HtmlInputText

    '''<summary>
    '''Control titlemodalimport.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents titlemodalimport As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''Control loadafilelbl.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents loadafilelbl As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control subportaldestinylbl.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents subportaldestinylbl As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control selportaloption.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents selportaloption As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control cancellabel6.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cancellabel6 As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control importrepoconflitmessagelbl.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents importrepoconflitmessagelbl As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control createnewdecisionlbl.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents createnewdecisionlbl As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control updatedecisionlbl.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents updatedecisionlbl As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control warningimpot.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents warningimpot As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control areadestinylbl.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents areadestinylbl As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control selareaoption.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents selareaoption As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control successimport.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents successimport As Global.System.Web.UI.WebControls.Literal
End Class
