' Turns a stored workflow process into an XML export document and, for a full export, zips that
' document with any files the activity modules write. ExportaProcesso and ExportarWex both wrap
' the fragment from ExportaConfig in a ProcessExport root element. ExportaConfig calls one
' Exporta* function per kind of process element and joins their XML. A single relatedItems list is
' passed through the access-handling steps and the activity modules. It collects every group,
' user, profile and entry point referenced anywhere, so ExportaRelated and ExportaGrupos must run
' after every step that adds to it.
Imports System.Data
Imports System.Text
Imports DrataVia.DataAccess
Imports DrataVia.DataAccess.Controls
Imports DrataVia.ValdaRex.Management
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.Objects
Imports DrataVia.Library
Imports DrataVia.Library.Objects
Imports DrataVia.WFWorkflow.Domain.Engine
Imports DrataVia.WFWorkflow.Domain.Engine.Utl
Imports System.Reflection
Imports System.Web.UI
Imports DrataVia.AccessManagement
Imports DrataVia.Monitoring
Imports DrataVia.Providers
Imports DrataVia.WFWorkflow.Objects.Constantes.Importacao
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.WFWorkflow.Objects.Abstractions
Imports Ionic.Zip

Public Module Export

#Region "Exportação"

    ''' <summary>
    ''' Physical folder that holds both the timestamped staging folder and the final zip;
    ''' GetRelativeExportPath must point at the same place for the returned path to resolve.
    ''' </summary>
    Public Function GetExportPath(processoInfo As Objects.Processo) As String
        Return System.IO.Path.Combine(Area.GetDataPhysicalPath(processoInfo.AreaId), "Workflow")
    End Function

    ''' <summary>
    ''' The result of GetDataPath is joined with no separator of its own, so any separator before
    ''' "Workflow/" has to come from that value.
    ''' </summary>
    Public Function GetRelativeExportPath(processoInfo As Objects.Processo) As String
        Return $"{Area.GetDataPath(processoInfo.AreaId)}Workflow/"
    End Function

    ''' <summary>
    ''' Returns the relative path of the zip on success and an empty string on any failure.
    ''' Exceptions are logged as critical events instead of being thrown, and the staging folder is
    ''' removed in Finally either way.
    ''' </summary>
    Public Function ExportaProcesso(processoId As Int32) As String
        Dim result As String
        Dim tempZipDirectory As String = String.Empty
        Try
            'processa consistencia do processo
            FixProcessData(processoId)

            Dim processoInfo As Objects.Processo = Domain.Processo.GetInfo(processoId)
            ' Rejects both a missing process and any Id below 2. Throwing here leads to the Catch,
            ' so the caller just gets an empty string.
            If processoInfo Is Nothing OrElse processoInfo.Id < 2 Then Throw New Exception($"Process not found [{processoId}]!")

            ' The staging folder is named NAME.<ticks>, using the cleaned upper-case process name
            ' and the current tick count, so two exports of the same process do not share a
            ' folder.
            tempZipDirectory = System.IO.Path.Combine(GetExportPath(processoInfo), $"{DrataVia.Library.Text.ClearString(processoInfo.Nome).ToUpper}.{Date.Now.Ticks}")
            System.IO.Directory.CreateDirectory(tempZipDirectory)

            Dim Version = System.Diagnostics.FileVersionInfo.GetVersionInfo([Assembly].GetExecutingAssembly.Location)
            Dim sb As New System.Text.StringBuilder
            sb.AppendLine("<?xml version=""1.0"" encoding=""utf-8""?>")
            sb.AppendFormat("<ProcessExport PRODUCT=""WFWorkflow"" Version=""{0}"" Release=""{1}"">", Version.FileMajorPart, String.Format("{0}.{1}.{2}", Version.FileMajorPart, Version.FileMinorPart, Version.FileBuildPart))
            sb.AppendLine()

            ' ExportaConfig may have modules write files into tempZipDirectory, which is why the
            ' folder is created before this call.
            sb.Append(ExportaConfig(processoInfo, tempZipDirectory))

            sb.AppendLine("</ProcessExport>")

            ' The .wex manifest goes into the staging folder next to the module files, so the
            ' single AddDirectory below packs both.
            System.IO.File.WriteAllText(System.IO.Path.Combine(tempZipDirectory, $"{DrataVia.Library.Text.ClearString(processoInfo.Nome).ToUpper}.wex"), sb.ToString, Encoding.UTF8)

            ' The zip name uses the cleaned upper-case process name without the ticks suffix, so
            ' each export of a process replaces the previous archive at the same path.
            Dim relativeExportFileName As String = $"{IO.Path.Combine(GetRelativeExportPath(processoInfo), DrataVia.Library.Text.ClearString(processoInfo.Nome).ToUpper)}.zip"

            Dim exportFileName As String = $"{System.IO.Path.Combine(GetExportPath(processoInfo), DrataVia.Library.Text.ClearString(processoInfo.Nome).ToUpper)}.zip"
            ' Deleting first means the archive is built only from the staging folder, not on top
            ' of an earlier zip with the same name.
            If System.IO.File.Exists(exportFileName) Then System.IO.File.Delete(exportFileName)

            Using processoZip As New ZipFile(exportFileName, Encoding.UTF8)
                processoZip.UseUnicodeAsNecessary = True
                ' Passing an empty directory-in-archive puts the staged files at the zip root
                ' instead of under the timestamped folder name.
                processoZip.AddDirectory(tempZipDirectory, String.Empty)
                processoZip.Save()
            End Using

            result = relativeExportFileName
        Catch ex As Exception
            Events.Raise(EventTypes.Critical, "WFWorkflow.Export", ex.ToString, EventCodes.Workflow, Nothing)
            result = String.Empty
        Finally
            ' The empty check matters because an exception before the folder name is assigned (for
            ' example, an unknown process) leaves tempZipDirectory empty.
            If Not String.IsNullOrWhiteSpace(tempZipDirectory) AndAlso System.IO.Directory.Exists(tempZipDirectory) Then
                System.IO.Directory.Delete(tempZipDirectory, True)
            End If
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Builds the same ProcessExport XML as ExportaProcesso but returns it as text instead of a
    ''' zip. It does not run FixProcessData and does not catch exceptions, so failures reach the
    ''' caller.
    ''' </summary>
    Public Function ExportarWex(processoId As Int32) As String
        Dim processoInfo As Objects.Processo = Domain.Processo.GetInfo(processoId)
        Dim tempZipDirectory As String = System.IO.Path.Combine(GetExportPath(processoInfo), $"{DrataVia.Library.Text.ClearString(processoInfo.Nome).ToUpper}.{Date.Now.Ticks}")

        Dim Version As System.Diagnostics.FileVersionInfo
        Version = System.Diagnostics.FileVersionInfo.GetVersionInfo([Assembly].GetExecutingAssembly.Location)

        Dim sb As New System.Text.StringBuilder
        sb.AppendLine("<?xml version=""1.0"" encoding=""utf-8""?>")
        sb.AppendFormat("<ProcessExport PRODUCT=""WFWorkflow"" Version=""{0}"" Release=""{1}"">", Version.FileMajorPart, String.Format("{0}.{1}.{2}", Version.FileMajorPart, Version.FileMinorPart, Version.FileBuildPart))
        sb.AppendLine()

        sb.Append(ExportaConfig(processoInfo, tempZipDirectory))
        sb.AppendLine("</ProcessExport>")

        ' Only the XML text is returned, so anything found at the staging path is removed here.
        If Not String.IsNullOrWhiteSpace(tempZipDirectory) AndAlso System.IO.Directory.Exists(tempZipDirectory) Then
            System.IO.Directory.Delete(tempZipDirectory, True)
        End If

        Return sb.ToString
    End Function

    ''' <summary>
    ''' The order of steps matters. Process-level access lists, activities, observers and steps all
    ''' add to relatedItems before RELATED, ROLES and USERS are written from it. An empty section
    ''' still adds a blank line through AppendLine.
    ''' </summary>
    Private Function ExportaConfig(processoInfo As Objects.Processo, tempZipDirectory As String) As String
        Dim sb As New System.Text.StringBuilder
        Dim relatedItems As New List(Of RelatedItemsInfo)

        ' The process object is serialized and its XML declaration is removed by GetInnerXML, so
        ' it can sit as a child of ProcessExport.
        sb.AppendLine(GetInnerXML(ConvertObjectToString(processoInfo)))
        ' Each of the four access-list properties of the process is parsed into group entries in
        ' relatedItems.
        TrataAcesso(processoInfo.Gestores, relatedItems)
        TrataAcesso(processoInfo.SemDetalhe, relatedItems)
        TrataAcesso(processoInfo.SemGPS, relatedItems)
        TrataAcesso(processoInfo.GPSSimplificado, relatedItems)

        sb.AppendLine(ExportaNodes(processoInfo.Id))
        sb.AppendLine(ExportaAtalhos(processoInfo.Id))
        sb.AppendLine(ExportaAtividades(processoInfo, relatedItems, tempZipDirectory))
        sb.AppendLine(ExportaObservadores(processoInfo.Id, relatedItems))
        sb.AppendLine(ExportaEtapas(processoInfo.Id, relatedItems))
        sb.AppendLine(ExportaPontoEntrada(processoInfo.Id))
        sb.AppendLine(ExportaDependencias(processoInfo.Id))
        sb.AppendLine(ExportaEventos(processoInfo.Id))
        sb.AppendLine(ExportaCondensadores(processoInfo.Id))
        sb.AppendLine(ExportaMarcadores(processoInfo.Id))
        sb.AppendLine(ExportaGPSViews(processoInfo.Id))
        sb.AppendLine(ExportaRelated(processoInfo.Id, relatedItems))
        sb.AppendLine(ExportaGrupos(relatedItems))

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Parses the text and returns the first top-level node, skipping a leading XML declaration.
    ''' For example, &lt;?xml version="1.0"?&gt;&lt;Processo .../&gt; gives &lt;Processo .../&gt;.
    ''' Malformed text throws from the InnerXml assignment.
    ''' </summary>
    Private Function GetInnerXML(XMLContent As String) As String
        Dim Xml As New System.Xml.XmlDocument
        Xml.InnerXml = XMLContent

        ' The declaration is recognised only when it starts with version="1.0" (compared in lower
        ' case); any other first node is returned as is.
        If Xml.ChildNodes(0).OuterXml.ToLower.StartsWith("<?xml version=""1.0""") Then
            Return Xml.ChildNodes(1).OuterXml
        Else
            Return Xml.ChildNodes(0).OuterXml
        End If
    End Function

    ''' <summary>
    ''' A null list gives an empty string, but a non-null empty list still gives an empty NODES
    ''' element.
    ''' </summary>
    Private Function ExportaNodes(processoId As Int32) As String
        Dim result As String = Nothing
        Dim nodes As IEnumerable(Of Objects.Node) = Node.List(processoId)

        If Not nodes Is Nothing Then
            ' Each node nests its ports and each port nests its links, so the whole diagram graph
            ' ends up inside this one element.
            result = New XElement("NODES", From n In nodes Select n.ToXElement).ToString
        End If

        If result Is Nothing Then result = String.Empty

        Return result
    End Function

    <Runtime.CompilerServices.Extension()>
    Private Function ToXElement(item As Objects.Node) As XElement
        If item Is Nothing Then Return Nothing

        Return New XElement(
            "NODE",
            New XAttribute("Id", item.Id),
            New XAttribute("Guid", If(String.IsNullOrWhiteSpace(item.Identifier), String.Empty, item.Identifier)),
            New XAttribute("ProcessId", item.ProcessId),
            New XAttribute("ActivityId", item.ActivityId),
            New XAttribute("Title", If(String.IsNullOrWhiteSpace(item.Title), String.Empty, item.Title)),
            New XAttribute("ModuleGuid", If(String.IsNullOrWhiteSpace(item.ModuleGuid), String.Empty, item.ModuleGuid)),
            New XAttribute("X", item.X),
            New XAttribute("Y", item.Y),
            New XAttribute("HideInGps", item.HideInGPS),
            New XAttribute("IsConfigured", item.IsConfigured),
            New XAttribute("HasMarker", item.HasMarker),
            New XAttribute("NodeColor", If(item.NodeColor, String.Empty)),
            New XAttribute("Description", If(String.IsNullOrWhiteSpace(item.Description), String.Empty, item.Description)),
            New XAttribute("Scope", If(String.IsNullOrWhiteSpace(item.Scope), String.Empty, item.Scope)),
            item.Ports.ToXElements)
    End Function

    <Runtime.CompilerServices.Extension()>
    Private Function ToXElements(items As IEnumerable(Of NodePort)) As IEnumerable(Of XElement)
        Dim result As IEnumerable(Of XElement) = Nothing

        If Not items Is Nothing Then
            result = From p In items Select p.ToXElement
        End If

        Return result
    End Function

    <Runtime.CompilerServices.Extension()>
    Private Function ToXElement(item As NodePort) As XElement
        If item Is Nothing Then Return Nothing

        Return New XElement(
            "NODEPORT",
            New XAttribute("Id", item.Id),
            New XAttribute("Guid", If(String.IsNullOrWhiteSpace(item.Identifier), String.Empty, item.Identifier)),
            New XAttribute("NodeId", item.NodeId),
            New XAttribute("Title", If(String.IsNullOrWhiteSpace(item.Title), String.Empty, item.Title)),
            New XAttribute("MaxLinks", item.MaxLinks),
            New XAttribute("IsInputPort", item.IsInputPort),
            New XAttribute("OutputActivityId", item.OutputActivityId),
            item.Links.ToXElements)
    End Function

    <Runtime.CompilerServices.Extension()>
    Private Function ToXElements(items As IEnumerable(Of Objects.NodeLink)) As IEnumerable(Of XElement)
        Dim result As IEnumerable(Of XElement) = Nothing

        If Not items Is Nothing Then
            result = From l In items Select l.ToXElement
        End If

        Return result
    End Function

    <Runtime.CompilerServices.Extension()>
    Private Function ToXElement(item As Objects.NodeLink) As XElement
        If item Is Nothing Then Return Nothing

        Return New XElement(
            "NODELINK",
            New XAttribute("Id", item.Id),
            New XAttribute("Guid", If(String.IsNullOrWhiteSpace(item.Identifier), String.Empty, item.Identifier)),
            New XAttribute("EventId", item.EventId),
            New XAttribute("OriginPortId", item.OriginPortId),
            New XAttribute("DestinationPortId", item.DestinationPortId),
            New XAttribute("Color", If(String.IsNullOrWhiteSpace(item.Color), String.Empty, item.Color)),
            New XAttribute("Title", If(String.IsNullOrWhiteSpace(item.Title), String.Empty, item.Title)))
    End Function

    Private Function ExportaPrioridades(processoId As Int32) As String
        Dim prioridades As IEnumerable(Of Objects.Prioridade) = Prioridade.List()
        If prioridades.Count = 0 Then Return String.Empty

        Dim sb As New System.Text.StringBuilder
        For Each prioridadeInfo As Objects.Prioridade In prioridades
            sb.AppendLine(GetInnerXML(ConvertObjectToString(prioridadeInfo)))
        Next
        Return sb.ToString
    End Function

    Private Function ExportaAtalhos(processoId As Int32) As String
        ' Each parent shortcut is written directly before its children, so the output keeps every
        ' child grouped after its parent.
        Dim atalhos As IEnumerable(Of Objects.Atalho) = Atalho.ListParents(processoId)
        If atalhos.Count = 0 Then Return ""

        Dim sb As New System.Text.StringBuilder

        For Each wfl_Atalho As Objects.Atalho In atalhos
            sb.AppendLine(GetInnerXML(ConvertObjectToString(wfl_Atalho)))
            Dim acessos As IEnumerable(Of Objects.Atalho) = Atalho.ListChildren(wfl_Atalho.Id)
            For Each acesso As Objects.Atalho In acessos
                sb.AppendLine(GetInnerXML(ConvertObjectToString(acesso)))
            Next
        Next
        Return sb.ToString

    End Function

    Private Function ExportaEventos(processoId As Int32) As String
        ' Lists the process's events with the other filter arguments left at 0 or Nothing, and
        ' serializes each one as a separate element.
        Dim eventos As IEnumerable(Of Objects.Evento) = Evento.List(processoId, 0, Nothing, 0, Nothing)
        If eventos.Count = 0 Then Return ""

        Dim sb As New System.Text.StringBuilder

        For Each eventoInfo As Objects.Evento In eventos
            sb.AppendLine(GetInnerXML(ConvertObjectToString(eventoInfo)))
        Next

        Return sb.ToString
    End Function

    Private Function ExportaPontoEntrada(processoId As Int32) As String
        Dim pontos As IEnumerable(Of Objects.PontoEntrada) = PontoEntrada.List(processoId, 0)
        If pontos.Count = 0 Then Return ""

        Dim sb As New System.Text.StringBuilder

        For Each pontoInfo As Objects.PontoEntrada In pontos
            sb.AppendLine(GetInnerXML(ConvertObjectToString(pontoInfo)))
        Next

        Return sb.ToString
    End Function

    Private Function ExportaDependencias(processoId As Int32) As String
        ' Dependencies are listed for the process with the other filters set to -1, empty or
        ' Nothing, and each is serialized in turn.
        Dim atalhos As IEnumerable(Of ProcessoDependencias) = Dependencias.List(processoId, -1, -1, "", -1, Nothing)
        If atalhos.Count = 0 Then Return ""

        Dim sb As New System.Text.StringBuilder

        For Each wflProcDep As ProcessoDependencias In atalhos
            sb.AppendLine(GetInnerXML(ConvertObjectToString(wflProcDep)))
        Next

        Return sb.ToString

    End Function

    ''' <summary>
    ''' Besides writing each observer, adds the groups in its access list to relatedItems so they
    ''' appear in the RELATED and ROLES/USERS sections.
    ''' </summary>
    Private Function ExportaObservadores(processoId As Int32, ByRef relatedItems As List(Of RelatedItemsInfo)) As String
        Dim observadores As IEnumerable(Of Objects.Observador) = Domain.Observador.List(processoId)
        If observadores.Count = 0 Then Return ""

        Dim sb As New System.Text.StringBuilder

        For Each observadorInfo As Objects.Observador In observadores
            sb.AppendLine(GetInnerXML(ConvertObjectToString(observadorInfo)))

            'trata acesso
            If Not String.IsNullOrWhiteSpace(observadorInfo.ListaAcesso) Then
                TrataAcesso(observadorInfo.ListaAcesso, relatedItems)
            End If
        Next

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Each step is followed by its work-day calendar, if one exists, and by the email
    ''' configuration of every deadline whose action is Email.
    ''' </summary>
    Private Function ExportaEtapas(processoId As Int32, ByRef relatedItems As List(Of RelatedItemsInfo)) As String
        Dim etapaProps As New List(Of String)
        etapaProps.Add("Prazos(0).Nome")
        etapaProps.Add("Decisoes(0).Nome")

        ' The two property paths in etapaProps are passed to the list call along with the process
        ' id.
        Dim etapas As IEnumerable(Of DrataVia.WFWorkflow.Objects.EtapaProcesso) = EtapaProcesso.List(processoId, etapaProps)

        Dim sb As New System.Text.StringBuilder
        For Each etapa As Objects.EtapaProcesso In etapas
            sb.AppendLine(GetInnerXML(ConvertObjectToString(etapa)))

            'trata acessos
            If etapa.GrpDelegavel > 0 Then TrataAcesso(CStr(etapa.GrpDelegavel), relatedItems)
            If etapa.PerfilRestricao > 0 Then TrataAcesso("p" & CStr(etapa.PerfilRestricao), relatedItems)
            TrataAcesso(etapa.Acesso, relatedItems)
            TrataAcesso(etapa.Gestores, relatedItems)

            Dim jornada As DrataVia.WFWorkflow.Objects.Workdays = WorkDays.GetInfobyEtapa(etapa.Id)
            ' A calendar that comes back with Id 0 is treated as none and not written.
            If Not jornada Is Nothing AndAlso jornada.Id > 0 Then
                sb.AppendLine(GetInnerXML(ConvertObjectToString(jornada)))
            End If

            'prazos
            If Not etapa.Prazos Is Nothing Then
                For Each prazo In etapa.Prazos
                    If prazo.Acao = Constantes.TipoAcao.Email Then
                        ' The email configuration is fetched with the deadline's own Id.
                        Dim emailInfo As Objects.Email = Domain.Email.GetInfo(prazo.Id)
                        sb.AppendLine(GetInnerXML(ConvertObjectToString(emailInfo)))
                    End If
                Next
            End If

        Next

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Works in two passes. The first writes every activity's XML; the second asks each activity's
    ''' module for its configuration, related items and files. Errors in the second pass are logged
    ''' per activity and skipped, while errors in the first pass propagate to the caller.
    ''' </summary>
    Private Function ExportaAtividades(processoInfo As Objects.Processo, ByRef relatedItems As List(Of RelatedItemsInfo), tempZipDirectory As String) As String
        'saidas
        Dim atividadesProp As New List(Of String)
        atividadesProp.Add("Saidas(0).Titulo")
        Dim atividades As IEnumerable(Of Objects.Atividade) = Domain.Atividade.List(processoInfo.Id, "", "", atividadesProp)

        Dim sb As New System.Text.StringBuilder
        If Not atividades Is Nothing Then
            'inclui primeiramente as tarefas sem configuração ou com configuração modularizada para poder identificar os itens relacionados adicionais
            For Each atividadeInfo As Objects.Atividade In atividades
                Dim moduloInfo As Objects.Modulo = Domain.Modulo.GetInfo(atividadeInfo.ModuloId)
                atividadeInfo.ModuloGUID = moduloInfo.Guid 'forçar a recuperação do GUID para a exportação já que após a mudança para portal o atributo módulo no nodo de atividade é descontinuado
                sb.AppendLine(GetInnerXML(ConvertObjectToString(atividadeInfo)))
            Next

            'as tarefas legadas são importadas
            For Each atividadeInfo As Objects.Atividade In atividades
                Try
                    Dim moduloInfo As Objects.Modulo = Domain.Modulo.GetInfo(atividadeInfo.ModuloId)

                    ' When a registered workflow module matches the module Guid, it exports its
                    ' own files and no MODULECONFIG element is written for that activity.
                    Dim mdlWorkflow As BaseWorkflowModule = LorvavexWorkflowModules.GetWorkflowModule(moduloInfo.Guid)

                    'tenta instanciar o modulo pelo reflex
                    If Not mdlWorkflow Is Nothing Then
                        mdlWorkflow.ExportFiles(atividadeInfo, tempZipDirectory)
                    Else
                        'Verifica se é módulo portal ou web
                        If Not String.IsNullOrWhiteSpace(moduloInfo.ASCXFile) Then
                            ' A new Page is created only to call LoadControl on the module's ASCX
                            ' file under the configured modules path plus "WFWorkflow/Modules/".
                            Dim p As New Page
                            Dim Module_ As UserControl = p.LoadControl(ValdaRex.Management.Settings.AppSettings.Paths.Modules & "WFWorkflow/Modules/" & moduloInfo.ASCXFile)

                            Dim mdl As IWFLModule
                            ' The interface is found by name, and the assignment to mdl that
                            ' follows is an implicit conversion from UserControl.
                            If Not Module_.GetType().GetInterface("IWFLModule") Is Nothing Then
                                mdl = Module_
                                'monta a config
                                Dim moduleXml As String = mdl.RecuperaConfig(atividadeInfo.Id)
                                If Not String.IsNullOrWhiteSpace(moduleXml) Then
                                    ' MODULECONFIG records the module Guid, the ASCX name and the
                                    ' activity id. Config text that starts with "<" goes through
                                    ' GetInnerXML to drop any declaration; any other text is
                                    ' inserted verbatim.
                                    sb.AppendFormat("<MODULECONFIG GUID=""{0}"" NAME=""{1}"" ATIVIDADEID=""{2}"">", moduloInfo.Guid, moduloInfo.ASCXFile, atividadeInfo.Id) : sb.AppendLine()
                                    If moduleXml.StartsWith("<") Then sb.AppendLine(GetInnerXML(moduleXml)) Else sb.AppendLine(moduleXml)
                                    sb.AppendLine("</MODULECONFIG>")
                                End If

                                'trata itens relacionados
                                TrataItems(processoInfo.Id, mdl.RelatedItems(atividadeInfo.Id), relatedItems)
                            End If

                            'verifica se o modulo faz import/export
                            Dim portMode As IActivityImport = TryCast(Module_, IActivityImport)
                            If Not portMode Is Nothing Then
                                portMode.ExportFiles(processoInfo, atividadeInfo.Id, tempZipDirectory)
                            End If
                        End If
                    End If

                Catch ex As Exception
                    ' The failure is logged as an Error naming the activity, and the loop moves on
                    ' to the next activity.
                    Events.Raise(EventTypes.Error, "WFWorkflow.Export.Activity", $"Error Exporting {atividadeInfo.Nome} [{atividadeInfo.Id}]:{vbCrLf}{ex}", EventCodes.Workflow, Nothing)
                End Try
            Next
        End If

        Return sb.ToString
    End Function

    Private Function ExportaCondensadores(processoId As Int32) As String
        'condensadores
        Dim condensadores As IEnumerable(Of Objects.EtapaCondensador) = EtapaCondensador.ListAll(processoId)
        ' An empty list gives an empty string rather than an empty CONDENSADORES element, unlike
        ' ExportaNodes.
        If condensadores.Count = 0 Then Return String.Empty

        Dim result As String = New XElement(
                                    "CONDENSADORES",
                                    From n In condensadores Select n.ToXElement).ToString

        Return result
    End Function

    <Runtime.CompilerServices.Extension()>
    Private Function ToXElement(item As Objects.EtapaCondensador) As XElement

        Return New XElement(
                "CONDENSADOR",
                New XAttribute("Id", item.Id),
                New XAttribute("NodeId", item.Condensador.Id),
                New XAttribute("NodeGuid", item.Condensador.Identifier),
                New XAttribute("EtapaId", item.Etapa.Id))
    End Function

    Private Function ExportaMarcadores(processoId As Int32) As String
        'marcadores
        Dim itens As IEnumerable(Of Objects.Marker) = Marker.List(processoId)
        If itens.Count = 0 Then Return String.Empty

        Dim result As String = New XElement(
                                    "MARCADORES",
                                    From n In itens Select n.ToXElement).ToString

        Return result
    End Function

    <Runtime.CompilerServices.Extension()>
    Private Function ToXElement(item As Objects.Marker) As XElement

        Return New XElement(
                "MARCADOR",
                New XAttribute("Id", item.Id),
                New XAttribute("NodeId", item.NodeId),
                New XAttribute("Componente", CType(item.Componente, Int32)),
                New XAttribute("Identifier", item.Identifier),
                New XAttribute("IdComponente", item.IdComponente),
                New XAttribute("Nome", item.Nome),
                New XAttribute("Valor", item.Valor))
    End Function

    ''' <summary>
    ''' Entries with a blank name or value are dropped. For example, an item containing "%%" that
    ''' TrataItems added with the Nothing name from GetRoleName is filtered out here.
    ''' </summary>
    Private Function ExportaRelated(processoId As Int32, ByRef relatedItems As List(Of RelatedItemsInfo)) As String
        If relatedItems.Count = 0 Then Return String.Empty

        Dim result As String = New XElement(
                                    "RELATED",
                                    From n In relatedItems Where Not String.IsNullOrWhiteSpace(n.ItemName) AndAlso Not String.IsNullOrWhiteSpace(n.ItemValue) Select n.ToXElement).ToString

        Return result
    End Function

    ''' <summary>
    ''' Each view's Configuration is added as text content, so it is escaped inside View rather than
    ''' nested as XML; a null Configuration becomes empty text.
    ''' </summary>
    Private Function ExportaGPSViews(id As Int32) As String
        Dim views As IEnumerable(Of Objects.ProcessGPSView) = ProcessGPSView.List(id)

        If Not views.Any Then Return String.Empty

        Dim result As String = New XElement(
                                    "GPS",
                                    From item In views
                                    Select New XElement("View",
                                                        New XAttribute("Identifier", item.Identifier),
                                                        New XAttribute("Name", item.Name),
                                                        New XAttribute("Access", item.AccessList),
                                                        New XAttribute("Provider", item.ProviderIdentifier),
                                                        New XAttribute("Priority", item.Priority),
                                                        If(item.Configuration Is Nothing, String.Empty, item.Configuration)
                                                        )
                                    ).ToString

        Return result
    End Function

    <Runtime.CompilerServices.Extension()>
    Private Function ToXElement(item As RelatedItemsInfo) As XElement

        Return New XElement(
                "ITEM",
                New XAttribute("TypeStr", item.ItemType.ToString.Substring(item.ItemType.ToString.LastIndexOf(".") + 1)),
                New XAttribute("Name", item.ItemName),
                New XAttribute("Value", item.ItemValue),
                New XAttribute("Type", CStr(item.ItemType)))
    End Function

    ''' <summary>
    ''' Writes ROLES for numeric group entries and USERS for entries starting with "u". Values are
    ''' de-duplicated with Distinct, and ids not found are logged as ObjectNotFound and left out.
    ''' Entries starting with "p" appear in neither section.
    ''' </summary>
    Private Function ExportaGrupos(relatedItems As List(Of RelatedItemsInfo)) As String
        Dim sb As New System.Text.StringBuilder

        'recupera os grupos de delegações relacionados
        Dim groups As New List(Of DrataVia.Objects.Interfaces.IRole)
        ' IsNumeric keeps only bare ids, which excludes prefixed and "%%" values. A value of 0 is
        ' skipped before any lookup.
        For Each i As Int32 In (From r In relatedItems Where r.ItemType = TipoMapeamento.Grupo AndAlso IsNumeric(r.ItemValue) Select CType(r.ItemValue, Int32)).Distinct
            If i <> 0 Then
                Dim group As DrataVia.Objects.Interfaces.IRole = RoleManager.RoleManagement.GetRole(i)
                If Not group Is Nothing AndAlso group.Id <> 0 Then
                    groups.Add(group)
                Else
                    Events.Raise(EventTypes.Error, "Process Export", $"The role {i} was not found!Cannot be exported!", EventCodes.ObjectNotFound, Nothing)
                End If
            End If
        Next
        If Not groups Is Nothing AndAlso groups.Any Then
            Dim result As New XElement(
                                    "ROLES",
                                    From n In groups Select n.ToXElement)
            sb.Append(result.ToString)
        End If

        'recupera os usuários relacionados
        Dim users As New List(Of DrataVia.Objects.Interfaces.IUserInfo)
        ' The text after "u" becomes the id; for example "u15" becomes 15 and is looked up with
        ' GetUser("15", False).
        For Each i As Int32 In (From r In relatedItems Where r.ItemType = TipoMapeamento.Grupo AndAlso r.ItemValue.StartsWith("u") Select CType(r.ItemValue.Substring(1), Int32)).Distinct
            If i <> 0 Then
                Dim user As DrataVia.Objects.User = UserManager.GetUser(i.ToString, False)
                If Not user Is Nothing AndAlso user.Id <> 0 Then
                    users.Add(user)
                Else
                    Events.Raise(EventTypes.Error, "Process Export", $"The user {i} was not found!Cannot be exported!", EventCodes.ObjectNotFound, Nothing)
                End If
            End If
        Next
        If Not users Is Nothing AndAlso users.Any Then
            ' The line break separates ROLES from USERS only when both sections are written.
            If sb.Length > 0 Then sb.AppendLine()
            Dim result As New XElement(
                                    "USERS",
                                    From n In users Select n.ToXElement)
            sb.Append(result.ToString)
        End If


        Return sb.ToString
    End Function

    <Runtime.CompilerServices.Extension()>
    Private Function ToXElement(item As DrataVia.Objects.Interfaces.IRole) As XElement

        Return New XElement(
                "ITEM",
                New XAttribute("Id", item.Id),
                New XAttribute("Guid", item.Guid),
                New XAttribute("Name", item.Name),
                New XAttribute("Owner", item.Owner),
                New XAttribute("WinRole", item.WinRole))
    End Function

    <Runtime.CompilerServices.Extension()>
    Private Function ToXElement(item As DrataVia.Objects.Interfaces.IUserInfo) As XElement

        Return New XElement(
                "ITEM",
                New XAttribute("Id", item.Id),
                New XAttribute("Guid", item.Guid),
                New XAttribute("FullName", item.FullName),
                New XAttribute("Owner", item.Owner),
                New XAttribute("Email", item.Email),
                New XAttribute("Login", item.Login))
    End Function

