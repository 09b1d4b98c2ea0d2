' Runs a workflow step that lets the current user pick one hierarchy entry for an activity and
' records the choice as an XML file in the item's folder; it also provides the export, import and
' delete hooks for that activity's hierarchy configuration. Initialize keeps the item parameters
' in ViewState and calls ProcessaHierarquia, which keeps only entries whose role the user holds.
' One match is written at once and the step continues, several fill a dropdown that btnOK submits,
' and none, or any error, logs an alert and halts the item. GravaConfig recreates exported entries
' under new ids, sharing parent translations across calls through per-process context values.
Imports DrataVia.Globalization
Imports DrataVia.Monitoring
Imports DrataVia.Library
Imports DrataVia.WFWorkflow
Imports DrataVia.WFWorkflow.Objects.Execucao
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services

Namespace WFWorkflow.Modules.UI
Partial Public Class HierarquiaSet1
    Inherits Services.UI.LorvavexComponentFactory
    Implements WFWorkflow.Objects.Interfaces.IWFLModule

#Region "Property"

#Region "Identity Module"

    ''' <summary>
    ''' Always True; the control can wait for a user choice through its dropdown and OK button.
    ''' </summary>
    Public ReadOnly Property IsInteractive As Boolean Implements WFWorkflow.Objects.Interfaces.IWFLModule.IsInteractive
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property ModuleGuid As String Implements WFWorkflow.Objects.Interfaces.IWFLModule.ModuleGuid
        Get
            Return "49E8621B-E087-45B7-856B-F00A632B37A4"
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Kept in ViewState so the parameters given to Initialize are still available when btnOK posts
    ''' back; reads Nothing before Initialize has set it.
    ''' </summary>
    Private Property ItemParams() As ItemParametro
        Get
            Return CType(ViewState.Item("ItemParams"), ItemParametro)
        End Get
        Set(value As ItemParametro)
            ViewState.Add("ItemParams", value)
        End Set
    End Property

#End Region

#Region "Common Actions"

    ''' <summary>
    ''' Removes every hierarchy entry of the activity; reports True even when the activity id does
    ''' not resolve, since there is then nothing to delete.
    ''' </summary>
    Public Function DeleteItem(AtividadeId As Integer) As Boolean Implements WFWorkflow.Objects.Interfaces.IWFLModule.DeleteItem
        Dim _Atividade = Services.Processo.Configuration.Atividade.GetInfo(AtividadeId)
        If _Atividade Is Nothing OrElse _Atividade.Id = 0 Then Return True

        Dim _Hier = Modules.Domain.Hierarquia.List(_Atividade.ProcessoId, _Atividade.Id, 0, False)
        For Each _H In _Hier
            Modules.Domain.Hierarquia.Delete(_H.Codigo)
        Next

        Return True
    End Function

    ''' <summary>
    ''' Exports the activity's entries as a string that GravaConfig reads back; an unknown activity
    ''' yields an empty string.
    ''' </summary>
    Public Function RecuperaConfig(AtividadeId As Integer) As String Implements WFWorkflow.Objects.Interfaces.IWFLModule.RecuperaConfig
        Dim _Atividade = Services.Processo.Configuration.Atividade.GetInfo(AtividadeId)
        If _Atividade Is Nothing OrElse _Atividade.Id = 0 Then Return ""

        Dim _Hier = Modules.Domain.Hierarquia.List(_Atividade.ProcessoId, _Atividade.Id, 0, False)
        ' Copied into a List(Of Hierarquia) so the serialized form matches the type GravaConfig
        ' deserializes.
        Dim _retHier As New List(Of Modules.Objects.Hierarquia)
        For c = 0 To _Hier.Count - 1
            _retHier.Add(_Hier(c))
        Next

        Return Library.Objects.ConvertObjectToString(_retHier)
    End Function

    ''' <summary>
    ''' Lists each entry's RoleId as a GrupoPapeis mapping item, the same mapping type GravaConfig
    ''' uses to translate RoleId on import; returns Nothing, not an empty list, for an unknown
    ''' activity.
    ''' </summary>
    Function RelatedItems(atividadeId As Integer) As IEnumerable(Of RelatedItemsInfo) Implements WFWorkflow.Objects.Interfaces.IWFLModule.RelatedItems
        Dim _Atividade = Services.Processo.Configuration.Atividade.GetInfo(atividadeId)
        If _Atividade Is Nothing OrElse _Atividade.Id = 0 Then Return Nothing

        Dim _Hier = Modules.Domain.Hierarquia.List(_Atividade.ProcessoId, _Atividade.Id, 0, False)

        Dim _ret As New List(Of RelatedItemsInfo)

        For c = 0 To _Hier.Count - 1
            _ret.Add(New RelatedItemsInfo(Constantes.Importacao.TipoMapeamento.GrupoPapeis, CStr(_Hier(c).RoleId)))
        Next

        Return _ret
    End Function

    ''' <summary>
    ''' Old Codigo values map to new ids in hierParents, while entries created before their parent
    ''' are kept in hierChilds (new id to old parent code) and repointed once that parent arrives.
    ''' Both maps live in the context per process, so a parent created by an earlier call for
    ''' another activity of the same process is still resolved.
    ''' </summary>
    Public Sub GravaConfig(importIdentifier As String, processoId As Integer, atividadeId As Integer, configuracao As String, updateValue As Boolean) Implements WFWorkflow.Objects.Interfaces.IWFLModule.GravaConfig
        ' Existing entries are removed first so the import replaces them instead of adding to
        ' them.
        If updateValue Then
            DeleteItem(atividadeId)
        End If

        Dim _Hier As List(Of Modules.Objects.Hierarquia) = Library.Objects.GetObjectFromString(GetType(List(Of Modules.Objects.Hierarquia)), configuracao)

        Dim hierParents As Dictionary(Of Integer, Integer) = Library.Context.GetContextValue("PRO" & processoId & "_HIERPARENTS")
        If hierParents Is Nothing Then hierParents = New Dictionary(Of Integer, Integer)
        Dim hierChilds As Dictionary(Of Integer, Integer) = Library.Context.GetContextValue("PRO" & processoId & "_HIERCHILDS")
        If hierChilds Is Nothing Then hierChilds = New Dictionary(Of Integer, Integer)

        Dim _id As Integer
        Dim _newId As Integer
        Dim _child As Integer
        Dim _oldParent As Integer
        For c = 0 To _Hier.Count - 1
            _id = _Hier(c).Codigo
            ' Cleared so Create assigns a fresh id; the old value stays in _id for the parent
            ' maps.
            _Hier(c).Codigo = 0
            _Hier(c).AtividadeId = atividadeId
            _Hier(c).ProcessoId = processoId
            _Hier(c).RoleId = Services.Processo.Import.GetMappedValue(importIdentifier, Constantes.Importacao.TipoMapeamento.GrupoPapeis, _Hier(c).RoleId)
            ' A parent already imported is translated now; otherwise it is recorded in hierChilds
            ' and repointed when that parent is created.
            _oldParent = _Hier(c).Parent
            If _oldParent <> 0 AndAlso hierParents.ContainsKey(_oldParent) Then
                _Hier(c).Parent = hierParents(_oldParent)
            End If

            ' Example: B (old 11, parent 10) arrives before A (old 10). B is created as, say, 51
            ' with Parent still 10 and hierChilds(51) = 10; A then becomes 52, hierParents(10) =
            ' 52, and the loop below sets entry 51's Parent to 52.
            _newId = Modules.Domain.Hierarquia.Create(_Hier(c))
            ' A failed create aborts the import before the context maps are saved.
            If _newId < 1 Then Throw New Exception("Error importing hierarchy info!")
            If _oldParent <> 0 AndAlso Not hierParents.ContainsKey(_oldParent) Then
                hierChilds(_newId) = _oldParent
            End If
            ' Add throws if the same old code was already recorded for this process, so old codes
            ' must be unique across every import sharing the context.
            hierParents.Add(_id, _newId)
            For Each _child In hierChilds.Keys
                If hierChilds(_child) = _id Then
                    Dim _Hier2 = Modules.Domain.Hierarquia.GetInfo(_child)
                    _Hier2.Parent = _newId
                    Modules.Domain.Hierarquia.Update(_Hier2)
                End If
            Next
        Next

        ' Saved back so the next GravaConfig call for this process sees the parents created here.
        Library.Context.SetContextValue("PRO" & processoId & "_HIERPARENTS", hierParents)
        Library.Context.SetContextValue("PRO" & processoId & "_HIERCHILDS", hierChilds)
    End Sub

    ''' <summary>
    ''' Raised with Prosseguir once a hierarchy is recorded, or with Paralisar when
    ''' ProcessaHierarquia fails; the list passed is empty in every case.
    ''' </summary>
    Public Event ReturnItem(Returns As Constantes.RetornoAtividade, EmailsToNotify As List(Of Integer)) Implements WFWorkflow.Objects.Interfaces.IWFLModule.ReturnItem

