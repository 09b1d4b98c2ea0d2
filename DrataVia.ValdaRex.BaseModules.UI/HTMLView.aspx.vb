' Shows a stored block of HTML for the module instance whose ID matches this control, and supports
' deleting and duplicating that stored block. Page load adds the saved markup unchanged as a
' literal. Duplication copies the base record's markup into the target record, creating that
' record or updating it as needed.
Imports DrataVia.ValdaRex.BaseModules.Management
Imports DrataVia.ValdaRex.BaseModules.ValueObjects
Imports System.Web.UI
Public Class HTMLView
    Inherits BaseModulesFactory

    Protected WithEvents phContent As System.Web.UI.WebControls.PlaceHolder

    Public Overrides ReadOnly Property ModuleGUID() As String
        Get
            Return ("B05473C3-6DE0-4d81-9E81-F4E90E947E26")
        End Get
    End Property

    Public Overrides ReadOnly Property ModuleName() As String
        Get
            Return ("htmlview")
        End Get
    End Property

    Public Overrides ReadOnly Property ConfigPage() As String
        Get
            Return ("HTMLViewNew.aspx")
        End Get
    End Property

    Public Overrides Function DeleteContent(ByVal ContentId As Integer) As Boolean

        Management.HTMLView.Delete(ContentId)
        ' Success is reported whatever the delete call does, as long as it does not throw.
        Return True

    End Function

    Public Overrides Function DuplicateContent(ByVal BaseContentId As Integer, ByVal NewContentId As Integer) As Boolean

        Dim BaseContent As ValueObjects.HtmlView
        Dim NewContent As ValueObjects.HtmlView

        'Copy Existing Data to Modified Data
        'Get Data for Base Version
        BaseContent = Management.HTMLView.GetInfo(BaseContentId)
        'Get Data for New Version, If already exists.
        NewContent = Management.HTMLView.GetInfo(NewContentId)
        ' A missing base record, or one with no markup, counts as a successful copy of an empty
        ' view, and the target record is left untouched.
        If BaseContent Is Nothing OrElse BaseContent.Content Is Nothing Then
            'Empty HTML View.
            Return True
        ElseIf NewContent Is Nothing Then
            ' Does not already exist, create new item
            NewContent = New ValueObjects.HtmlView
            NewContent.ContentId = NewContentId
            NewContent.Content = BaseContent.Content
            ' A return value of 0 from Create is treated as failure, and any other value as
            ' success.
            If Management.HTMLView.Create(NewContent) = 0 Then
                Return False
            Else
                Return True
            End If
        Else
            ' Already Exists, therefore update.
            NewContent.Content = BaseContent.Content
            Return Management.HTMLView.Update(NewContent)
        End If


    End Function

    Public Overrides Function ExportContent(ByVal ContentId As Integer) As String

        ' Export yields an empty string for every content ID, and ImportContent reports False for
        ' every input.
        Return ""

    End Function

    Public Overrides Function GetDependencies(ByVal ContentId As Integer) As System.Collections.ArrayList

        Return Nothing

    End Function

    Public Overrides Function ImportContent(ByVal ContentId As Integer, ByVal ContentConfig As String) As Boolean

        Return False

    End Function

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load

        Dim Content As ValueObjects.HtmlView

        Content = Management.HTMLView.GetInfo(Me.ID)

        ' A record whose ContentId is 0 is treated as not configured, so nothing is rendered.
        If Not Content Is Nothing AndAlso Content.ContentId <> 0 Then

            phContent.Controls.Add(New LiteralControl(Content.Content))

        End If

    End Sub
End Class