#Region "Constroi conjunto de itens relacionados"

    ''' <summary>
    ''' Splits an access string on ";", so "12;u5;;p3" yields "12", "u5", "" and "p3", and the empty
    ''' part is skipped. Each new value is added as a Grupo entry named by GetRoleName; values whose
    ''' name resolves blank, such as those containing "%%", are not added. Duplicate checks use
    ''' List.Contains and so depend on RelatedItemsInfo equality.
    ''' </summary>
    Private Sub TrataAcesso(listaAcesso As String, ByRef relatedItems As List(Of RelatedItemsInfo))
        If String.IsNullOrWhiteSpace(listaAcesso) Then Exit Sub

        ' Because the list is passed ByRef, a null list is replaced with a new one for the caller.
        If relatedItems Is Nothing Then relatedItems = New List(Of RelatedItemsInfo)

        'monta a string de acesso, podendo ter ; separando lista de acesso
        Dim acList As New List(Of String)
        If listaAcesso.Contains(";") Then
            acList.AddRange(listaAcesso.Split(";"c))
        Else
            acList.Add(listaAcesso)
        End If

        'limpa a lista de acesso e essa mesma lista já separando os itens para processar outras informações nessa function
        For x = 0 To acList.Count - 1
            If Not String.IsNullOrWhiteSpace(acList(x)) Then

                'transforma em usuário inexistente
                If String.IsNullOrWhiteSpace(acList(x)) OrElse acList(x).Trim.ToLower = "u0" OrElse acList(x).Trim.ToLower = "0" OrElse acList(x).Trim.ToLower = "p0" Then
                    'não há usuário foi definido, torna acesso negado para todos
                    acList(x) = "-1"
                End If

                Dim ri As New RelatedItemsInfo(TipoMapeamento.Grupo, acList(x))
                If Not relatedItems.Contains(ri) Then
                    ri.ItemName = GetRoleName(acList(x))
                    If Not String.IsNullOrWhiteSpace(ri.ItemName) Then relatedItems.Add(ri)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Unlike TrataAcesso, items are added even when their name resolves blank. Types other than
    ''' entry point and group keep whatever name the module supplied. Group values have ";" removed
    ''' before lookup, so "u5;" is resolved as "u5".
    ''' </summary>
    Private Sub TrataItems(processoId As Int32, addItems As IEnumerable(Of RelatedItemsInfo), ByRef relatedItems As List(Of RelatedItemsInfo))
        If addItems Is Nothing OrElse addItems.Count = 0 Then Exit Sub

        For Each ri As RelatedItemsInfo In addItems
            If Not relatedItems.Contains(ri) Then
                Select Case ri.ItemType
                    Case TipoMapeamento.PontoEntrada
                        ri.ItemName = GetPontoEntradaName(ri.ItemValue)
                    Case TipoMapeamento.Grupo
                        ri.ItemName = GetRoleName(ri.ItemValue.Replace(";", String.Empty))
                End Select

                relatedItems.Add(ri)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Resolves an access value to a display name: "u" means a user's full name, "p" means a
    ''' profile name, and a plain number means a role name. Missing objects fall back to "User_5",
    ''' "Profile_3" or "Role_12". A value containing "%%" gives Nothing, any other value gives an
    ''' empty string, and a non-numeric remainder makes CInt throw.
    ''' </summary>
    Private Function GetRoleName(roleId As String) As String
        'some dynamic stuff from workflow e.g. %%ASSINADOR%% is resolved by process
        If roleId.Contains("%%") Then Return Nothing

        If roleId.StartsWith("u") Then
            Dim user As DrataVia.Objects.Interfaces.IUserInfo = AdvancedManagement.UserInfoManager.GetUser(CInt(roleId.Replace("u", "")))
            If Not user Is Nothing AndAlso user.Id <> 0 Then
                Return user.FullName
            Else
                Return "User_" & roleId.Replace("u", "")
            End If
        ElseIf roleId.StartsWith("p") Then
            Dim profile As DrataVia.Objects.Interfaces.IRoleGroup = RoleManager.RoleGroupManagement.GetRoleGroup(CInt(roleId.Replace("p", "")))
            If Not profile Is Nothing AndAlso profile.Id <> 0 Then
                Return profile.Name
            Else
                Return "Profile_" & roleId.Replace("p", "")
            End If
        ElseIf IsNumeric(roleId) Then
            Dim role As DrataVia.Objects.Interfaces.IRole = RoleManager.RoleManagement.GetRole(CInt(roleId))
            If Not role Is Nothing AndAlso role.Id <> 0 Then
                Return role.Name
            Else
                Return "Role_" & roleId
            End If
        Else
            Return String.Empty
        End If
    End Function

    Private Function GetPontoEntradaName(identifier As String) As String
        ' The identifier must contain a ";". Part 1 is passed first and part 0 second, and a value
        ' without a second part throws when indexing the Split result.
        Dim peInfo As Objects.PontoEntrada = PontoEntrada.GetInfobyGuid(identifier.Split(";"c)(1), identifier.Split(";"c)(0))
        Dim procObj As Objects.Processo = Processo.GetInfo(peInfo.ProcessoId)

        ' The result has the form ProcessName::EntryPointName, using the process that owns the
        ' entry point.
        Return $"{procObj.Nome}::{peInfo.Nome}"
    End Function

#End Region

    ''' <summary>
    ''' Processamento do cache de Acessos de Processo
    ''' </summary>
    Friend Sub FixProcessData(processId As Int32)
        ' ExportaProcesso calls this before reading the process; it runs wpr_FixProcessData with
        ' the process id on the "WFWorkflow" connection and returns nothing.
        Dim dacmd As New DrataVia.DataAccess.Controls.DACommand
        dacmd.CommandText = "wpr_FixProcessData"
        dacmd.CommandType = CommandType.StoredProcedure
        dacmd.Parameters.Add(New DAParameter("@IN_PROCESSID", DATypes.DAInteger))
        dacmd.Parameters("@IN_PROCESSID").Value = processId
        DrataVia.DataAccess.DAContext.ExecuteNonQuery("WFWorkflow", dacmd, "")
    End Sub

#End Region


End Module
