Option Strict On
Option Explicit On


Partial Public Class SlideShow

    '''<summary>
    '''sldShow control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
	Protected WithEvents sldShow As Global.Telerik.Web.UI.RadImageGallery
End Class
