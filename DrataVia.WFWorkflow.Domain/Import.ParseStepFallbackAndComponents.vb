Imports System.Xml
Imports System.Reflection
Imports System.Xml.Linq
Imports System.Web
Imports DrataVia.Library.Configuration
Imports DrataVia.WFWorkflow.Objects.Herança
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Constantes

Partial Public Module Import

#Region "Etapa"

    ''' <summary>
    ''' Builds a step from child nodes named "_" plus the property name, such as "_Nome". Absent
    ''' values fall back to 0, an empty string or False.
    ''' </summary>
    Private Function ToStepFallback(ByVal nodeInfo As XmlNode) As Objects.EtapaProcesso
        Dim regs As New Objects.EtapaProcesso
        With regs
            .Id = ReadInteger(nodeInfo, $"_{NameOf(.Id)}")
            .PartId = ReadInteger(nodeInfo, $"_{NameOf(.PartId)}")
            .ProcessoId = ReadInteger(nodeInfo, $"_{NameOf(.ProcessoId)}")
            .Nome = ReadString(nodeInfo, $"_{NameOf(.Nome)}")
            .Acesso = ReadString(nodeInfo, $"_{NameOf(.Acesso)}")
            .Gestores = ReadString(nodeInfo, $"_{NameOf(.Gestores)}")
            ' The type is read from the "_TipoEtapa" node but stored through TipoEtapaInt.
            .TipoEtapaInt = ReadInteger(nodeInfo, $"_{NameOf(.TipoEtapa)}")
            .Atribuicao = ReadBoolean(nodeInfo, $"_{NameOf(.Atribuicao)}")
            .PerfilRestricao = ReadInteger(nodeInfo, $"_{NameOf(.PerfilRestricao)}")
            .GrpDelegavel = ReadInteger(nodeInfo, $"_{NameOf(.GrpDelegavel)}")
            .ModuloMensagem = ReadString(nodeInfo, $"_{NameOf(.ModuloMensagem)}")
            .Mensagem = ReadString(nodeInfo, $"_{NameOf(.Mensagem)}")
            .Metadados = ReadString(nodeInfo, $"_{NameOf(.MetaDados)}")
            ' Identifier is never read from the file, so every imported step starts with an empty
            ' one.
            .Identifier = String.Empty
            ' Prazos 
            Dim resultPrazos = (From p In nodeInfo.ChildNodes
                    Where CType(p, XmlNode).Name.Equals($"_{NameOf(.Prazos)}", StringComparison.InvariantCultureIgnoreCase)
                    Let node = CType(p, XmlNode) Select node).FirstOrDefault
            If resultPrazos IsNot Nothing Then
                ' Prazos is assigned only when the "_Prazos" container holds at least one "Prazo"
                ' child. Otherwise the step keeps the value the constructor gave it. Only the
                ' first "_Prazos" container is read.
                If resultPrazos.ChildNodes.Count > 0 Then
                    Dim prazosResult = (From p In resultPrazos.ChildNodes
                            Where CType(p, XmlNode).Name.Equals("Prazo", StringComparison.InvariantCultureIgnoreCase)
                            Let node = CType(p, XmlNode) Select ToPrazo(node))
                    If prazosResult IsNot Nothing AndAlso prazosResult.Any Then .Prazos = prazosResult.ToArray
                End If
            End If
            ' Decisões 
            Dim resultDecisoes = (From p In nodeInfo.ChildNodes
                    Where CType(p, XmlNode).Name.Equals($"_{NameOf(.Decisoes)}", StringComparison.InvariantCultureIgnoreCase)
                    Let node = CType(p, XmlNode) Select node).FirstOrDefault
            If resultDecisoes IsNot Nothing Then
                ' Same rule as deadlines. Decisoes changes only when at least one "Decisao" child
                ' exists.
                If resultDecisoes.ChildNodes.Count > 0 Then
                    Dim decisoesResult = (From p In resultDecisoes.ChildNodes
                            Where CType(p, XmlNode).Name.Equals("Decisao", StringComparison.InvariantCultureIgnoreCase)
                            Let node = CType(p, XmlNode) Select ToDecisao(node))
                    If decisoesResult IsNot Nothing AndAlso decisoesResult.Any Then .Decisoes = decisoesResult.ToArray
                End If
            End If
        End With
        Return regs
    End Function

    ''' <summary>
    ''' Reads a deadline from "_"-prefixed child nodes, with the same defaults as a step.
    ''' </summary>
    Public Function ToPrazo(ByVal nodeInfo As XmlNode) As Objects.Prazo
        Dim regs As New Objects.Prazo
        With regs
            .AcaoInt = ReadInteger(nodeInfo, $"_{NameOf(.AcaoInt)}")
            .Cor = ReadString(nodeInfo, $"_{NameOf(.Cor)}")
            .Id = ReadInteger(nodeInfo, $"_{NameOf(.Id)}")
            .Identifier = ReadString(nodeInfo, $"_{NameOf(.Identifier)}")
            .IsConfigured = ReadBoolean(nodeInfo, $"_{NameOf(.IsConfigured)}")
            .Loop = ReadBoolean(nodeInfo, $"_{NameOf(.Loop)}")
            .ModuloId = ReadInteger(nodeInfo, $"_{NameOf(.ModuloId)}")
            .Nome = ReadString(nodeInfo, $"_{NameOf(.Nome)}")
            .ParamAcao = ReadString(nodeInfo, $"_{NameOf(.ParamAcao)}")
            .PrioridadeId = ReadInteger(nodeInfo, $"_{NameOf(.PrioridadeId)}")
            .Status = ReadString(nodeInfo, $"_{NameOf(.Status)}")
            .TipoInt = ReadInteger(nodeInfo, $"_{NameOf(.TipoInt)}")
            .Valor = ReadString(nodeInfo, $"_{NameOf(.Valor)}")
        End With
        Return regs
    End Function

    ''' <summary>
    ''' Reads a decision from "_"-prefixed child nodes. Missing values become 0, an empty string or
    ''' False.
    ''' </summary>
    Public Function ToDecisao(ByVal nodeInfo As XmlNode) As Objects.Decisao
        Dim regs As New Objects.Decisao
        With regs
            .Assinar = ReadBoolean(nodeInfo, $"_{NameOf(.Assinar)}")
            .Id = ReadInteger(nodeInfo, $"_{NameOf(.Id)}")
            .Nome = ReadString(nodeInfo, $"_{NameOf(.Nome)}")
            .Ordem = ReadInteger(nodeInfo, $"_{NameOf(.Ordem)}")
            .PartId = ReadInteger(nodeInfo, $"_{NameOf(.PartId)}")
            .QtdUsers = ReadInteger(nodeInfo, $"_{NameOf(.QtdUsers)}")
            .Status = ReadString(nodeInfo, $"_{NameOf(.Status)}")
        End With
        Return regs
    End Function

    ''' <summary>
    ''' Lê um valor inteiro do nó informado
    ''' </summary>
    ''' <param name="item">O XmlNode que se deseja como referencia</param>
    ''' <param name="name">O nome da propriedade a ser lida</param>
    Private Function ReadInteger(ByVal item As XmlNode, ByVal name As String) As Integer
        Dim result As Integer = 0
        ' Names are matched ignoring case. When a name repeats, the first matching child wins.
        Dim readResult As XmlNode = (From p In item.ChildNodes
                Where p.Name.Equals(name, StringComparison.InvariantCultureIgnoreCase)
                Let node = CType(p, XmlNode) Select node).FirstOrDefault
        ' Verifica propriedades particulares
        If readResult Is Nothing AndAlso name = $"_{NameOf(Objects.Prazo.AcaoInt)}" Then
            ' Deadline action and type may also be stored under "_tipoAcao" and "_tipoPrazo".
            ' These names are tried only when "_AcaoInt" or "_TipoInt" is absent, and that name
            ' check is case-sensitive.
            readResult = (From p In item.ChildNodes
                    Where CType(p, XmlNode).Name.Equals("_tipoAcao", StringComparison.InvariantCultureIgnoreCase)
                    Let node = CType(p, XmlNode) Select node).FirstOrDefault
        ElseIf readResult Is Nothing AndAlso name = $"_{NameOf(Objects.Prazo.TipoInt)}" Then
            readResult = (From p In item.ChildNodes
                    Where CType(p, XmlNode).Name.Equals("_tipoPrazo", StringComparison.InvariantCultureIgnoreCase)
                    Let node = CType(p, XmlNode) Select node).FirstOrDefault
        End If
        Dim readValue As Integer = 0
        ' A missing, blank or non-numeric value yields 0, so 0 cannot be told apart from an absent
        ' node. Integer.TryParse uses the current culture and allows surrounding whitespace, so "
        ' 42 " reads as 42.
        If readResult IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(readResult.InnerXml) AndAlso Integer.TryParse(readResult.InnerXml, readValue) Then
            result = readValue
        End If
        Return result
    End Function

    Private Function ReadString(ByVal item As XmlNode, ByVal name As String) As String
        Dim result As String = String.Empty
        Dim readResult As XmlNode = (From p In item.ChildNodes
                Where p.Name.Equals(name, StringComparison.InvariantCultureIgnoreCase)
                Let node = CType(p, XmlNode) Select node).FirstOrDefault
        If readResult IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(readResult.InnerXml) Then
            result = If(readResult.InnerXml, String.Empty)
        ElseIf name.ToLower.EndsWith("metadados") Then
            ' Verifica novos metadados 
            readResult = (From p In item.ChildNodes Where p.Name.EndsWith("metadados", StringComparison.InvariantCultureIgnoreCase)
                    Let node = CType(p, XmlNode) Select node).LastOrDefault
            If readResult IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(readResult.InnerXml) Then
                result = If(readResult.InnerXml, String.Empty)
            End If
        End If
        ' Valida o HTML Encoded
        If Not String.IsNullOrWhiteSpace(result) AndAlso result.Contains("&lt;") Then result = HttpContext.Current.Server.HtmlDecode(result)
        Return result
    End Function

    Private Function ReadBoolean(ByVal item As XmlNode, ByVal name As String) As Boolean
        Dim result As Boolean = False
        Dim readResult As XmlNode = (From p In item.ChildNodes
                Where p.Name.Equals(name, StringComparison.InvariantCultureIgnoreCase)
                Let node = CType(p, XmlNode) Select node).FirstOrDefault
        Dim asBool As Boolean = False
        ' Boolean.TryParse accepts only "True" or "False", in any case. "1", "yes" and a missing
        ' node all read as False.
        If readResult IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(readResult.InnerXml) AndAlso Boolean.TryParse(readResult.InnerXml, asBool) Then result = asBool
        Return result
    End Function

