' Backs the process designer control. On the first load it writes a JavaScript object,
' Lorvavex.translations, built from the resource properties whose names start with "js", and it
' repairs the process data named by the encrypted Id query value when the FixDesignerErrorsOnOpen
' setting is true. VersionResource lets the markup add a file-timestamp query value to script and
' style URLs, so a changed file gets a new URL.
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports Resources.DrataVia.WFWorkflow.WEBUI.UserControls.Processo

Imports DrataVia.Library
Imports DrataVia.WFWorkflow.Services

Public Class ProcessDesigner
    Inherits System.Web.UI.UserControl

    Public ReadOnly Property InactiveMessage As String
        Get
            Return MngGlossary.GetText("processinactive")
        End Get
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If Not Page.IsPostBack Then

            'Translation
            LoadTranslation()

            'Checks if the configuration should fix the workflow behavior data on open (Default is false)
            Dim _fix As Boolean = Settings.GetSetting(Of Boolean)("Lorvavex.Workflow.FixDesignerErrorsOnOpen", False)

            If _fix Then
                ' The Id query value arrives encrypted; only a decoded id above zero triggers the
                ' repair.
                Dim id As Integer = Encryption.DecNumber(Request.QueryString("Id"))
                If id > 0 Then
                    Services.Processo.FixProcessData(id)
                End If
            End If
        End If

    End Sub

    Public Function VersionResource(ByVal url As String) As String
        Dim result As String = url
        ' Null, blank or missing files return the url unchanged and unresolved; only existing
        ' files get a resolved url with a version.
        If Not String.IsNullOrWhiteSpace(url) Then
            Dim pathFile As String = Server.MapPath(url)
            If (File.Exists(pathFile)) Then
                Dim _file As FileInfo = New FileInfo(pathFile)
                Dim _qs As Specialized.NameValueCollection = System.Web.HttpUtility.ParseQueryString(String.Empty)
                ' The version is the last write time in UTC ticks, so editing the file changes the
                ' url, for example "~/js/a.js" becoming "/app/js/a.js?v=" followed by the tick
                ' count.
                _qs.Add("v", _file.LastWriteTimeUtc.Ticks.ToString)
                result = ResolveClientUrl(url) & "?" & _qs.ToString()
            End If
        End If
        Return result
    End Function

    Private Sub LoadTranslation()

        Dim props As PropertyInfo() = GetType(ProcessDesignerResources).GetProperties(BindingFlags.Static Or BindingFlags.Public Or BindingFlags.GetProperty)
        Dim translationKeys As StringBuilder = New StringBuilder

        If (props IsNot Nothing AndAlso props.Length > 0) Then

            For Each prop As PropertyInfo In props
                ' Only public static string properties named with a "js" prefix, in any case,
                ' become translation entries.
                If (prop.PropertyType Is GetType(String) AndAlso prop.Name.StartsWith("js", StringComparison.InvariantCultureIgnoreCase)) Then
                    If translationKeys.Length > 0 Then
                        ' Comma-and-newline separators go between entries only, never before the
                        ' first one.
                        translationKeys.AppendFormat(",{0}", vbCrLf) ' add NEWLINE just to easy debugging! 
                    End If
                    ' The two-character prefix is dropped from the key, so jsSave becomes Save,
                    ' and the value is written as a quoted JavaScript string.
                    translationKeys.AppendFormat("{0}: {1}", prop.Name.Substring(2, prop.Name.Length - 2), System.Web.HttpUtility.JavaScriptStringEncode(prop.GetValue(Nothing, Nothing), True))
                End If
            Next

            ' Nothing is written when the resource class has no properties, so
            ' Lorvavex.translations stays undefined.
            litTranslation.Text = "<script type='text/javascript'>var Lorvavex;" &
                    " (function (Lorvavex) {Lorvavex.translations = {" & translationKeys.ToString & "}})(Lorvavex || (Lorvavex = {}));</script>"
        End If

    End Sub

End Class
