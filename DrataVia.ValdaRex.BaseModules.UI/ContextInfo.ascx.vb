' Writes every context category into the phcontent placeholder as raw HTML, with a heading per
' category. Each variable gets an optional 15-pixel icon, its name, its path in brackets with %
' and # turned into HTML entities, and then the unaltered path after the colon. An exception
' anywhere in the listing is raised as an error event rather than breaking the page, leaving
' whatever was already added.
Imports System.Web.UI
Imports DrataVia.Library.ContextManagement
Imports DrataVia.Monitoring

Partial Public Class ContextInfo
    Inherits BaseModulesFactory

    Public Overrides ReadOnly Property Interactive() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property ModuleGUID() As String
        Get
            Return "B51EABFA-5384-44a8-A9E7-7758853A43D0"
        End Get
    End Property

    Public Overrides ReadOnly Property ModuleName() As String
        Get
            Return "contextinfo"
        End Get
    End Property

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        Try
            For Each ctx As String In Library.ContextManagement.ContextManager.ListContextCategories()
                phcontent.Controls.Add(New LiteralControl(String.Format("<br /><h3 class=""contextcategoryname"">{0}</h3>", ctx)))
                ' Variables are requested one category at a time by passing a single-element list
                ' holding only the current category.
                For Each xOBj As DrataVia.Library.ContextManagement.ContextVariable In Library.ContextManagement.ContextManager.ListContextVariables(New List(Of String) From {ctx})
                    If Not String.IsNullOrWhiteSpace(xOBj.Icon) Then
                        phcontent.Controls.Add(New LiteralControl(String.Format("<img src=""{0}"" style=""width:15px"" />", xOBj.Icon)))
                    End If
                    phcontent.Controls.Add(New LiteralControl(String.Format(" {0} [{1}]: {2}<br />", xOBj.Name, xOBj.Path.Replace("%", "&percnt;").Replace("#", "&num;"), xOBj.Path)))
                Next
            Next
        Catch Ex As Exception
            Global.DrataVia.Monitoring.Events.Raise(EventTypes.Error, "ContextInfo.Render", Ex.ToString, EventCodes.ContextInfo_RenderException, Nothing)
        End Try
    End Sub
End Class
