' Runs as a non-interactive workflow step. ExecMethod hands the execution parameters to ExecItem,
' which reads the activity's AlvitixAlias setting and picks the two newest non-empty attachments
' with that alias. It passes their content, with the activity's FormatoAnexo template, to
' CompareAttachs. CompareAttachs builds XML shaped by the template, holding OLD/NEW element pairs
' for each field whose value differs, and ExecItem saves it as a new attachment on the item.
' Errors are raised as monitoring events through GravaLog instead of being thrown.
Imports System.Web.UI
Imports System.Xml
Imports DrataVia.Monitoring
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.WFWorkflow.Objects.Execucao
Imports DrataVia.WFWorkflow.Objects.Interfaces

''' <summary>
''' Non-interactive workflow step that diffs the two newest attachments of the alias set in the
''' activity's AlvitixAlias setting and stores the changed fields as a new XML attachment on the
''' item.
''' </summary>
Public Class AlvitixComparatorModule
    Inherits UserControl
    Implements IWFLModule, IWFLBlindExec, IWFLDocumentation

    ''' <summary>
    ''' Returns False when the activity is missing, the alias is unset, the comparison fails or
    ''' anything throws. It returns True only after the new attachment is created.
    ''' </summary>
    Private Function ExecItem(ByRef ExecParams As ExecParametros) As Boolean

        Try
            Dim alvitixAlias As String

            Dim ItemId As Integer = ExecParams.ItemInfo.ItemProcesso.Item.Id
            Dim ProcessoId As Integer = ExecParams.ItemInfo.ItemProcesso.ProcessoId
            Dim WActividadeid As Integer = ExecParams.ItemInfo.AtividadeId
            Dim curAtividade As DrataVia.WFWorkflow.Objects.Atividade = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(WActividadeid)
            ' An Id below 1 is treated the same as no activity at all.
            If curAtividade Is Nothing OrElse curAtividade.Id < 1 Then
                Me.GravaLog(String.Format("Atividade [{0}] não encontrada", WActividadeid))
                Return False
            End If

            ' "0" is the default when AlvitixAlias is absent, so it serves as the "not
            ' configured" marker.
            alvitixAlias = curAtividade.LeConfiguracao(Of String)("AlvitixAlias", "0").ToString()

            If alvitixAlias.Equals("0") Then
                Me.GravaLog(String.Format("Atividade [{0}] não configurada ou configurada incorretamente", WActividadeid))
                Return False
            End If

            Dim attachs As IEnumerable(Of IWAnexo) = DrataVia.WFWorkflow.Services.ItemWorkflow.Anexo.List(ItemId, ProcessoId, False, True)

            Dim newAttachContent As String

            ' With no attachments, CompareAttachs gets Nothing for the data. It then returns an
            ' empty-valued skeleton of the template, or only the XML declaration if there is no
            ' template, so an attachment is still created.
            If attachs Is Nothing OrElse Not attachs.Any() Then
                newAttachContent = Me.CompareAttachs(curAtividade.FormatoAnexo, Nothing, Nothing, Nothing)
            Else
                ' The alias match ignores case, and blank content is excluded. Sorting by Inclusao
                ' descending makes element 0 the newest and element 1 the one before it.
                attachs = attachs.Where(Function(l) l.AliasAtiv.ToUpperInvariant().Equals(alvitixAlias.ToUpperInvariant()) AndAlso Not String.IsNullOrWhiteSpace(l.Content)).OrderByDescending(Function(l) l.Inclusao).Take(2).Select(Function(l) l)
                ' A single matching attachment has nothing to compare against, so it also takes
                ' the skeleton path.
                If attachs Is Nothing OrElse attachs.Count() < 2 Then
                    newAttachContent = Me.CompareAttachs(curAtividade.FormatoAnexo, Nothing, Nothing, Nothing)
                Else
                    ' Newest goes first as latestData. The alias is upper-cased because
                    ' CompareAttachs uses it as the root element in its XPath, so alias "cad"
                    ' looks up "CAD/Item/...".
                    newAttachContent = Me.CompareAttachs(curAtividade.FormatoAnexo, attachs(0).Content, attachs(1).Content, alvitixAlias.ToUpperInvariant())
                End If
            End If

            ' Nothing here means CompareAttachs caught an exception, which it has already logged.
            If newAttachContent Is Nothing Then
                Return False
            End If

            Dim compareAttach As New AnexoItem()
            With compareAttach
                ' The result is stored under the activity's AliasAnexo, not under the compared
                ' alias. Later runs therefore only pick it up as input when the two aliases are
                ' equal.
                .AliasAtiv = curAtividade.AliasAnexo
                .AtividadeId = WActividadeid
                .Ativo = True
                .Content = newAttachContent
                .Descricao = String.Format("Anexo gerado a partir da comparação de dados entre os dois últimos anexos de [{0}]", alvitixAlias)
                .Inclusao = DateTime.Now
                .Item = ExecParams.ItemInfo.ItemProcesso.Item
                .ListaAcesso = String.Empty
                .Modulo = "AlvitixComparator"
                .Nome = .AliasAtiv
                .NomeArquivo = String.Empty
                .ProcessoId = ProcessoId
                .TipoAnexo = TipoAnexo.XMLPlanoTrabalho
                .UserId = DrataVia.ValdaRex.Management.Settings.CurrentUser.Id
                .SubProcessId = DrataVia.WFWorkflow.Services.ItemProcesso.SubProcess.GetSubProcessId(ExecParams.ItemInfo)
            End With

            DrataVia.WFWorkflow.Services.ItemWorkflow.Anexo.Create(compareAttach)

            Return True
        Catch ex As Exception
            Me.GravaLog(ex.ToString())
            Return False
        End Try
    End Function

    ''' <summary>
    ''' contentFormat is an XML template whose root's child elements name the fields. Each child
    ''' name starts with a three-character prefix that is stripped before lookup. The return value
    ''' is the declaration alone when there is no template, a skeleton when there is no latest data,
    ''' and otherwise the diff. It returns Nothing on any exception, such as malformed XML.
    ''' </summary>
    Private Function CompareAttachs(contentFormat As String, latestData As String, olderData As String, alvitixAlias As String) As String
        Try
            Dim retXMLDeclare As String = "<?xml version=""1.0"" encoding=""ISO-8859-1""?>" & Environment.NewLine
            If String.IsNullOrWhiteSpace(contentFormat) Then
                Return retXMLDeclare
            End If

            ' The output keeps the template's root name and nests one Item element under it:
            ' <Root><Item>...</Item></Root>.
            Dim Modelo As XElement = XElement.Parse(contentFormat)
            Dim NewItem As New XElement(Modelo.Name.ToString())
            NewItem.Add(New XElement("Item"))

            ' Only latestData decides this branch. The skeleton copies the template child names
            ' unchanged, prefixes included, each with an empty value.
            If String.IsNullOrWhiteSpace(latestData) Then
                For Each Child As XElement In Modelo.Elements()
                    NewItem.Element("Item").Add(New XElement(String.Concat(Child.Name.ToString()), ""))
                Next

                Return retXMLDeclare & NewItem.ToString
            End If

            Dim xmlLatest As New XmlDocument
            xmlLatest.LoadXml(latestData)
            Dim xmlOlder As New XmlDocument
            xmlOlder.LoadXml(olderData)

            Dim processedFields As New List(Of String)()

            For Each Child As XElement In Modelo.Elements()
                ' The first three characters are dropped, so template children OLDName and NEWName
                ' both become "Name". A child name shorter than three characters throws here and
                ' ends in the Catch.
                Dim fieldName As String = Child.Name.ToString().Substring(3)
                Dim alvitixField As String

                ' Skipping names already seen keeps paired OLD/NEW template entries from producing
                ' the same comparison twice.
                If processedFields.Contains(fieldName) Then
                    Continue For
                End If

                ' The path is relative to the document node, e.g. "CAD/Item/Name", so it only
                ' matches when the attachment's root element is named exactly the upper-cased
                ' alias.
                alvitixField = String.Format("{0}/Item/{1}", alvitixAlias, fieldName)

                'Encontrando campo no anexo mais antigo
                Dim olderValue As String = String.Empty

                ' A missing node counts as an empty string. A field absent in one attachment and
                ' empty in the other is therefore not reported as changed.
                If xmlOlder.SelectSingleNode(alvitixField) IsNot Nothing Then
                    olderValue = xmlOlder.SelectSingleNode(alvitixField).InnerText
                End If

                'Encontrando campo no anexo mais novo
                Dim latestValue As String = String.Empty

                If xmlLatest.SelectSingleNode(alvitixField) IsNot Nothing Then
                    latestValue = xmlLatest.SelectSingleNode(alvitixField).InnerText
                End If

                ' The comparison is ordinal and case-sensitive. For example, older "10" and latest
                ' "12" add <OLDName>10</OLDName><NEWName>12</NEWName> to Item.
                If Not olderValue.Equals(latestValue) Then
                    NewItem.Element("Item").Add(New XElement("OLD" & fieldName, olderValue))
                    NewItem.Element("Item").Add(New XElement("NEW" & fieldName, latestValue))
                End If

                processedFields.Add(fieldName)
            Next

            ' When no field differs, Item is left empty but the document is still returned.
            retXMLDeclare &= NewItem.ToString()

            Return retXMLDeclare
        Catch ex As Exception
            Me.GravaLog(ex.ToString())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Every message is raised as an Error event with the ExecItem source label, including those
    ''' logged from CompareAttachs.
    ''' </summary>
    Private Sub GravaLog(msg As String)
        DrataVia.Monitoring.Events.Raise(EventTypes.Error, "AlvitixComparator.ExecItem()", msg, EventCodes.WorkflowModuleError, Nothing)
    End Sub


#Region "IWFLModule"

    Public Function GetDescription(ByVal itemId As Integer) As String Implements IWFLDocumentation.GetDescription
        ' itemId is used as the activity id here. An unconfigured activity shows "0" as the alias
        ' in the glossary text.
        Dim alvitixAlias As String = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(itemId).LeConfiguracao(Of String)("AlvitixAlias", "0").ToString()

        Return String.Format(Management.MngGlossary.GetText("doccmpok"), alvitixAlias)
    End Function

    Public Function GetExternalDependencies(ByVal itemId As Integer) As System.Collections.Generic.List(Of String) Implements IWFLDocumentation.GetExternalDependencies
        ' The same setting is read again and reported as the step's single external dependency.
        Dim alvitixAlias As String = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(itemId).LeConfiguracao(Of String)("AlvitixAlias", "0").ToString()
        Return New List(Of String) From {String.Format(Management.MngGlossary.GetText("doccmp"), alvitixAlias)}
    End Function

    Public Function GetComments(ByVal itemId As Integer) As System.String Implements IWFLDocumentation.GetComments
        Throw New NotImplementedException()
    End Function

    Public Function GetInternalDependencies(ByVal itemId As Integer) As System.Collections.Generic.List(Of String) Implements IWFLDocumentation.GetInternalDependencies
        Throw New NotImplementedException()
    End Function

    Public Function DeleteItem(ByVal AtividadeId As Integer) As Boolean Implements IWFLModule.DeleteItem
        Return True
    End Function

    ''' <summary>
    ''' The module keeps no configuration of its own, because its setting lives on the activity.
    ''' Saving, loading and initializing therefore do nothing.
    ''' </summary>
    Public Sub GravaConfig(ByVal importIdentifier As String, ByVal processoId As Integer, ByVal atividadeId As Integer, ByVal configuracao As String, ByVal updateValue As Boolean) Implements IWFLModule.GravaConfig

    End Sub

    Public Sub Initialize(ByVal Item As ItemParametro, ByVal ParamId As Integer) Implements IWFLModule.Initialize

    End Sub

    Public ReadOnly Property IsInteractive As Boolean Implements IWFLModule.IsInteractive
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property ModuleGuid As String Implements IWFLModule.ModuleGuid
        Get
            Return "FCE3D2BF-B698-42A7-AEE6-F2CB7B540379"
        End Get
    End Property

    Public Function RecuperaConfig(ByVal atividadeId As Integer) As String Implements IWFLModule.RecuperaConfig
        Return String.Empty
    End Function

    Public Function RelatedItems(ByVal atividadeId As Integer) As System.Collections.Generic.IEnumerable(Of DrataVia.WFWorkflow.Objects.RelatedItemsInfo) Implements IWFLModule.RelatedItems
        Return Nothing
    End Function

    Public Event ReturnItem As IWFLModule.ReturnItemEventHandler Implements IWFLModule.ReturnItem

    ''' <summary>
    ''' Reports success without doing any work. The actual processing happens in ExecMethod.
    ''' </summary>
    Public Function BlindExecute(ByVal AtividadeId As Integer) As Boolean Implements IWFLBlindExec.BlindExecute
        Return True
    End Function

    ''' <summary>
    ''' ExecItem's Boolean is discarded, so the step always reports OK. Failures are visible only
    ''' through the events raised by GravaLog.
    ''' </summary>
    Public Function ExecMethod(ByRef ExecParams As ExecParametros) As RetornoAtividade Implements IWFLBlindExec.ExecMethod
        Me.ExecItem(ExecParams)

        Return RetornoAtividade.OK
    End Function
#End Region

End Class
