' Shows stored HTML for one content ID and lets that HTML be deleted or copied to another content
' ID. Page_Load looks up the record by the control's ID and writes its Content into the phContent
' placeholder. DuplicateContent reads the source record and then either creates a record for the
' new ID or updates the one already there. ExportContent returns an empty string and
' GetDependencies returns Nothing.
Imports DrataVia.ValdaRex.BaseModules.Management

Public Class HTMLView
    Inherits BaseModulesFactory

#Region " Properties "

#End Region

#Region " DrataVia.ValdaRex.BaseModules.UI.BaseModulesFactory "
    Public Overrides ReadOnly Property ModuleGUID() As String
        Get
            Return "B05473C3-6DE0-4d81-9E81-F4E90E947E26"
        End Get
    End Property

    Public Overrides ReadOnly Property ModuleName() As String
        Get
            Return "htmlview"
        End Get
    End Property

    Public Overrides ReadOnly Property ConfigPage() As String
        Get
            Return "HTMLViewNew.aspx"
        End Get
    End Property

    ''' <summary>
    ''' The outcome of Delete is not checked, so this returns True whenever Delete does not throw.
    ''' </summary>
    Public Overrides Function DeleteContent(ByVal ContentId As Integer) As Boolean
        BaseModules.Management.HTMLView.Delete(ContentId)
        Return True
    End Function

    Public Overrides Function DuplicateContent(ByVal BaseContentId As Integer, ByVal NewContentId As Integer) As Boolean
        Dim objHTMLView As ValueObjects.HtmlView = BaseModules.Management.HTMLView.GetInfo(BaseContentId)
        'INSERT
        'SEE IF THE NEW CONTENT-ID ALREADY EXISTS; IF IT DOES, JUST UPDATE. IF NOT, INSERT A NEW ENTRY IN PLACE OF IT
        Dim InsertHTMLView As ValueObjects.HtmlView = BaseModules.Management.HTMLView.GetInfo(NewContentId)
        ' A missing source, or one with no Content, counts as success even though nothing is
        ' copied.
        If objHTMLView Is Nothing OrElse objHTMLView.Content Is Nothing Then
            Return True
        End If
        If InsertHTMLView Is Nothing Then
            InsertHTMLView = New ValueObjects.HtmlView()
            InsertHTMLView.ContentId = NewContentId
            InsertHTMLView.Content = objHTMLView.Content
            Dim ReturnValue As Integer = BaseModules.Management.HTMLView.Create(InsertHTMLView)
            ' Create's result is treated as an ID, with 0 meaning the insert failed, so any
            ' nonzero value returns True.
            If ReturnValue = 0 Then
                Return False
            Else
                Return True
            End If
        Else
            InsertHTMLView.Content = objHTMLView.Content
            Return BaseModules.Management.HTMLView.Update(InsertHTMLView)
        End If
    End Function

    Public Overrides Function ExportContent(ByVal ContentId As Integer) As String
        Return ""
    End Function

    Public Overrides Function GetDependencies(ByVal ContentId As Integer) As System.Collections.ArrayList
        Return Nothing
    End Function

    Public Overrides Function ImportContent(ByVal ContentId As Integer, ByVal ContentConfig As String) As Boolean
    End Function

#End Region

#Region " Page Load "
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim objHtmlView As ValueObjects.HtmlView = Management.HTMLView.GetInfo(Me.ID)
        ' ContentId is an Integer used as a Boolean here, so a record whose ContentId is 0 renders
        ' nothing.
        If objHtmlView IsNot Nothing AndAlso objHtmlView.ContentId Then
            ' LiteralControl writes the stored text into the output unchanged, so the Content is
            ' sent to the browser as markup.
            phContent.Controls.Add(New LiteralControl(objHtmlView.Content))
        End If
    End Sub

#End Region

#Region " Controls "
    Protected WithEvents phContent As System.Web.UI.WebControls.PlaceHolder
#End Region

End Class
