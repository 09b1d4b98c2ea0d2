Partial Public Class PageToolbar
    
    '''<summary>
    '''pnlconfig control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlconfig As Global.System.Web.UI.WebControls.Panel
    
    '''<summary>
    '''lbltoolbartitle control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbltoolbartitle As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''btnexpand control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnexpand As Global.System.Web.UI.HtmlControls.HtmlInputButton
    
    '''<summary>
    '''btncollapse control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btncollapse As Global.System.Web.UI.HtmlControls.HtmlInputButton
    
    '''<summary>
    '''lblmodule control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblmodule As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''lstmodules control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lstmodules As Global.System.Web.UI.WebControls.DropDownList
    
    '''<summary>
    '''lblarea control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblarea As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''lstareas control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lstareas As Global.System.Web.UI.WebControls.DropDownList
    
    '''<summary>
    '''phcontainer control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents phcontainer As Global.System.Web.UI.WebControls.PlaceHolder
    
    '''<summary>
    '''lblcontainer control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblcontainer As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''lstcontainers control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lstcontainers As Global.System.Web.UI.WebControls.DropDownList
    
    '''<summary>
    '''lbltitle control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbltitle As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''txttitle control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txttitle As Global.System.Web.UI.WebControls.TextBox
    
    '''<summary>
    '''lbldates control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbldates As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''lstdates control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lstdates As Global.System.Web.UI.WebControls.DropDownList
    
    '''<summary>
    '''btninsert control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btninsert As Global.System.Web.UI.WebControls.Button
    
    '''<summary>
    '''btnbrowse control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnbrowse As Global.System.Web.UI.HtmlControls.HtmlInputButton
    
    '''<summary>
    '''btntest control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btntest As Global.System.Web.UI.HtmlControls.HtmlInputButton
    
    '''<summary>
    '''btnpublish control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnpublish As Global.System.Web.UI.WebControls.Button
    
    '''<summary>
    '''pnlapprove control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlapprove As Global.System.Web.UI.WebControls.Panel
    
    '''<summary>
    '''lblapprovetitle control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblapprovetitle As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''btnapprove control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnapprove As Global.System.Web.UI.WebControls.Button
    
    '''<summary>
    '''btnreport control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnreport As Global.System.Web.UI.HtmlControls.HtmlInputButton
End Class
