Option Strict On
Option Explicit On


Partial Public Class PollEdit

    '''<summary>
    '''lblquestion control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblquestion As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtquestion control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtquestion As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''reqquestion control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents reqquestion As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''lblmessage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblmessage As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtmessage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtmessage As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblimage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblimage As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''imgpoll control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents imgpoll As Global.DrataVia.ValdaRex.UI.ImagePicker

    '''<summary>
    '''lblalttext control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblalttext As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtalttext control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtalttext As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblgraphtype control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblgraphtype As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ddlgraphtype control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddlgraphtype As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''chkunique control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkunique As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''lblcolumns control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblcolumns As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtcolumns control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtcolumns As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''valcolumns control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents valcolumns As Global.System.Web.UI.WebControls.CompareValidator

    '''<summary>
    '''chkpublished control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkpublished As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''lblgraphwidth control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblgraphwidth As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtgraphwidth control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtgraphwidth As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''valgraphwidth control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents valgraphwidth As Global.System.Web.UI.WebControls.CompareValidator

    '''<summary>
    '''lblgraphheight control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblgraphheight As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtgraphheight control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtgraphheight As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''valgraphheight control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents valgraphheight As Global.System.Web.UI.WebControls.CompareValidator

    '''<summary>
    '''grdanswers control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents grdanswers As Global.System.Web.UI.WebControls.GridView

    '''<summary>
    '''lblanswer control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblanswer As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtanswer control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtanswer As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''reqanswer control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents reqanswer As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''lblanswermessage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblanswermessage As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtanswermessage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtanswermessage As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblanswerimage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblanswerimage As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''imganswer control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents imganswer As Global.DrataVia.ValdaRex.UI.ImagePicker

    '''<summary>
    '''lblansweralt control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblansweralt As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtansweralt control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtansweralt As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''btnaddanswer control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnaddanswer As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btnok control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnok As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btncancel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btncancel As Global.System.Web.UI.HtmlControls.HtmlInputButton

End Class
