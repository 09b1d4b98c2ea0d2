Partial Public Class Registration2

    '''<summary>
    '''WFRegistration control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WFRegistration As Global.DrataVia.ValdaRex.Controls.Content.Registration
End Class
