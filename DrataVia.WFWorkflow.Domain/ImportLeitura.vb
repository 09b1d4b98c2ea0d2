' Turns an import file into parsed workflow objects and into ImportExecution entries. GetImportXML
' yields one XmlDocument, and every Parse function reads a different child list of its root
' element from it. Any parse failure is logged as an ImportParse event and surfaces as
' FileXMLException("imperrcontent"), so callers see one message key whatever went wrong. Each
' ToImportExecution overload produces an Insert entry sourced from the file, keyed by an
' identifier and a name. IsSameItem is the matching rule used to pair entries with existing items.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Xml
Imports DrataVia.Monitoring
Imports DrataVia.WFWorkflow.Objects.Execucao.Export

''' <summary>
''' Leitura do arquivo de importação (o zip de Export.ExportaProcesso, com o .wex na raiz) e
''' preparação das operações: cada item lido vira um ImportExecution de inclusão, e numa
''' atualização UpdateOperations casa os itens com os do processo existente.
''' </summary>
Partial Public Module Import

#Region "Arquivo de importação"

    ''' <summary>
    ''' A zip is searched for its .wex entry; any other file is read as the XML itself.
    ''' </summary>
    Private Function GetImportXML(fileName As String) As XmlDocument
        Dim xmlDoc As New XmlDocument
        Try
            If Ionic.Zip.ZipFile.IsZipFile(fileName) Then
                Using zip = Ionic.Zip.ZipFile.Read(fileName)
                    ' The entry name includes any folder path, so a .wex file inside a subfolder
                    ' is also found, and the extension check ignores case. Only the first match is
                    ' used.
                    Dim entry = zip.Entries.FirstOrDefault(Function(e) e.FileName.EndsWith(".wex", StringComparison.InvariantCultureIgnoreCase))
                    If entry Is Nothing Then Throw New FileXMLException("imperrcontent")
                    ' The entry is read straight from the archive into the document, so nothing is
                    ' extracted to disk here.
                    Using reader = entry.OpenReader()
                        xmlDoc.Load(reader)
                    End Using
                End Using
            Else
                xmlDoc.Load(fileName)
            End If
        Catch ex As FileXMLException
            Throw
        Catch ex As Exception
            ' Any other error is logged with the file name and the full exception text. That text
            ' survives only in the event, because the exception thrown next carries just the
            ' generic key.
            Events.Raise(EventTypes.Error, "Process Import", $"Error reading import file {fileName}:{vbCrLf}{ex}", EventCodes.ImportParse, Nothing)
            Throw New FileXMLException("imperrcontent")
        End Try
        Return xmlDoc
    End Function

    ''' <summary>
    ''' The folder the archive is extracted to: beside the file, named as the file without its
    ''' extension, so a run on the same file reuses it.
    ''' </summary>
    Private Function GetImportFolderPath(fileName As String) As String
        ' For example, "C:\imp\proc.zip" gives "C:\imp\proc".
        Return Path.Combine(Path.GetDirectoryName(fileName), Path.GetFileNameWithoutExtension(fileName))
    End Function

#End Region