#End Region

#Region "Emails"

    ''' <summary>
    ''' Analisa um documento XML procurando por nós de Email
    ''' </summary>
    ''' <param name="processData"> O documento XML que se deseja analisar</param>
    ''' <returns>Uma coleção de Email com os nós encontrados</returns>
    Private Function ParseEmails(ByVal processData As XmlDocument) As IEnumerable(Of Objects.Email)
        Try
            ' Assumes the document's second child node is the root element, as when an XML
            ' declaration comes before it. Only direct children of that node are matched, and tag
            ' names are compared ignoring case.
            Dim ElementList = (From node In processData.ChildNodes(1).ChildNodes
                               Where CType(node, XmlNode).Name.Equals("EMAIL", StringComparison.InvariantCultureIgnoreCase))
            Return GetArray(Of Objects.Email)(ElementList.Select(Function(node) ToEMail(node)))
        Catch ex As Exception
            ' The original exception survives only in the logged text. Callers receive a
            ' FileXMLException carrying "imperrcontent".
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "Process Import", "Error Reading Email Information:" & vbCrLf & ex.ToString, DrataVia.Monitoring.EventCodes.ImportError, Nothing)
            Throw New FileXMLException("imperrcontent")
        End Try
    End Function

    ''' <summary>
    ''' Analisa um node XML tentando mapea-lo em um objeto Email
    ''' </summary>
    ''' <param name="linkXML"> O node XML que será lido </param>
    ''' <returns> Um objeto Email hidratado </returns>
    Private Function ToEMail(ByVal linkXML As Object) As Objects.Email
        ' The whole element, its own tag included, is handed to GetObjectFromString, not just its
        ' children.
        Return CType(Library.Objects.GetObjectFromString(GetType(Objects.Email), CType(linkXML, Xml.XmlNode).OuterXml), Objects.Email)
    End Function


