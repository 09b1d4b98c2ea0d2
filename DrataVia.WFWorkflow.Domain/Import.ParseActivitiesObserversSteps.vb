' Turns exported process XML into workflow objects: activities, module configurations, observers
' and steps. ParseModuleConfigs, ParseObservers and ParseSteps each pick children of the
' document's second child node by element name, ignoring case. Each converts them with its To
' function and passes the sequence to GetArray; any exception is reported through Events.Raise and
' replaced by FileXMLException with the key imperrcontent. Activities, observers and some steps
' are deserialized with GetObjectFromString. If an activity fails, it is rebuilt field by field
' from the XML, and a failed step goes to ToStepFallback. Deserialized activities of two fixed
' module GUIDs then get a formid setting looked up through the frm_ListFormularios stored
' procedure.
Imports System.Xml
Imports System.Xml.Linq
Imports System.Data
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.Monitoring
Imports DrataVia.WFWorkflow.Objects.Execucao.Export
Imports DrataVia.DataAccess
Imports DrataVia.DataAccess.Controls
Imports DrataVia.Library
Imports DrataVia.Library.Objects

Partial Public Module Import

#Region "XML Parsing - Process"
    ''' <summary>
    ''' Takes an XmlNode passed as Object and returns an Atividade. Deserialization runs first, and
    ''' only if it or the formid lookup throws does the Catch rebuild the activity from the XML.
    ''' Whatever was deserialized before the failure is discarded.
    ''' </summary>
    Private Function ToActivity(ByVal linkXML As Object) As Objects.Atividade
        Dim xml As String = DirectCast(linkXML, XmlNode).OuterXml
        Dim oActivity As Objects.Atividade
        Try
            oActivity = CType(GetObjectFromString(GetType(Objects.Atividade), xml), Objects.Atividade)

            ' This GUID match is exact and case-sensitive, unlike the case-insensitive one below.
            ' The activity name, with every "[exp]" removed and the ends trimmed, must equal
            ' FOR_C_TITULO exactly; for example, Nome "[exp] Pedido " becomes "Pedido". The first
            ' matching row's FOR_N_CODIGO is stored as formid, and with no match nothing is
            ' written.
            If oActivity.ModuloGUID = "35e01b6f-b88c-4499-a320-a8fa2d72992f" Then

                Dim daCommand As DACommand = New DACommand
                daCommand.CommandText = "frm_ListFormularios"
                daCommand.CommandType = CommandType.StoredProcedure
                Dim _dt As DataTable = DAContext.ExecuteDataTable("WFWorkflow", daCommand, "")

                If _dt.Rows.Count > 0 Then
                    Dim _atName As String = oActivity.Nome.Replace("[exp]", "").Trim()
                    For Each _row As DataRow In _dt.Rows
                        If _atName = _row("FOR_C_TITULO").ToString() Then
                            oActivity.GravaConfiguracao("formid", _row("FOR_N_CODIGO"))
                            Exit For
                        End If
                    Next
                End If
            ElseIf String.Equals(oActivity.ModuloGUID, "A3A3FE21-4268-4814-B2B1-AFEB23FC4B61", StringComparison.InvariantCultureIgnoreCase) Then
                ' Only an activity with a non-blank AliasAnexo is looked up. The alias is compared
                ' to FOR_C_APELIDO ignoring case, and the first match sets formid.
                If Not String.IsNullOrWhiteSpace(oActivity.AliasAnexo) Then
                    Dim daCommand As DACommand = New DACommand
                    daCommand.CommandText = "frm_ListFormularios"
                    daCommand.CommandType = CommandType.StoredProcedure
                    Dim _dt As DataTable = DAContext.ExecuteDataTable("WFWorkflow", daCommand, "")
                    For Each _row As DataRow In _dt.Rows
                        If String.Equals(oActivity.AliasAnexo, _row("FOR_C_APELIDO").ToString(), StringComparison.InvariantCultureIgnoreCase) Then
                            oActivity.GravaConfiguracao("formid", _row("FOR_N_CODIGO"))
                            Exit For
                        End If
                    Next
                End If
            End If

        Catch ex As System.Exception
            'Taticamente efetuar parsing manual.
            Dim _xml As XElement = XElement.Parse(xml)

            ' A new Atividade replaces anything partly deserialized, so fields whose elements are
            ' absent keep the defaults of a new object.
            oActivity = New Objects.Atividade()
            Dim _xAnexos As XElement = Nothing

            ' Elements are matched by name suffix, so namespace prefixes do not matter. The first
            ' child in document order wins. The "Id" lookup takes only Id or _Id, so a ModuloId,
            ' PartId or ProcessoId that comes before it is not taken.
            Dim _xElem As XElement = _xml.Elements().FirstOrDefault(Function(x) x.Name.ToString().EndsWith("AliasAnexo"))

            If _xElem IsNot Nothing Then
                oActivity.AliasAnexo = _xElem.Value
            End If

            _xElem = _xml.Elements().FirstOrDefault(Function(x) x.Name.ToString().EndsWith("Nome"))

            If _xElem IsNot Nothing Then
                oActivity.Nome = _xElem.Value
            End If

            _xElem = _xml.Elements().FirstOrDefault(Function(x) x.Name.LocalName.TrimStart("_"c) = "Id")

            If _xElem IsNot Nothing Then
                ' A non-numeric value makes CType throw here, and since this code is already
                ' inside the Catch, the exception leaves ToActivity.
                oActivity.Id = CType(_xElem.Value, Integer)
            End If

            _xElem = _xml.Elements().FirstOrDefault(Function(x) x.Name.ToString().EndsWith("Identifier"))

            If _xElem IsNot Nothing Then
                oActivity.Identifier = _xElem.Value
            End If

            _xElem = _xml.Elements().FirstOrDefault(Function(x) x.Name.ToString().EndsWith("ModuloGUID"))

            If _xElem IsNot Nothing Then
                oActivity.ModuloGUID = _xElem.Value
            End If

            _xElem = _xml.Elements().FirstOrDefault(Function(x) x.Name.ToString().EndsWith("ModuloId"))

            If _xElem IsNot Nothing Then
                oActivity.ModuloId = CType(_xElem.Value, Integer)
            End If

            _xElem = _xml.Elements().FirstOrDefault(Function(x) x.Name.ToString().EndsWith("PartId"))

            If _xElem IsNot Nothing Then
                oActivity.PartId = CType(_xElem.Value, Integer)
            End If

            _xElem = _xml.Elements().FirstOrDefault(Function(x) x.Name.ToString().EndsWith("ProcessoId"))

            If _xElem IsNot Nothing Then
                oActivity.ProcessoId = CType(_xElem.Value, Integer)
            End If

            _xElem = _xml.Elements().FirstOrDefault(Function(x) x.Name.ToString().EndsWith("FormatoAnexo"))

            If _xElem IsNot Nothing Then
                oActivity.FormatoAnexo = _xElem.Value
            End If

            ' Configuracao carries XML as text, so its value is parsed a second time. Each child
            ' element is stored with GravaConfiguracao under its XName.ToString(), which becomes
            ' "{ns}name" when the child has a namespace. A missing or blank element skips this
            ' step, and malformed inner XML throws out of ToActivity.
            Dim sConfig = _xml.Elements().FirstOrDefault(Function(x) x.Name.ToString().EndsWith("Configuracao"))?.Value

            If Not String.IsNullOrWhiteSpace(sConfig) Then
                Dim xConfigs = XElement.Parse(sConfig)

                For _index As Integer = 0 To xConfigs.Elements.Count - 1
                    Dim xConfig = xConfigs.Elements().ElementAt(_index)
                    If xConfig IsNot Nothing Then
                        oActivity.GravaConfiguracao(xConfig.Name.ToString(), xConfig.Value)
                    End If
                Next
            End If

            'Saidas

            _xAnexos = _xml.Elements().FirstOrDefault(Function(x) x.Name.ToString().EndsWith("Saidas"))

            ' Each child of Saidas becomes an AtividadeSaida that points back to this activity.
            ' Saidas is assigned only when the container has at least one child, so an empty
            ' container leaves the property as a new Atividade has it.
            If _xAnexos IsNot Nothing Then
                Dim aatividades As New List(Of Objects.AtividadeSaida)()
                For _index As Integer = 0 To _xAnexos.Elements.Count - 1
                    Dim xAtividades As XElement = _xAnexos.Elements().ElementAt(_index)
                    Dim oSaida As New Objects.AtividadeSaida()
                    oSaida.Atividade = oActivity

                    ' Unlike the activity Id lookup, any child name ending in Id is accepted here,
                    ' taking the first in document order.
                    _xElem = xAtividades.Elements().FirstOrDefault(Function(x) x.Name.ToString().EndsWith("Id"))

                    If _xElem IsNot Nothing Then
                        oSaida.Id = CType(_xElem.Value, Integer)
                    End If

                    _xElem = xAtividades.Elements().FirstOrDefault(Function(x) x.Name.ToString().EndsWith("Identifier"))

                    If _xElem IsNot Nothing Then
                        oSaida.Identifier = _xElem.Value
                    End If

                    _xElem = xAtividades.Elements().FirstOrDefault(Function(x) x.Name.ToString().EndsWith("Titulo"))

                    If _xElem IsNot Nothing Then
                        oSaida.Titulo = _xElem.Value
                    End If

                    _xElem = xAtividades.Elements().FirstOrDefault(Function(x) x.Name.ToString().EndsWith("Valor"))

                    If _xElem IsNot Nothing Then
                        oSaida.Valor = _xElem.Value
                    End If

                    aatividades.Add(oSaida)

                Next
                If aatividades.Any() Then
                    oActivity.Saidas = aatividades
                End If
            End If


            ' Anexos are read only when AliasAnexo is blank. An activity with an alias therefore
            ' leaves the Catch without attachments, even when the XML lists them.
            If String.IsNullOrWhiteSpace(oActivity.AliasAnexo) Then
                'Anexos

                _xAnexos = _xml.Elements().FirstOrDefault(Function(x) x.Name.ToString().EndsWith("Anexos"))

                If _xAnexos IsNot Nothing Then
                    Dim aAnexos As New List(Of AtividadeAnexo)()
                    For _index As Integer = 0 To _xAnexos.Elements.Count - 1
                        Dim xAnexos As XElement = _xAnexos.Elements().ElementAt(_index)
                        ' Each attachment points back to this activity, and TipoAnexoNum below
                        ' goes through CType, so non-numeric text throws.
                        Dim oAnexo As AtividadeAnexo = New AtividadeAnexo() With {.Atividade = oActivity}

                        _xElem = xAnexos.Elements().FirstOrDefault(Function(x) x.Name.ToString().EndsWith("Id"))

                        If _xElem IsNot Nothing Then
                            oAnexo.Id = CType(_xElem.Value, Integer)
                        End If

                        _xElem = xAnexos.Elements().FirstOrDefault(Function(x) x.Name.ToString().EndsWith("Nome"))

                        If _xElem IsNot Nothing Then
                            oAnexo.Nome = _xElem.Value
                        End If

                        _xElem = xAnexos.Elements().FirstOrDefault(Function(x) x.Name.ToString().EndsWith("FormatoAnexo"))

                        If _xElem IsNot Nothing Then
                            oAnexo.FormatoAnexo = _xElem.Value
                        End If

                        _xElem = xAnexos.Elements().FirstOrDefault(Function(x) x.Name.ToString().EndsWith("AliasAnexo"))

                        If _xElem IsNot Nothing Then
                            oAnexo.AliasAnexo = _xElem.Value
                        End If

                        _xElem = xAnexos.Elements().FirstOrDefault(Function(x) x.Name.ToString().EndsWith("TipoAnexoNum"))

                        If _xElem IsNot Nothing Then
                            oAnexo.TipoAnexoNum = CType(_xElem.Value, Integer)
                        End If

                        aAnexos.Add(oAnexo)

                    Next
                    ' As with Saidas, Anexos is assigned only when at least one child element was
                    ' found.
                    If aAnexos.Any() Then
                        oActivity.Anexos = aAnexos
                    End If

                End If
            End If
        End Try
        Return oActivity
    End Function


#End Region
#Region "XML Parsing - Observers"

    ''' <summary>
    ''' Takes the children of processData.ChildNodes(1), the document's second top-level node, whose
    ''' name is MODULECONFIG in any case. When an XML declaration comes first, index 1 is the root
    ''' element. Any exception is logged with its full text under EventCodes.ImportParse and
    ''' replaced by FileXMLException("imperrcontent"), so callers see only that key.
    ''' </summary>
    Private Function ParseModuleConfigs(ByVal processData As XmlDocument) As IEnumerable(Of ModuleConfig)
        Try
            Return GetArray(Of ModuleConfig)(processData.ChildNodes(1).ChildNodes.Cast(Of Object)().Where(Function(node) DirectCast(node, XmlNode).Name.Equals("MODULECONFIG", StringComparison.InvariantCultureIgnoreCase)).Select(Function(node) ToModuleConfig(node)))
        Catch ex As Exception
            Events.Raise(EventTypes.Error, "Process Import", "Error Reading ModuleConfig Information:" & vbCrLf & ex.ToString(), EventCodes.ImportParse, Nothing)
            Throw New FileXMLException("imperrcontent")
        End Try
    End Function

    ''' <summary>
    ''' Requires ATIVIDADEID, GUID and NAME attributes with exactly those names. A missing one makes
    ''' the Attributes lookup return Nothing so .Value throws, and a non-integer ATIVIDADEID makes
    ''' CInt throw. Config keeps the element's inner markup as a raw, unparsed string.
    ''' </summary>
    Private Function ToModuleConfig(ByVal configXML As Object) As ModuleConfig
        Dim xmlConfig As XmlNode
        Dim oConfig As ModuleConfig
        xmlConfig = DirectCast(configXML, XmlNode)

        oConfig = New ModuleConfig() With {
                                           .AtividadeId = CInt(xmlConfig.Attributes("ATIVIDADEID").Value),
                                           .GUID = xmlConfig.Attributes("GUID").Value,
                                           .Name = xmlConfig.Attributes("NAME").Value,
                                           .Config = xmlConfig.InnerXml}
        ToModuleConfig = oConfig

    End Function

    ''' <summary>
    ''' Uses the same selection and error handling as ParseModuleConfigs, applied to OBSERVADOR
    ''' elements.
    ''' </summary>
    Private Function ParseObservers(ByVal processData As XmlDocument) As IEnumerable(Of Objects.Observador)
        Try
            Return GetArray(Of Objects.Observador)(processData.ChildNodes(1).ChildNodes.Cast(Of Object)().Where(Function(node) DirectCast(node, XmlNode).Name.Equals("OBSERVADOR", StringComparison.InvariantCultureIgnoreCase)).Select(Function(node) ToObserver(node)))
        Catch ex As Exception
            Events.Raise(EventTypes.Error, "Process Import", "Error Reading Observer Information:" & vbCrLf & ex.ToString(), EventCodes.ImportParse, Nothing)
            Throw New FileXMLException("imperrcontent")
        End Try
    End Function

    ''' <summary>
    ''' Deserializes the element's whole markup with GetObjectFromString and has no field-by-field
    ''' alternative like ToActivity's.
    ''' </summary>
    Private Function ToObserver(ByVal linkXML As Object) As Objects.Observador
        Return CType(GetObjectFromString(GetType(Objects.Observador), DirectCast(linkXML, XmlNode).OuterXml), Objects.Observador)
    End Function

