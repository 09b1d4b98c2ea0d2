' HTTP handler that creates a workflow item from request parameters, starts it, and answers with a
' small XML result. ProcessRequest decodes the encrypted user, process, area, location, name,
' priority, status and three free parameters. It asks Manager to create the item, then subscribes
' to Manager's completion event before running the workflow. The completion handler turns the
' processing result into the reply text in returnContent, and any exception along the way replaces
' that text with an ERROR message. Both paths build their reply through GetExecMessage, and the
' reply goes out with status 200 and caching disabled.
Imports System.Web
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Domain
Public Class StartItem : Implements System.Web.IHttpHandler

    Private MyManager As Manager
    ''' <summary>
    ''' Reply XML. It is set either by the catch block or by the completion handler, and it is
    ''' written out after the Try block.
    ''' </summary>
    Private returnContent As String

    ''' <summary>
    ''' Returns False because each request keeps its manager and reply text in instance fields, so
    ''' one instance must not serve two requests.
    ''' </summary>
    Public ReadOnly Property IsReusable() As Boolean Implements System.Web.IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As System.Web.HttpContext) Implements System.Web.IHttpHandler.ProcessRequest

        Dim req As HttpRequest = context.Request
        Dim Response As HttpResponse = context.Response
        Dim MyApp As HttpApplication = context.ApplicationInstance

        Try

            Dim UserId As Integer = 0

            ' The req indexer searches the query string, form, cookies and server variables. If
            ' USERID is absent, UserId stays 0 and that value still goes to GetUser.
            If Not String.IsNullOrEmpty(req("USERID")) Then
                UserId = Library.Encryption.DecNumber(req("USERID"))
            End If

            Dim ActiveUser As DrataVia.Objects.Interfaces.IUserInfo = AccessManagement.AdvancedManagement.UserInfoManager.GetUser(UserId)

            If (ActiveUser Is Nothing) Then
                Throw New Exception("INVALID USER")
            End If

            Dim ProcessId As Integer = 0

            If Not String.IsNullOrEmpty(req("PROCESSID")) Then
                ProcessId = Library.Encryption.DecNumber(req("PROCESSID"))
            End If

            ' PROCESSOID is read after PROCESSID, so it wins when both are sent.
            If Not String.IsNullOrEmpty(req("PROCESSOID")) Then
                ProcessId = Library.Encryption.DecNumber(req("PROCESSOID"))
            End If

            If ProcessId = 0 Then
                Throw New Exception("MISSING PROCESSID")
            End If

            ' The area defaults to 1 when it is not supplied, unlike the other ids, which default
            ' to 0.
            Dim AreaId As Integer = 1

            If Not String.IsNullOrEmpty(req("AREAID")) Then
                AreaId = Library.Encryption.DecNumber(req("AREAID"))
            End If

            Dim LocationId As Integer = 0
            If Not String.IsNullOrEmpty(req("LOCATIONID")) Then
                LocationId = Library.Encryption.DecNumber(req("LOCATIONID"))
            End If

            ' A missing or zero location falls back to the active user's own location.
            If (LocationId = 0) AndAlso (ActiveUser IsNot Nothing) Then
                LocationId = ActiveUser.Location
            End If

            Dim ItemName As String = String.Empty
            If Not String.IsNullOrEmpty(req("ITEMNAME")) Then
                ItemName = Library.Encryption.DecQueryStr(req("ITEMNAME"))
            End If

            Dim Priority As Integer = 0
            If Not String.IsNullOrEmpty(req("PRIORITY")) Then
                Priority = Library.Encryption.DecNumber(req("PRIORITY"))
            End If

            Dim ItemStatus As String = String.Empty
            If Not String.IsNullOrEmpty(req("ITEMSTATUS")) Then
                ItemStatus = Library.Encryption.DecQueryStr(req("ITEMSTATUS"))
            End If

            Dim Param1 As String = String.Empty
            If Not String.IsNullOrEmpty(req("PARAM1")) Then
                ' If decoding yields blank text, the raw value is used instead, so the three PARAM
                ' values may also be sent unencrypted.
                Param1 = Library.Encryption.DecQueryStr(req("PARAM1"))
                If String.IsNullOrWhiteSpace(Param1) Then
                    Param1 = req("PARAM1")
                End If
            End If

            Dim Param2 As String = String.Empty
            If Not String.IsNullOrEmpty(req("PARAM2")) Then
                Param2 = Library.Encryption.DecQueryStr(req("PARAM2"))
                If String.IsNullOrWhiteSpace(Param2) Then
                    Param2 = req("PARAM2")
                End If
            End If

            Dim Param3 As String = String.Empty
            If Not String.IsNullOrEmpty(req("PARAM3")) Then
                Param3 = Library.Encryption.DecQueryStr(req("PARAM3"))
                If String.IsNullOrWhiteSpace(Param3) Then
                    Param3 = req("PARAM3")
                End If
            End If


            MyManager = New Manager(UserId, Constantes.InterfaceType.Workflow)
            MyManager.CreateItem(UserId, ProcessId, LocationId, AreaId, ItemName, Priority, ItemStatus, Param1, Param2, Param3)

            ' A null current item or an item id of 0 means creation failed, and the workflow is
            ' not executed.
            If (MyManager.CurrentItem Is Nothing) OrElse (MyManager.CurrentItem.ExecParams.ItemInfo.ItemProcesso.Item.Id = 0) Then
                Throw New Exception("ITEM CANNOT BE CREATED")
            End If

            ' The handler is subscribed before ExecWorkflow so it can fill returnContent. The
            ' reply is written only after ExecWorkflow returns.
            AddHandler MyManager.ProcessamentoFinalizado, AddressOf Me.ManagerProcessamentoFinalizado

            MyManager.ExecWorkflow()

        Catch ex As Exception

            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Exception, "StartItem", ex.ToString)
            ' The caller receives only ex.Message, while the full exception text goes to the
            ' monitoring event.
            returnContent = GetExecMessage("ERROR", ex.Message, String.Empty, String.Empty)

        End Try

        ' An expiry in the past combined with NoCache stops clients and proxies from reusing an
        ' earlier creation result.
        Response.Cache.SetExpires(DateTime.Now().AddMinutes(-1))
        Response.Cache.SetCacheability(HttpCacheability.NoCache)
        Response.Cache.SetValidUntilExpires(False)

        Response.ContentType = "text/xml"
        Response.Write(returnContent)
        Response.OutputStream.Flush()

        ' The status is 200 even on error, so callers must read the ExecResult attribute to tell
        ' success from failure.
        MyApp.Response.StatusCode = 200
        MyApp.CompleteRequest()

        Response.End()

    End Sub

    ''' <summary>
    ''' Builds indented XML with no declaration: a ZURICREATE root holding one RESULT element whose
    ''' four attributes carry the arguments. For example, OK, ITEM CREATED, 42 and Order give
    ''' ExecResult OK, ExecMessage ITEM CREATED, ItemId 42 and ItemName Order. Empty strings are
    ''' still written as empty attributes.
    ''' </summary>
    Private Function GetExecMessage(ByVal execResult As String, ByVal execMessage As String, ByVal itemId As String, ByVal itemName As String) As String

        Dim sw As IO.StringWriter = New IO.StringWriter()
        Dim xmlWriter As Xml.XmlTextWriter = New Xml.XmlTextWriter(sw)
        xmlWriter.Formatting = Xml.Formatting.Indented

        xmlWriter.WriteStartElement("ZURICREATE")
        xmlWriter.WriteStartElement("RESULT")
        xmlWriter.WriteAttributeString("ExecResult", execResult)
        xmlWriter.WriteAttributeString("ExecMessage", execMessage)
        xmlWriter.WriteAttributeString("ItemId", itemId)
        xmlWriter.WriteAttributeString("ItemName", itemName)
        xmlWriter.WriteEndElement()
        xmlWriter.Flush()

        ' Closes the root element and flushes everything before sw.ToString reads the text.
        xmlWriter.WriteEndElement()
        xmlWriter.Flush()
        xmlWriter.Close()

        Return sw.ToString()

    End Function

    ''' <summary>
    ''' Runs when Manager reports that processing has finished, with the result serialized as text.
    ''' An interface error is checked first, then an execution error. Otherwise the id and name of
    ''' the first returned item are reported with OK.
    ''' </summary>
    Private Sub ManagerProcessamentoFinalizado(ByVal ReturnMessage As String)

        Dim vReturn As WFWorkflow.Objects.Execucao.RetornoProcessamento
        vReturn = CType(Library.Objects.GetObjectFromString(GetType(Execucao.RetornoProcessamento), ReturnMessage), Execucao.RetornoProcessamento)

        If (vReturn.InterfaceErrorItemCount = 1) Then
            returnContent = GetExecMessage("ERROR", "PROCESS DESIGN ERROR CANNOT START USING SERVICE - INTERFACE MISSING", String.Empty, String.Empty)
        ElseIf (vReturn.ErrorItemCount = 1) Then
            returnContent = GetExecMessage("ERROR", "PROCESS EXECUTION ERROR", String.Empty, String.Empty)
        Else
            returnContent = GetExecMessage("OK", "ITEM CREATED", CStr(vReturn.Items(0).ItemId), vReturn.Items(0).ItemName)
        End If

    End Sub

End Class