#End Region

#Region "Pontos da Entrada"

    ''' <summary>
    ''' Analisa um documento XML procurando por nós de PontoEntrada
    ''' </summary>
    ''' <param name="processData"> O documento XML que se deseja analisar</param>
    ''' <returns>Uma coleção de PontoEntrada com os nós encontrados</returns>
    Private Function ParseEntryPoints(ByVal processData As XmlDocument) As IEnumerable(Of Objects.PontoEntrada)
        Try
            Dim ElementList = (From node In processData.ChildNodes(1).ChildNodes
                               Where CType(node, XmlNode).Name.Equals("PONTOENTRADA", StringComparison.InvariantCultureIgnoreCase))
            Return GetArray(Of Objects.PontoEntrada)(ElementList.Select(Function(node) ToEntryPoint(node)))
        Catch ex As Exception
            ' Same failure path as e-mails: log the full exception, then report the file as
            ' invalid.
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "Process Import", "Error Reading Entry Points Information:" & vbCrLf & ex.ToString, DrataVia.Monitoring.EventCodes.ImportError, Nothing)
            Throw New FileXMLException("imperrcontent")
        End Try
    End Function

    ''' <summary>
    ''' Analisa um node XML tentando mapea-lo em um objeto PontoEntrada
    ''' </summary>
    ''' <param name="linkXML"> O node XML que será lido </param>
    ''' <returns> Um objeto PontoEntrada hidratado </returns>
    Private Function ToEntryPoint(ByVal linkXML As Object) As Objects.PontoEntrada
        Return CType(Library.Objects.GetObjectFromString(GetType(Objects.PontoEntrada), CType(linkXML, Xml.XmlNode).OuterXml), Objects.PontoEntrada)
    End Function