#End Region
#Region "XML Parsing: Steps"

    ''' <summary>
    ''' Uses the same pattern for ETAPAPROCESSO elements, each converted by ToStep.
    ''' </summary>
    Private Function ParseSteps(ByVal processData As XmlDocument) As IEnumerable(Of Objects.EtapaProcesso)
        Try
            Return GetArray(Of Objects.EtapaProcesso)(processData.ChildNodes(1).ChildNodes.Cast(Of Object)().Where(Function(node) DirectCast(node, XmlNode).Name.Equals("ETAPAPROCESSO", StringComparison.InvariantCultureIgnoreCase)).Select(Function(node) ToStep(node)))
        Catch ex As Exception
            Events.Raise(EventTypes.Error, "Process Import", "Error Reading Steps Information:" & vbCrLf & ex.ToString(), EventCodes.ImportParse, Nothing)
            Throw New FileXMLException("imperrcontent")
        End Try
    End Function

    ''' <summary>
    ''' Deserialization is tried only when the step has a direct child named exactly "_Identifier",
    ''' compared case-sensitively. Without that child, or when GetObjectFromString throws, the node
    ''' goes to ToStepFallback instead.
    ''' </summary>
    Private Function ToStep(ByVal linkXML As Object) As Objects.EtapaProcesso

        Dim foundIdentifier As Boolean = False

        For Each child As XmlNode In DirectCast(linkXML, XmlNode).ChildNodes
            If child.Name.Equals("_Identifier") Then
                foundIdentifier = True
                Exit For
            End If
        Next

        If foundIdentifier Then
            Try
                ToStep = CType(GetObjectFromString(GetType(Objects.EtapaProcesso), DirectCast(linkXML, XmlNode).OuterXml), Objects.EtapaProcesso)
                ' Returns the deserialized step at once, so the fallback assignment below does not
                ' overwrite it.
                Exit Function
            Catch
                ' save JIC
            End Try
        End If
        ToStep = ToStepFallback(DirectCast(linkXML, XmlNode))
    End Function

#End Region

End Module