#End Region

#Region "Initialize Methods"

    Public Sub Initialize(Item As ItemParametro, ParamId As Integer) Implements WFWorkflow.Objects.Interfaces.IWFLModule.Initialize

        ' Returns early once the ViewState flag reads True; it reads False until True is stored.
        If Initialized Then Return

        'Traduz a tela
        TrataRegionalization()
        'Seta variaves
        ItemParams = Item

        'Processa hierarquia
        ProcessaHierarquia()
    End Sub

    Private Sub TrataRegionalization()
        btnOK.Text = Glossary.GetText("ok", Nothing)
    End Sub

    Private Sub ProcessaHierarquia()
        Try
            ' Only entries whose RoleId the current user holds are offered.
            Dim _hier = Modules.Domain.Hierarquia.List(ItemParams.ItemProcesso.ProcessoId, ItemParams.AtividadeId, 0, True)
            Dim _hierList As New List(Of Modules.Objects.Hierarquia)

            For Each h In _hier
                'SecurityValidateRoles
                If ValdaRex.PortalCore.Security.User.IsInRoles(CStr(h.RoleId), True, False) Then
                    _hierList.Add(h)
                End If
            Next

            ' Zero matches throws into the catch below, which halts the item; exactly one is
            ' recorded without asking; more fill the dropdown and wait for btnOK.
            If _hierList.Count = 0 Then
                Throw New Exception("Roles not defined for hierarchy module")
            ElseIf _hierList.Count = 1 Then
                CriaXML(_hierList(0).Nome, _hierList(0).Codigo)
                RaiseEvent ReturnItem(Constantes.RetornoAtividade.Prosseguir, New List(Of Integer))
            Else
                lbltitulo.Text = Modules.Domain.MngGlossary.GetText("multiplehier")
                ddlGrupos.Items.Clear()
                For c = 0 To _hierList.Count - 1
                    ddlGrupos.Items.Add(New ListItem(_hierList(c).Nome, CStr(_hierList(c).Codigo)))
                Next

            End If

        Catch ex As Exception
            ' The alert carries the item's name and ids so the halted item can be located.
            Dim _sb As New System.Text.StringBuilder
            _sb.AppendLine("WFWorkflow Module Error")
            _sb.AppendFormat("ItemName : {0} ", ItemParams.ItemProcesso.Item.Nome)
            _sb.AppendFormat("ItemWorkflowID : {0} ", ItemParams.ItemProcesso.Item.Id)
            _sb.AppendFormat("ItemProcessoID : {0} ", ItemParams.ItemProcesso.Id)
            _sb.AppendFormat("CounterID : {0} ", ItemParams.ItemProcesso.CounterId)
            _sb.AppendLine("")
            _sb.AppendLine(ex.ToString)
            Monitoring.Events.Raise(Monitoring.EventTypes.Alert, "WFWorkflow Set Hierarchy Module", _sb.ToString, Monitoring.EventCodes.Workflow, Nothing)

            RaiseEvent ReturnItem(Constantes.RetornoAtividade.Paralisar, New List(Of Integer))

        End Try
    End Sub

    ''' <summary>
    ''' Writes Hierarquia_&lt;ItemProcesso.Id&gt;.xml in the item's folder, creating the folder
    ''' first, with the chosen entry's name and code as attributes; the name is escaped, so R&amp;D
    ''' is stored as R&amp;amp;D.
    ''' </summary>
    Public Sub CriaXML(HierarquiaName As String, HierarquiaId As Integer)
        'CriaPath
        Dim _Path As String = Services.ItemWorkflow.GetItemPath(ItemParams.ItemProcesso.Item, True)
        Folders.Create(_Path, Nothing)

        'Cria Arquivo
        _Path &= "Hierarquia_" & ItemParams.ItemProcesso.Id.ToString & ".xml"
        Dim _xml = "<XMLHierarquia name=""" & System.Security.SecurityElement.Escape(HierarquiaName) & """ value=""" & CStr(HierarquiaId) & """ />"
        Files.WriteFile(_Path, _xml, Nothing, Nothing)

    End Sub

    Private Sub btnok_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' Dropdown values hold each entry's Codigo as text, converted back to the integer written
        ' to the XML.
        CriaXML(ddlGrupos.SelectedItem.Text, CType(ddlGrupos.SelectedValue, Integer))
        RaiseEvent ReturnItem(Constantes.RetornoAtividade.Prosseguir, New List(Of Integer))

    End Sub
#End Region

#Region "Page Actions"
    ''' <summary>
    ''' Defaults to False when the ViewState entry is absent.
    ''' </summary>
    Private Property Initialized As Boolean
        Get
            If ViewState.Item("Initialized") Is Nothing Then Return False
            Return CType(ViewState.Item("Initialized"), Boolean)
        End Get
        Set(value As Boolean)
            ViewState.Add("Initialized", value)
        End Set
    End Property

#End Region

End Class
End Namespace