#End Region

#Region "Dependências"

    ''' <summary>
    ''' Analisa um documento XML procurando por nós de ProcessoDependencia
    ''' </summary>
    ''' <param name="processData"> O documento XML que se deseja analisar</param>
    ''' <returns>Uma coleção de ProcessoDependencias com os nós encontrados</returns>
    Private Function ParseDependencies(ByVal processData As XmlDocument) As IEnumerable(Of ProcessoDependencias)
        Try
            Dim ElementList = (From node In processData.ChildNodes(1).ChildNodes
                               Where CType(node, XmlNode).Name.Equals("DEPENDENCIAS", StringComparison.InvariantCultureIgnoreCase))
            Return GetArray(Of ProcessoDependencias)(ElementList.Select(Function(node) ToDependency(node)))
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "Process Import", "Error Reading Dependencies Information:" & vbCrLf & ex.ToString, DrataVia.Monitoring.EventCodes.ImportError, Nothing)
            Throw New FileXMLException("imperrcontent")
        End Try
    End Function

    ''' <summary>
    ''' Analisa um node XML tentando mapea-lo em um objeto ProcessoDependencia
    ''' </summary>
    ''' <param name="linkXML"> O node XML que será lido </param>
    ''' <returns> Um objeto ProcessoDependencia hidratado </returns>
    Private Function ToDependency(ByVal linkXML As Object) As ProcessoDependencias
        Return CType(Library.Objects.GetObjectFromString(GetType(ProcessoDependencias), CType(linkXML, Xml.XmlNode).OuterXml), ProcessoDependencias)
    End Function

#End Region

#Region "Eventos"
    ''' <summary>
    ''' Analisa um documento XML procurando por nós de Evento
    ''' </summary>
    ''' <param name="processData"> O documento XML que se deseja analisar</param>
    ''' <returns>Uma coleção de Evento com os nós encontrados</returns>
    Private Function ParseEvents(ByVal processData As XmlDocument) As IEnumerable(Of Objects.Evento)
        Try
            Dim ElementList = (From node In processData.ChildNodes(1).ChildNodes
                               Where CType(node, XmlNode).Name.Equals("EVENTO", StringComparison.InvariantCultureIgnoreCase))
            Return GetArray(Of Objects.Evento)(ElementList.Select(Function(node) ToEvent(node)))
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "Process Import", "Error Reading Events Information:" & vbCrLf & ex.ToString, DrataVia.Monitoring.EventCodes.ImportError, Nothing)
            Throw New FileXMLException("imperrcontent")
        End Try
    End Function

    ''' <summary>
    ''' Analisa um node XML tentando mapea-lo em um objeto Evento
    ''' </summary>
    ''' <param name="linkXML"> O node XML que será lido </param>
    ''' <returns> Um objeto Evento hidratado </returns>
    Private Function ToEvent(ByVal linkXML As Object) As Objects.Evento
        Return CType(Library.Objects.GetObjectFromString(GetType(Objects.Evento), CType(linkXML, Xml.XmlNode).OuterXml), Objects.Evento)
    End Function
#End Region