#Region "XML Parsing: Process, Activities, Links, Nodes, GPS"

    Private Function GetRootNodes(processData As XmlDocument, name As String) As IEnumerable(Of XmlNode)
        ' Only the children of the document's second node are searched, and that node is the root
        ' element when an XML declaration comes first. Names are compared ignoring case, so
        ' "Processo" and "PROCESSO" both match.
        Return processData.ChildNodes(1).ChildNodes.Cast(Of XmlNode)().Where(Function(node) node.Name.Equals(name, StringComparison.InvariantCultureIgnoreCase))
    End Function

    Private Function ParseProcess(processData As XmlDocument) As Objects.Processo
        Try
            Dim node = GetRootNodes(processData, "PROCESSO").FirstOrDefault
            ' A file without a PROCESSO element fails with the same generic key as unreadable
            ' content.
            If node Is Nothing Then Throw New FileXMLException("imperrcontent")
            Return CType(Library.Objects.GetObjectFromString(GetType(Objects.Processo), node.OuterXml), Objects.Processo)
        Catch ex As FileXMLException
            Throw
        Catch ex As Exception
            Events.Raise(EventTypes.Error, "Process Import", "Error Reading Process Information:" & vbCrLf & ex.ToString(), EventCodes.ImportParse, Nothing)
            Throw New FileXMLException("imperrcontent")
        End Try
    End Function

    Private Function ParseActivities(processData As XmlDocument) As IEnumerable(Of Objects.Atividade)
        Try
            Return GetArray(Of Objects.Atividade)(GetRootNodes(processData, "ATIVIDADE").Select(Function(node) ToActivity(node)))
        Catch ex As Exception
            Events.Raise(EventTypes.Error, "Process Import", "Error Reading Activities Information:" & vbCrLf & ex.ToString(), EventCodes.ImportParse, Nothing)
            Throw New FileXMLException("imperrcontent")
        End Try
    End Function

    Private Function ParseLinks(processData As XmlDocument) As IEnumerable(Of Objects.Atalho)
        Try
            ' Each ATALHO element is deserialized whole from its outer XML, as the process is.
            Return GetArray(Of Objects.Atalho)(GetRootNodes(processData, "ATALHO").Select(Function(node) CType(Library.Objects.GetObjectFromString(GetType(Objects.Atalho), node.OuterXml), Objects.Atalho)))
        Catch ex As Exception
            Events.Raise(EventTypes.Error, "Process Import", "Error Reading Links Information:" & vbCrLf & ex.ToString(), EventCodes.ImportParse, Nothing)
            Throw New FileXMLException("imperrcontent")
        End Try
    End Function

    ''' <summary>
    ''' The NODES element of Export: NODE, its NODEPORT children and their NODELINK children,
    ''' all as attributes.
    ''' </summary>
    Private Function ParseNodes(processData As XmlDocument) As IEnumerable(Of Objects.Node)
        Try
            ' Element matches only a direct child of the root and is case-sensitive, unlike
            ' GetRootNodes. A lower-case "nodes" element is therefore not found.
            Dim sourceElement As XElement = XElement.Parse(processData.OuterXml).Element("NODES")
            ' A file without NODES yields Nothing rather than an empty sequence.
            If sourceElement Is Nothing Then Return Nothing
            ' Ports and their links are built as arrays nested in each node. NODEPORT and NODELINK
            ' are matched by exact name, while their attributes go through the tolerant Read
            ' helpers. For example, a NODE without an X attribute gets X = 0.
            Return GetArray(Of Objects.Node)(
                From n In sourceElement.Elements("NODE")
                Select New Objects.Node With {
                    .Id = ReadInteger(n, "Id"),
                    .Identifier = ReadString(n, "Guid"),
                    .ProcessId = ReadInteger(n, "ProcessId"),
                    .ActivityId = ReadInteger(n, "ActivityId"),
                    .Title = ReadString(n, "Title"),
                    .ModuleGuid = ReadString(n, "ModuleGuid"),
                    .X = ReadInteger(n, "X"),
                    .Y = ReadInteger(n, "Y"),
                    .HideInGPS = ReadBoolean(n, "HideInGps"),
                    .IsConfigured = ReadBoolean(n, "IsConfigured"),
                    .HasMarker = ReadBoolean(n, "HasMarker"),
                    .NodeColor = ReadString(n, "NodeColor"),
                    .Description = ReadString(n, "Description"),
                    .Scope = ReadString(n, "Scope"),
                    .Ports = (From p In n.Elements("NODEPORT")
                              Select New NodePort With {
                                  .Id = ReadInteger(p, "Id"),
                                  .Identifier = ReadString(p, "Guid"),
                                  .NodeId = ReadInteger(p, "NodeId"),
                                  .Title = ReadString(p, "Title"),
                                  .MaxLinks = ReadInteger(p, "MaxLinks"),
                                  .IsInputPort = ReadBoolean(p, "IsInputPort"),
                                  .OutputActivityId = ReadInteger(p, "OutputActivityId"),
                                  .Links = (From l In p.Elements("NODELINK")
                                            Select New Objects.NodeLink With {
                                                .Id = ReadInteger(l, "Id"),
                                                .Identifier = ReadString(l, "Guid"),
                                                .EventId = ReadInteger(l, "EventId"),
                                                .OriginPortId = ReadInteger(l, "OriginPortId"),
                                                .DestinationPortId = ReadInteger(l, "DestinationPortId"),
                                                .Color = ReadString(l, "Color"),
                                                .Title = ReadString(l, "Title")}).ToArray}).ToArray})
        Catch ex As Exception
            Events.Raise(EventTypes.Error, "Process Import", "Error Reading Nodes Information:" & vbCrLf & ex.ToString(), EventCodes.ImportParse, Nothing)
            Throw New FileXMLException("imperrcontent")
        End Try
    End Function

    ''' <summary>
    ''' The GPS element of Export: one View per GPS view, its configuration as the element text.
    ''' </summary>
    Private Function ParseGPS(processData As XmlDocument) As IEnumerable(Of GPSViewInfo)
        Try
            ' Like NODES, the GPS element is found only as a direct child of the root, with exact
            ' case.
            Dim sourceElement As XElement = XElement.Parse(processData.OuterXml).Element("GPS")
            If sourceElement Is Nothing Then Return Nothing
            Return GetArray(Of GPSViewInfo)(
                From v In sourceElement.Elements("View")
                Select New GPSViewInfo With {
                    .Identifier = ReadString(v, "Identifier"),
                    .Name = ReadString(v, "Name"),
                    .Access = ReadString(v, "Access"),
                    .Provider = ReadString(v, "Provider"),
                    .Priority = ReadInteger(v, "Priority"),
                    .Config = v.Value})
        Catch ex As Exception
            Events.Raise(EventTypes.Error, "Process Import", "Error Reading GPS Information:" & vbCrLf & ex.ToString(), EventCodes.ImportParse, Nothing)
            Throw New FileXMLException("imperrcontent")
        End Try
    End Function

    ''' <summary>
    ''' Attribute of that name, ignoring case (Export writes these lists as attributes); empty,
    ''' 0 or False when missing.
    ''' </summary>
    Private Function ReadString(ByVal item As XElement, ByVal name As String) As String
        ' Only the local name is compared, so a namespace prefix is ignored, and "guid" finds an
        ' attribute named Guid. If several attributes match, the first one wins.
        Dim attr = item.Attributes.FirstOrDefault(Function(a) a.Name.LocalName.Equals(name, StringComparison.InvariantCultureIgnoreCase))
        Return If(attr Is Nothing, String.Empty, attr.Value)
    End Function

    Private Function ReadInteger(ByVal item As XElement, ByVal name As String) As Integer
        Dim value As Integer = 0
        ' A failed parse leaves 0. For example, "12.5", "abc" or a missing attribute all give 0.
        Integer.TryParse(ReadString(item, name), value)
        Return value
    End Function

    Private Function ReadBoolean(ByVal item As XElement, ByVal name As String) As Boolean
        Dim value As Boolean = False
        ' Parsing accepts "true" or "False" in any case. "1", "yes" or a missing attribute give
        ' False.
        Boolean.TryParse(ReadString(item, name), value)
        Return value
    End Function

#End Region

#Region "Operações"

    ''' <summary>
    ''' Matches the imported items with those of the existing process (Update with MappedId) and
    ''' adds the process's own items that the file lacks (Insert from the database).
    ''' </summary>
    Private Sub UpdateOperations(processId As Integer, ByRef operations As List(Of ImportExecution))
        ' All ten steps work on the same list, one after another in this fixed order.
        UpdateActivities(processId, operations)
        UpdateSteps(processId, operations)
        UpdateEvents(processId, operations)
        UpdateLinks(processId, operations)
        UpdateEntryPoints(processId, operations)
        UpdateDependencies(processId, operations)
        UpdateModuleConfigs(processId, operations)
        UpdateCondensers(processId, operations)
        UpdateMarkers(processId, operations)
        UpdateGPS(processId, operations)
    End Sub

    ''' <summary>
    ''' Same item when the identifiers match; an operation without identifier (older exports)
    ''' matches by name.
    ''' </summary>
    Private Function OpExistsIn(op As ImportExecution, item As Objects.Atividade) As Boolean
        Return IsSameItem(op, item.Identifier, item.Nome)
    End Function

    Private Function OpExistsIn(op As ImportExecution, item As Objects.EtapaProcesso) As Boolean
        Return IsSameItem(op, item.Identifier, item.Nome)
    End Function

    Private Function OpExistsIn(op As ImportExecution, item As ImportExecution) As Boolean
        Return IsSameItem(op, item.Identifier, item.Name)
    End Function

    Private Function IsSameItem(op As ImportExecution, identifier As String, name As String) As Boolean
        ' A non-blank identifier decides alone. "A1" matches an item "a1" even when the names
        ' differ, and "A1" never matches "B2" even when the names are equal.
        If Not String.IsNullOrWhiteSpace(op.Identifier) Then Return op.Identifier.Equals(identifier, StringComparison.InvariantCultureIgnoreCase)
        ' An operation whose identifier and name are both blank matches no item.
        Return Not String.IsNullOrWhiteSpace(op.Name) AndAlso op.Name.Equals(name, StringComparison.InvariantCultureIgnoreCase)
    End Function

    Private Function NewExecution(type As ImportComponent, id As Integer, identifier As String, name As String) As ImportExecution
        ' Every conversion starts as an Insert from the import file.
        Return New ImportExecution With {.Type = type, .Operation = OperationType.Insert, .Source = SourceType.ImportFile, .Id = id, .Identifier = identifier, .Name = name}
    End Function

    <Extension()>
    Private Function ToImportExecution(item As Objects.Atividade) As ImportExecution
        Return NewExecution(ImportComponent.Activity, item.Id, item.Identifier, item.Nome)
    End Function

    <Extension()>
    Private Function ToImportExecution(item As Objects.EtapaProcesso) As ImportExecution
        Return NewExecution(ImportComponent.StepInfo, item.Id, item.Identifier, item.Nome)
    End Function

    <Extension()>
    Private Function ToImportExecution(item As Objects.EtapaCondensador) As ImportExecution
        ' The NodeId text serves as both identifier and name, so NodeId 42 is matched through the
        ' string "42".
        Return NewExecution(ImportComponent.Condenser, item.Id, item.NodeId.ToString, item.NodeId.ToString)
    End Function

    <Extension()>
    Private Function ToImportExecution(item As Objects.ProcessoDependencias) As ImportExecution
        ' The identifier joins two Ids. For example, DependenteId 7 and AtividadeId 12 give
        ' "7-12".
        Return NewExecution(ImportComponent.Dependency, item.Id, $"{item.DependenteId}-{item.AtividadeId}", item.AliasAtividade)
    End Function

    ''' <summary>
    ''' An e-mail is keyed by its deadline.
    ''' </summary>
    <Extension()>
    Private Function ToImportExecution(item As Objects.Email) As ImportExecution
        ' The deadline Id fills both Id and Identifier. For example, PrazoId 5 gives Id 5 and
        ' Identifier "5".
        Return NewExecution(ImportComponent.Email, item.PrazoId, item.PrazoId.ToString, item.Titulo)
    End Function

    <Extension()>
    Private Function ToImportExecution(item As Objects.PontoEntrada) As ImportExecution
        Return NewExecution(ImportComponent.EntryPoint, item.Id, item.Identifier, item.Nome)
    End Function

    <Extension()>
    Private Function ToImportExecution(item As Objects.Evento) As ImportExecution
        ' The PartId text is used as both identifier and name.
        Return NewExecution(ImportComponent.EventInfo, item.Id, item.PartId.ToString, item.PartId.ToString)
    End Function

    <Extension()>
    Private Function ToImportExecution(item As GPSViewInfo) As ImportExecution
        ' A GPS view has no numeric Id here, so its entry gets 0 and is matched only by Identifier
        ' or Name.
        Return NewExecution(ImportComponent.GPS, 0, item.Identifier, item.Name)
    End Function

    <Extension()>
    Private Function ToImportExecution(item As Objects.Atalho) As ImportExecution
        ' A link is identified by its NodeIdentifier, not by an identifier of its own.
        Return NewExecution(ImportComponent.Link, item.Id, item.NodeIdentifier, item.Nome)
    End Function

    <Extension()>
    Private Function ToImportExecution(item As Objects.Marker) As ImportExecution
        Return NewExecution(ImportComponent.Marker, item.Id, item.Identifier, item.Nome)
    End Function

    <Extension()>
    Private Function ToImportExecution(item As ModuleConfig) As ImportExecution
        ' The entry's Id is the activity Id the configuration belongs to, and the GUID is its
        ' identifier.
        Return NewExecution(ImportComponent.ModuleConfig, item.AtividadeId, item.GUID, item.Name)
    End Function

    <Extension()>
    Private Function ToImportExecution(item As Objects.Node) As ImportExecution
        Dim result = NewExecution(ImportComponent.Node, item.Id, item.Identifier, item.Title)
        ' The node's Id from the file is stored a second time in ExportedNodeId.
        result.ExportedNodeId = item.Id
        Return result
    End Function

    <Extension()>
    Private Function ToImportExecution(item As Objects.NodeLink) As ImportExecution
        Return NewExecution(ImportComponent.NodeLink, item.Id, item.Identifier, item.Title)
    End Function

    <Extension()>
    Private Function ToImportExecution(item As Objects.Observador) As ImportExecution
        ' The observer is identified by its PartId text and named by Nome.
        Return NewExecution(ImportComponent.Observer, item.Id, item.PartId.ToString, item.Nome)
    End Function

#End Region

End Module
