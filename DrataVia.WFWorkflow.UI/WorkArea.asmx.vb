' Script-callable web service that returns an HTML tooltip naming the users who can edit a
' workflow step item. The second pipe-separated number in the client's "Value" entry selects the
' editors, whose names are resolved, filtered, deduplicated, sorted and rendered with XML literals
' under a glossary heading.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Web
Imports System.Web.Script.Services

<System.Web.Services.WebService(Namespace:="http://tempuri.org/")>
<System.Web.Services.WebServiceBinding(ConformsTo:=System.Web.Services.WsiProfiles.BasicProfile1_1)>
<Global.System.Web.Script.Services.ScriptService()>
<ToolboxItem(False)>
Public Class WorkArea
    Inherits System.Web.Services.WebService

    <WebMethod()>
    Function GetToolTipData(context As Object) As String

        Try

            Dim etapaItemId As String = CType(CType(context, Global.System.Collections.Generic.IDictionary(Of String, Object))("Value"), String)

            Dim etapaId As Integer = CInt(etapaItemId.Split("|")(0))

            ' For "12|34", ListEditors receives 34; a value without a pipe, or a non-numeric part,
            ' throws and ends in the Catch branch.
            Dim list = DrataVia.WFWorkflow.Services.ItemProcesso.EtapaItem.ListEditors(CInt(etapaItemId.Split("|")(1)))

            If list IsNot Nothing AndAlso list.Any() Then

                ' Users whose name comes back blank are dropped before Distinct, so each name is
                ' listed once.
                Dim editors = (From r In list Select DrataVia.WFWorkflow.Services.Tools.GetUserName(r.UserId)).Where(Function(n) Not String.IsNullOrWhiteSpace(n)).Distinct().OrderBy(Function(n) n).ToArray()

                If editors IsNot Nothing AndAlso editors.Any() Then

                    Return <aside class="users-enumeration"><h4><%= DrataVia.WFWorkflow.Services.MngGlossary.GetText("possuser") %></h4><ul><%= From r In editors Select <li><%= r %></li> %></ul></aside>.ToString

                End If

            End If

            ' Reached when the editor list is empty or every resolved name was blank.
            Return <aside class="users-enumeration"><h4><%= DrataVia.WFWorkflow.Services.MngGlossary.GetText("nousers") %></h4></aside>.ToString

        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "WorkAreaTooltip", ex.ToString, CType(111000, DrataVia.Monitoring.EventCodes), Nothing)
            Return <aside class="users-enumeration error"><h4><%= DrataVia.WFWorkflow.Services.MngGlossary.GetText("errusers") %></h4></aside>.ToString
        End Try

    End Function

End Class
