' Base page for the component editor pages. On the first request it runs the admin access check
' and reads encrypted ids from the query string. It keeps those ids in view state, which
' PageStatePersister stores in session, so derived pages can read PartId, ProcessId, ItemId,
' EtapaId, PrazoId and the other ids on every postback. On save, a derived page calls
' CloseAndRefresh. That marks the prazo or node as configured and registers a client script that
' closes the editor. CancelWindow registers the cancel script instead.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DrataVia.Library
Imports DrataVia.WFWorkflow.Objects

Namespace UI
    Public Class ComponentEditorFactory
        Inherits System.Web.UI.Page

        ''' <summary>
        ''' Returns Nothing here. An override that returns a non-blank module guid makes OnLoad fill
        ''' the lblModuleName label and the page title from that module.
        ''' </summary>
        Public Overridable ReadOnly Property ModuloGuid() As String
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Returns 0 until set. OnLoad sets it only on the first request, from PARTID, and view
        ''' state carries it across postbacks.
        ''' </summary>
        Public Property PartId() As Integer
            Get
                If ViewState("PartId") Is Nothing Then Return 0
                Return CInt(ViewState("PartId"))
            End Get
            Set(ByVal value As Integer)
                ViewState.Add("PartId", value)
            End Set
        End Property

        'Return true when the current instance has a Scope different from "main"
        Public ReadOnly Property IsSubProcessItem() As Boolean
            Get
                Dim node As Node

                'at this point when PrazoId > 0 we are enforcing that the process will be filtered by whatever part id
                'is the Current SubProcess root node
                If (Me.PrazoId > 0) Then
                    ' With a prazo present, the node comes from the PartId of the Etapa named by
                    ' EtapaId, not from PartId. If that node is not found, the check falls through
                    ' to PartId below.
                    node = Domain.Node.GetInfo(Processo.Configuration.Etapa.GetInfo(Me.EtapaId).PartId)
                    If Not node Is Nothing Then
                        ' A blank scope, or "main" in any letter case, means not a subprocess. For
                        ' example, "Main" gives False and "sp1" gives True.
                        Return Not String.IsNullOrWhiteSpace(node.Scope) AndAlso Not node.Scope.Equals("main", StringComparison.InvariantCultureIgnoreCase)
                    End If
                End If

                node = Domain.Node.GetInfo(Me.PartId)
                If node Is Nothing Then
                    Return False
                End If

                Return Not String.IsNullOrWhiteSpace(node.Scope) AndAlso Not node.Scope.Equals("main", StringComparison.InvariantCultureIgnoreCase)
            End Get
        End Property

        ''' <summary>
        ''' These fields cache the lookup for one page instance only. They are not in view state, so
        ''' each request repeats the lookup, and a Nothing result is cached too.
        ''' </summary>
        Private _spNameloaded As Boolean = False
        Private _spName As String = Nothing
        Public ReadOnly Property SubprocessName() As String
            Get
                If Not _spNameloaded Then
                    _spNameloaded = True
                    Dim node As Node = Domain.Node.GetInfo(Me.PartId)
                    If node IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(node.Scope) AndAlso Not node.Scope.Equals("main", StringComparison.InvariantCultureIgnoreCase) Then
                        ' Lists every node of the same process that shares this node's scope.
                        Dim allscopenodes As IEnumerable(Of Node) = Domain.Node.ListScoped(node.ProcessId, node.Scope)

                        If allscopenodes IsNot Nothing AndAlso allscopenodes.Any() Then
                            ' The first scoped node whose ModuleGuid matches this fixed guid,
                            ' ignoring case, is treated as the scope's start node. Its ActivityId
                            ' keys the SubProcess lookup.
                            Dim scopeStartNode As Node = allscopenodes.Where(Function(n) n.ModuleGuid.Equals("E673CA71-CA02-48F4-9FAF-701B880E39E2", StringComparison.InvariantCultureIgnoreCase)).Select(Function(n) n).FirstOrDefault
                            If scopeStartNode IsNot Nothing Then
                                Dim subProcess As SubProcess = Processo.Configuration.SubProcess.GetInfo(scopeStartNode.ActivityId)

                                ' The name stays Nothing if any lookup misses or the title is
                                ' blank.
                                If subProcess IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(subProcess.Titulo) Then
                                    _spName = subProcess.Titulo
                                End If
                            End If
                        End If
                    End If
                End If
                Return _spName
            End Get
        End Property

        Public Property ProcessId() As Integer
            Get
                If ViewState("ProcessId") Is Nothing Then Return 0
                Return CInt(ViewState("ProcessId"))
            End Get
            Set(ByVal value As Integer)
                ViewState.Add("ProcessId", value)
            End Set
        End Property

        Public ReadOnly Property EtapaId() As Integer
            Get
                ' A cached value wins, so a later ETAPAID in the query string is ignored.
                ' Otherwise the decoded query value is cached, and 0 is returned when neither
                ' exists. PrazoId and ModuloId follow the same order.
                If ViewState("EtapaId") IsNot Nothing Then
                    Return ViewState("EtapaId")
                End If

                If Not String.IsNullOrWhiteSpace(Request("ETAPAID")) Then
                    ViewState.Add("EtapaId", Encryption.DecNumber(Request("ETAPAID")))
                    Return ViewState("EtapaId")
                End If

                Return 0
            End Get
        End Property

        'Property that gets information about the Prazoid that is originating the change
        Public ReadOnly Property PrazoId() As Integer
            Get
                If ViewState("PrazoId") IsNot Nothing Then
                    Return ViewState("PrazoId")
                End If

                If Not String.IsNullOrWhiteSpace(Request("PRAZOID")) Then
                    ViewState.Add("PrazoId", Encryption.DecNumber(Request("PRAZOID")))
                    Return ViewState("PrazoId")
                End If

                Return 0
            End Get
        End Property

        Public ReadOnly Property ModuloId() As Integer
            Get
                If ViewState("ModuloId") IsNot Nothing Then
                    Return ViewState("ModuloId")
                End If

                If Not String.IsNullOrWhiteSpace(Request("MODULOID")) Then
                    ViewState.Add("ModuloId", Encryption.DecNumber(Request("MODULOID")))
                    Return ViewState("ModuloId")
                End If

                Return 0
            End Get
        End Property

        Public ReadOnly Property AtividadeId() As Integer
            Get
                If ViewState("AtividadeId") IsNot Nothing Then
                    Return ViewState("AtividadeId")
                End If

                If Not String.IsNullOrWhiteSpace(Request("ATIVIDADEID")) Then
                    ViewState.Add("AtividadeId", Encryption.DecNumber(Request("ATIVIDADEID")))
                    Return ViewState("AtividadeId")
                End If

                ' With no ATIVIDADEID, this falls back to ItemId. The fallback is not cached, so
                ' it tracks ItemId.
                If Me.ItemId > 0 Then Return Me.ItemId

                Return 0
            End Get
        End Property

        Public Property ObjectType() As String
            Get
                ' Defaults to "NODE". The value is passed to the client CloseAndRefresh script.
                If ViewState("ObjectType") Is Nothing Then Return "NODE"
                Return ViewState("ObjectType")
            End Get
            Set(ByVal value As String)
                ViewState.Add("ObjectType", value)
            End Set
        End Property

        Public Property ItemId() As Integer
            Get
                If ViewState("ItemId") Is Nothing Then Return 0
                Return CInt(ViewState("ItemId"))
            End Get
            Set(ByVal value As Integer)
                ViewState.Add("ItemId", value)
            End Set
        End Property


        Protected Overrides Sub OnLoad(e As EventArgs)

            ' Only the first request runs the access check and reads PARTID, PROCID and ITEMID.
            ' Postbacks rely on the values already in view state.
            If Not Page.IsPostBack Then
                Domain.Tools.Acesso.CheckAdminAccess()

                If Not String.IsNullOrEmpty(Request("PARTID")) Then Me.PartId = Encryption.DecNumber(Request("PARTID"))
                If Not String.IsNullOrEmpty(Request("PROCID")) Then Me.ProcessId = Encryption.DecNumber(Request("PROCID"))
                If Not String.IsNullOrEmpty(Request("ITEMID")) Then Me.ItemId = Encryption.DecNumber(Request("ITEMID"))
            End If

            ' The page title uses the glossary text "activityconfig" as a format string, with the
            ' module title as {0}.
            If Not String.IsNullOrWhiteSpace(ModuloGuid) Then
                Dim lbl As Label = DrataVia.Library.Objects.FindChildObject(Of Label)(Me, "lblModuleName")
                If lbl IsNot Nothing Then
                    Dim moduloInfo As Modulo = Configuration.Modulo.GetInfo(ModuloGuid)
                    If moduloInfo IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(moduloInfo.Titulo) Then
                        lbl.Text = moduloInfo.Titulo
                        Page.Title = String.Format(MngGlossary.GetText("activityconfig"), moduloInfo.Titulo)
                    End If
                End If
            End If

            ' The base OnLoad runs last, so Load handlers in derived pages already see the ids and
            ' the module title.
            MyBase.OnLoad(e)
        End Sub

        Protected Overrides Sub OnLoadComplete(e As EventArgs)
            MyBase.OnLoadComplete(e)
        End Sub


        Protected Overrides ReadOnly Property PageStatePersister() As System.Web.UI.PageStatePersister
            Get
                ' View state, which holds every id below, is kept in session on the server instead
                ' of the page, so the ids survive postbacks without being sent to the client. A
                ' runtime without a session persister (Mono's throws NotImplementedException) keeps it
                ' in the page.
                Try
                    Return New System.Web.UI.SessionPageStatePersister(Me)
                Catch ex As NotImplementedException
                    Return MyBase.PageStatePersister
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Uses the same script key "Close" as CloseAndRefreshAfterNodeChange. Only the first
        ''' script registered under a given type and key is emitted, so one request gets either the
        ''' cancel script or the refresh script, not both.
        ''' </summary>
        Public Sub CancelWindow()
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Close", "CancelEdit();", True)
        End Sub

        ''' <summary>
        ''' Marks the edited item as configured before closing.
        ''' </summary>
        Public Sub CloseAndRefresh()
            CloseAndRefresh(True)
        End Sub

        Protected Sub CloseAndRefresh(ByVal isConfigured As Boolean)
            ' A prazo takes precedence over the node. In either case the record is written only
            ' when its flag actually changes. A record that is not found is skipped, and the
            ' window still closes.
            If (Me.PrazoId > 0) Then
                'when a prazoid is present the machine will process the prazoid info
                Dim prazo As Prazo = Domain.Prazo.GetInfo(Me.PrazoId)

                If prazo IsNot Nothing Then
                    If prazo.IsConfigured <> isConfigured Then
                        prazo.IsConfigured = isConfigured
                        'update the prazo with the new configuration value
                        Domain.Prazo.Update(prazo)
                    End If
                End If

            Else
                'no prazo is found when editing the subprocess startnode
                Dim node As Node = Domain.Node.GetInfo(Me.PartId)

                If node IsNot Nothing Then
                    If node.IsConfigured <> isConfigured Then
                        node.IsConfigured = isConfigured
                        'update the node with the new configuration value
                        Domain.Node.Update(node)
                    End If
                End If
            End If

            Me.CloseAndRefreshAfterNodeChange()
        End Sub

        Protected Sub CloseAndRefreshAfterNodeChange()
            ' For example, PartId 12, ObjectType "NODE" and ProcessId 3 emit
            ' "CloseAndRefresh(12,'NODE',3);".
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Close", "CloseAndRefresh(" & Me.PartId & ",'" & Me.ObjectType & "'," & Me.ProcessId & ");", True)
        End Sub

        Private Sub ComponentEditorFactory_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
            ' This runs after OnLoad, so the prefix is added to the module title too. ItemId 7
            ' with title "Edit" gives "[7] Edit", and a blank title gives "[7] Configuration".
            If Me.ItemId > 0 Then
                If Not String.IsNullOrWhiteSpace(Me.Title) Then
                    Me.Title = String.Format("[{0}] {1}", Me.ItemId, Me.Title)
                Else
                    Me.Title = String.Format("[{0}] Configuration", Me.ItemId)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Whether a due value typed in an editor fits its type (the engine's own check of due values);
        ''' a due on workspace items also needs a numeric interval.
        ''' </summary>
        Protected Function ValidaPrazo(prazoTipo As Constantes.TipoPrazo, valorPrazo As String, intervalo As String) As Boolean
            ' Any exception from the engine check counts as invalid.
            Try
                Domain.Engine.Acao.ValidaPrazo(valorPrazo, prazoTipo)
            Catch ex As Exception
                Return False
            End Try
            ' Only the ItensAreaTrabalho type looks at the interval. For example, a valid due
            ' value with interval "abc" returns False for that type and True for any other type.
            Return prazoTipo <> Constantes.TipoPrazo.ItensAreaTrabalho OrElse IsNumeric(intervalo)
        End Function
    End Class

End Namespace

Namespace UI
    ''' <summary>
    ''' Names Id as the property that validation controls read for this drop-down's value, in place
    ''' of the SelectedItem that DropDownList uses.
    ''' </summary>
    <ValidationProperty("Id")> _
    Public Class MyList
        Inherits DropDownList
    End Class
End Namespace