#Region "EtapaCondensador"
    ''' <summary>
    ''' Lê uma coleção de EtapaCondensador baseado no documento informado.
    ''' </summary>
    Private Function ParseCondensers(ByVal processData As XmlDocument) As IEnumerable(Of Objects.EtapaCondensador)
        Try
            Dim result As IEnumerable(Of Objects.EtapaCondensador) = Nothing
            Dim contentString As String = processData.OuterXml
            If Not String.IsNullOrWhiteSpace(contentString) Then
                ' The content is parsed a second time with LINQ to XML. "CONDENSADORES" is matched
                ' only as a direct child of the root and with exact case. Descendants then finds
                ' "CONDENSADOR" at any depth below it.
                Dim sourceElement As XElement = XElement.Parse(contentString).Element("CONDENSADORES")
                If sourceElement IsNot Nothing Then
                    Dim condensadores = (From item In sourceElement.Descendants("CONDENSADOR")
                            Let data = ToCondenser(item)
                            Select data)
                    If condensadores IsNot Nothing AndAlso condensadores.Any Then result = condensadores.ToArray
                End If
            End If
            ' Returns Nothing, not an empty collection, when the content is blank, the container
            ' is absent or it holds no condensers.
            Return result
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "Process Import", "Error Reading Condenser Information:" & vbCrLf & ex.ToString, DrataVia.Monitoring.EventCodes.ImportError, Nothing)
            Throw New FileXMLException("imperrcontent")
        End Try
    End Function

    ''' <summary>
    ''' Analisa um node XML tentando mapea-lo em um objeto EtapaCondensador
    ''' </summary>
    ''' <param name="item"> O node XML (XElement) que será lido </param>
    ''' <returns> Um objeto EtapaCondensador hidratado </returns>
    Private Function ToCondenser(ByVal item As XElement) As Objects.EtapaCondensador
        Dim result As New Objects.EtapaCondensador
        With result
            ' These names carry no "_" prefix, for example "Id" rather than "_Id".
            .Id = ReadInteger(item, NameOf(result.Id))
            .NodeId = ReadInteger(item, NameOf(result.NodeId))
            .EtapaId = ReadInteger(item, NameOf(result.EtapaId))
        End With
        Return result
    End Function
#End Region

#Region "Marcadores"
    ''' <summary>
    ''' Lê uma coleção de Marker baseado no documento informado.
    ''' </summary>
    Private Function ParseMarkers(ByVal processData As XmlDocument) As IEnumerable(Of Objects.Marker)
        Try
            Dim result As IEnumerable(Of Objects.Marker) = Nothing
            Dim contentString As String = processData.OuterXml
            If Not String.IsNullOrWhiteSpace(contentString) Then
                ' Matches "MARCADORES" only as a direct child of the root and with exact case.
                ' "MARCADOR" is then found at any depth below it.
                Dim sourceElement As XElement = XElement.Parse(contentString).Element("MARCADORES")
                If sourceElement IsNot Nothing Then
                    Dim marcadores = (From item In sourceElement.Descendants("MARCADOR")
                            Let data = ToMarker(item)
                            Select data)
                    If marcadores IsNot Nothing AndAlso marcadores.Any Then result = marcadores.ToArray
                End If
            End If
            ' Returns Nothing, not an empty collection, when no markers are found.
            Return result
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "Process Import", "Error Reading Marker Information:" & vbCrLf & ex.ToString, DrataVia.Monitoring.EventCodes.ImportError, Nothing)
            Throw New FileXMLException("imperrcontent")
        End Try
    End Function

    ''' <summary>
    ''' Analisa um node XML tentando mapea-lo em um objeto Marker
    ''' </summary>
    ''' <param name="item"> O node XML (XElement) que será lido </param>
    ''' <returns> Um objeto Marker hidratado </returns>
    Private Function ToMarker(ByVal item As XElement) As Objects.Marker
        Dim result As New Objects.Marker
        With result
            ' Marker fields are read by plain property name without the "_" prefix. Identifier,
            ' Nome and Valor are read as text, and the rest as integers.
            .Id = ReadInteger(item, NameOf(result.Id))
            .NodeId = ReadInteger(item, NameOf(result.NodeId))
            .Componente = ReadInteger(item, NameOf(result.Componente))
            .Identifier = ReadString(item, NameOf(result.Identifier))
            .IdComponente = ReadInteger(item, NameOf(result.IdComponente))
            .Nome = ReadString(item, NameOf(result.Nome))
            .Valor = ReadString(item, NameOf(result.Valor))
        End With
        Return result
    End Function
#End Region


End Module
