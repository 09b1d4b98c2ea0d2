' Models a flow activity with three kinds of data: mapped columns, child lists of exits and
' attachments, and an XML settings string. Configuracao holds a small XML document whose root's
' child elements are named settings. GravaConfiguracao writes these settings, and LeConfiguracao
' and ListConfigs read them, falling back to defaults when the string is empty or cannot be read.
' FormatoAnexo and AliasAnexo work through the first attachment of the sorted Anexos list and
' create a one-item list when there is none. FlowId/ProcessoId, Title/Nome and
' ComponentIdentifier/ModuloGUID each share one field, so setting either name changes both.
Imports System.Xml
Imports System.Collections.Generic
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.WFWorkflow.Objects.Abstractions
Imports DrataVia.WFWorkflow.Objects.Schema
Imports Newtonsoft.Json
''' <summary>
''' Define uma atividade de fluxo
''' </summary>
<Serializable()> _
<DMPTableClass("WFWorkflow", "WATV_ATIVIDADE")> _
Public Class Atividade
    Implements DrataVia.WFWorkflow.Objects.Abstractions.IActivity


    Private _Id As Int32
    Private _PartId As Int32
    Private _ProcessoId As Int32

    Private _ModuloId As Int32
    Private _Nome As String
    Private _ComponentConfiguration As String
    ''' <summary>
    ''' Holds whatever list the mapper or a caller assigned, in its original order. Only the Anexos
    ''' getter sorts it.
    ''' </summary>
    Private _Saidas As IEnumerable(Of AtividadeSaida)
    Private _Anexos As IEnumerable(Of AtividadeAnexo)
    Private _Identifier As String
    Private _Configuracao As String
    ''' <summary>
    ''' Backs both ComponentIdentifier and ModuloGUID.
    ''' </summary>
    Private _ModuloGUID As String


    ''' <summary>
    ''' Novo ID da atividade
    ''' </summary>
    <DMPIdProperty("ATV_N_CODIGO")> _
    Public Overridable Property Id() As Int32 Implements DrataVia.WFWorkflow.Objects.Abstractions.IActivity.Id
        Get
            Return _Id
        End Get
        Set(ByVal value As Int32)
            _Id = value
        End Set
    End Property

    ''' <summary>
    ''' ID para comunicação externa
    ''' </summary>
    <DMPProperty("ATV_N_PART_ID")> _
    Public Overridable Property PartId() As Int32
        Get
            Return _PartId
        End Get
        Set(ByVal value As Int32)
            _PartId = value
        End Set
    End Property


    ''' <summary>
    ''' Processo
    ''' </summary>
    <DMPProperty("ATV_N_PRO_N_CODIGO")> _
    Public Overridable Property ProcessoId() As Int32 Implements DrataVia.WFWorkflow.Objects.Abstractions.IActivity.FlowId
        Get
            Return _ProcessoId
        End Get
        Set(ByVal value As Int32)
            _ProcessoId = value
        End Set
    End Property

    ''' <summary>
    ''' The IActivity name of ProcessoId. Not mapped: queries name "ProcessoId".
    ''' </summary>
    Public Overridable Property FlowId() As Int32
        Get
            ' Reads and writes the same field as ProcessoId. The two names always agree.
            Return _ProcessoId
        End Get
        Set(ByVal value As Int32)
            _ProcessoId = value
        End Set
    End Property


    ''' <summary>
    ''' Módulo
    ''' </summary>
    <DMPProperty("ATV_N_MOD_N_CODIGO")> _
    Public Overridable Property ModuloId() As Int32
        Get
            Return _ModuloId
        End Get
        Set(ByVal value As Int32)
            _ModuloId = value
        End Set
    End Property


    ''' <summary>
    ''' Nome da Atividade
    ''' </summary>
    <DMPProperty("ATV_C_NOME")> _
    Public Overridable Property Nome() As String Implements DrataVia.WFWorkflow.Objects.Abstractions.IActivity.Title
        Get
            Return _Nome
        End Get
        Set(ByVal value As String)
            _Nome = value
        End Set
    End Property

    ''' <summary>
    ''' The IActivity name of Nome. Not mapped: queries name "Nome".
    ''' </summary>
    Public Overridable Property Title() As String
        Get
            Return _Nome
        End Get
        Set(ByVal value As String)
            _Nome = value
        End Set
    End Property


    <DMPProperty("ATV_C_COMPONENTCONFIG")> _
    Public Overridable Property ComponentConfiguration() As String Implements DrataVia.WFWorkflow.Objects.Abstractions.IActivity.ComponentConfiguration
        Get
            Return _ComponentConfiguration
        End Get
        Set(ByVal value As String)
            _ComponentConfiguration = value
        End Set
    End Property

    ' propriedade de conveniência para acessar ou definir os dados do anexo
    Public Overridable Property FormatoAnexo() As String
        Get
            ' "First" here means first by AliasAnexo, because the Anexos getter returns a list
            ' sorted on that key.
            If Anexos Is Nothing OrElse Anexos.Count = 0 Then Return Nothing
            Return Anexos.ElementAtOrDefault(0).FormatoAnexo
        End Get
        Set(ByVal value As String)
            ' Nothing, empty and whitespace values are ignored, so this setter cannot clear the
            ' format.
            If Not String.IsNullOrWhiteSpace(value) Then
                Dim anextipo As Constantes.TipoAnexo = Constantes.TipoAnexo.Dados
                If value.Equals("<file/>", StringComparison.InvariantCultureIgnoreCase) Then
                    anextipo = Constantes.TipoAnexo.Arquivo
                End If

                ' With no attachments, the setter builds a one-item list. The new item takes its
                ' name from Title and points back to this activity.
                If Anexos Is Nothing OrElse Anexos.Count = 0 Then
                    Dim newList As New List(Of AtividadeAnexo)
                    newList.Add(New AtividadeAnexo With {.FormatoAnexo = value, .Nome = Me.Title, .Atividade = Me, .TipoAnexo = anextipo})
                    Anexos = newList
                Else
                    ' Each ElementAtOrDefault(0) reads Anexos again, which sorts again. None of
                    ' these four lines changes AliasAnexo, so all of them reach the same first
                    ' element.
                    Anexos.ElementAtOrDefault(0).FormatoAnexo = value
                    Anexos.ElementAtOrDefault(0).TipoAnexo = anextipo
                    Anexos.ElementAtOrDefault(0).Nome = Me.Title
                    Anexos.ElementAtOrDefault(0).Atividade = Me
                End If
            End If
        End Set
    End Property


    Public Overridable Property AliasAnexo() As String
        Get
            If Anexos Is Nothing OrElse Anexos.Count = 0 Then Return Nothing
            Return Anexos.ElementAtOrDefault(0).AliasAnexo
        End Get
        Set(ByVal value As String)
            ' Blank values are ignored. When an attachment already exists, only its alias changes:
            ' Nome and Atividade are not refreshed. A newly created attachment gets no format and
            ' no TipoAnexo. Renaming can also change which item sorts first. For example, with
            ' aliases "B" and "C", setting "Z" on "B" makes "C" the first item on the next read.
            If Not String.IsNullOrWhiteSpace(value) Then
                If Anexos Is Nothing OrElse Anexos.Count = 0 Then
                    Dim newList As New List(Of AtividadeAnexo)
                    newList.Add(New AtividadeAnexo With {.AliasAnexo = value, .Nome = Me.Title, .Atividade = Me})
                    Anexos = newList
                Else
                    Anexos.ElementAtOrDefault(0).AliasAnexo = value
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Lista de saídas possíveis
    ''' </summary>
    <DMPOneToMany(GetType(AtividadeSaida), "ATS_N_ATV_N_CODIGO", DMPCascade.All, True, True)> _
    <JsonIgnore()> _
    Public Overridable Property Saidas() As IEnumerable(Of AtividadeSaida)
        Get
            Return Me._Saidas
        End Get
        Set(ByVal value As IEnumerable(Of AtividadeSaida))
            Me._Saidas = value
        End Set
    End Property


    ''' <summary>
    ''' Lista de anexos
    ''' </summary>
    <DMPOneToMany(GetType(AtividadeAnexo), "ATX_ATV_N_CODIGO", DMPCascade.All, False, True)> _
    Public Overridable Property Anexos() As IEnumerable(Of AtividadeAnexo)
        Get
            ' Every read builds a new List sorted by AliasAnexo, with Nothing aliases first.
            ' Adding to or removing from the returned list therefore leaves _Anexos untouched; to
            ' replace the attachments, assign a new list through the setter. The result is Nothing
            ' only when nothing was assigned.
            Return If(_Anexos Is Nothing, Nothing, _Anexos.Select(Function(s) s).OrderBy(Function(s) s.AliasAnexo).ToList())
        End Get
        Set(ByVal value As IEnumerable(Of AtividadeAnexo))
            Me._Anexos = value
        End Set
    End Property


    <DMPProperty("ATV_C_IDENTIFIER")> _
    Public Overridable Property Identifier() As String Implements DrataVia.WFWorkflow.Objects.Abstractions.IActivity.Identifier
        Get
            Return Me._Identifier
        End Get
        Set(ByVal value As String)
            Me._Identifier = value
        End Set
    End Property

    ''' <summary>
    ''' The setting is mapped to a column but is Protected. Outside code reaches it only through the
    ''' read, write and clear methods below.
    ''' </summary>
    <DMPProperty("ATV_C_CONFIGURATION")> _
    Protected Overridable Property Configuracao() As String
        Get
            Return Me._Configuracao
        End Get
        Set(ByVal value As String)
            Me._Configuracao = value
        End Set
    End Property

    ''' <summary>
    ''' Identificador do componente de ativiade
    ''' </summary>
    Public Overridable Property ComponentIdentifier() As String Implements DrataVia.WFWorkflow.Objects.Abstractions.IActivity.ComponentIdentifier
        Get
            Return Me._ModuloGUID
        End Get
        Set(ByVal value As String)
            Me._ModuloGUID = value
        End Set
    End Property

    ''' <summary>
    ''' GUID do módulo da atividade (o mesmo valor de ComponentIdentifier); é gravado na exportação
    ''' e lido na importação.
    ''' </summary>
    Public Overridable Property ModuloGUID() As String
        Get
            Return Me._ModuloGUID
        End Get
        Set(ByVal value As String)
            Me._ModuloGUID = value
        End Set
    End Property

    ''' <summary>
    ''' Identificador do nó pai da atividade no arquivo de importação; usado quando o PartId não vem
    ''' preenchido. Não é mapeado.
    ''' </summary>
    Public Overridable Property ParentGUID() As String


    ''' <summary>
    ''' Every new instance starts with a fresh GUID string as Identifier. Any other identifier has
    ''' to be assigned after construction.
    ''' </summary>
    Public Sub New()
        Me.Identifier = Guid.NewGuid().ToString()
    End Sub

    ''' <summary>
    ''' Compares Id only, so all unsaved activities with Id 0 are equal, and GetHashCode matches
    ''' this.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Return obj IsNot Nothing AndAlso TypeOf obj Is Atividade AndAlso CType(obj, Atividade).Id = Me.Id
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return Me.Id
    End Function

    ''' <summary>
    ''' Indica o nome do XML que contém as configurações do objeto
    ''' </summary>
    Public Overridable ReadOnly Property XMLRootName() As String
        Get
            ' A subclass can change the root name used when GravaConfiguracao starts a new
            ' document. The readers never check the root name.
            Return "ACTIVITYCONFIG"
        End Get
    End Property


    ''' <summary>
    ''' Recuperação de valor de atributos dinâmicos.
    ''' </summary>
    ''' <typeparam name="T">Tipo de dado esperado</typeparam>
    ''' <param name="propriedade">Nome da propriedade</param>
    ''' <param name="valorPadrao">Valor padrão, em caso de não estar definido</param>
    Public Overridable Function LeConfiguracao(Of T)(ByVal propriedade As String, ByVal valorPadrao As T) As T
        ' Nothing and empty strings return the default without parsing. Otherwise the first child
        ' whose name matches exactly, case included, wins. Nullable targets are unwrapped so that
        ' Convert.ChangeType gets a concrete type. For example, with T = Integer? and
        ' <Prazo>5</Prazo>, typeValue becomes Integer, and 5 is returned as Integer?. A parse or
        ' conversion failure also returns valorPadrao.
        If String.IsNullOrEmpty(Me.Configuracao) Then
            Return valorPadrao
        End If
        Dim typeValue As Type = GetType(T)
        Try
            Dim configDoc As New XmlDocument
            configDoc.LoadXml(Me.Configuracao)
            ' Settings are the children of the document's first node. When the text was written by
            ' GravaConfiguracao, that node is the XMLRootName element.
            For Each s As XmlNode In configDoc.ChildNodes(0).ChildNodes
                If s.Name = propriedade Then
                    If typeValue.IsGenericType AndAlso typeValue.GetGenericTypeDefinition() = GetType(Nullable(Of )) Then
                        typeValue = Nullable.GetUnderlyingType(typeValue)
                    End If
                    Return CType(Convert.ChangeType(CType(DrataVia.Library.Objects.GetObjectFromString(typeValue, Configuration.SettingsSerializeAs.String, s.InnerText), Object), typeValue), T)
                End If
            Next
            Return valorPadrao
        Catch e As System.Exception
            Return valorPadrao
        End Try
    End Function


    ''' <summary>
    ''' Returns the setting names in document order. Nothing, empty or unparseable text gives an
    ''' empty list rather than Nothing.
    ''' </summary>
    Public Overridable Function ListConfigs() As List(Of String)
        Dim result As New List(Of String)
        If String.IsNullOrEmpty(Me.Configuracao) Then
            Return result
        End If
        Dim configDoc As XmlDocument
        Try
            configDoc = New XmlDocument
            configDoc.LoadXml(Me.Configuracao)
            For Each s As XmlNode In configDoc.ChildNodes(0).ChildNodes
                result.Add(s.Name)
            Next
            Return result
        Catch e As Exception
            Return result
        End Try
    End Function

    <Obsolete("Utilize o overload tipado deste método. { LeConfiguracao(Of T)... }")> _
    Public Overridable Function LeConfiguracao(ByVal propriedade As String, ByVal valorDefault As Object) As Object
        If String.IsNullOrEmpty(Me.Configuracao) Then
            Return valorDefault
        End If
        Dim configDoc As XmlDocument
        Try
            configDoc = New XmlDocument
            configDoc.LoadXml(Me.Configuracao)
            For Each s As XmlNode In configDoc.ChildNodes(0).ChildNodes
                If s.Name = propriedade Then
                    Return DrataVia.Library.Objects.GetObjectFromString(valorDefault.GetType(), Configuration.SettingsSerializeAs.String, s.InnerText)
                End If
            Next
            Return valorDefault
        Catch e As System.Exception
            Return valorDefault
        End Try
    End Function

    ''' <summary>
    ''' Starts either from the stored XML or from a new root element, then updates the first element
    ''' with a matching name or appends a new one. Without the Try used by the readers, malformed
    ''' stored text or an invalid element name throws here. An existing element is updated with
    ''' ConvertObjectToString, while a new element gets CStr(valor).
    ''' </summary>
    Public Overridable Sub GravaConfiguracao(ByVal propriedade As String, ByVal valor As Object)
        Dim configDoc As New XmlDocument
        If String.IsNullOrEmpty(Me.Configuracao) Then
            Dim elemRoot As XmlElement = configDoc.CreateElement(Me.XMLRootName)
            configDoc.AppendChild(elemRoot)
        Else
            configDoc.LoadXml(Me.Configuracao)
        End If
        Dim localFound As Boolean = False
        For Each node As XmlNode In configDoc.ChildNodes(0).ChildNodes
            If node.Name = propriedade Then
                node.InnerText = DrataVia.Library.Objects.ConvertObjectToString(valor, Configuration.SettingsSerializeAs.String)
                localFound = True
                Exit For
            End If
        Next
        If Not localFound Then
            Dim novoItem As XmlElement = configDoc.CreateElement(propriedade)
            Dim novoNode As XmlNode = configDoc.CreateTextNode(CStr(valor))
            novoItem.AppendChild(novoNode)

            configDoc.ChildNodes(0).AppendChild(novoItem)
        End If
        ' The whole document is written to a string, which replaces Configuracao completely.
        Dim output As New System.IO.StringWriter()
        Dim writer As New XmlTextWriter(output)
        configDoc.WriteTo(writer)
        Me.Configuracao = output.ToString
    End Sub


    ''' <summary>
    ''' After clearing, the readers return their defaults and the next write starts a new root.
    ''' </summary>
    Public Overridable Sub ClearConfig()
        Me.Configuracao = String.Empty
    End Sub

    'ActivityDefinition

    Public Overridable ReadOnly Property Dependencies As System.Collections.Generic.IEnumerable(Of String) Implements IActivity.Dependencies
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    <JsonIgnore()> _
    Public Overridable ReadOnly Property Attachments As System.Collections.Generic.IEnumerable(Of IActivityAttachmentDef) Implements IActivity.Attachments
        Get
            ' Reads _Anexos directly, so items keep their stored order rather than the alias order
            ' used by Anexos. An unset or empty list gives Nothing, not an empty array.
            Return If(_Anexos IsNot Nothing AndAlso _Anexos.Any(), (From a In _Anexos Select ToAttDef(a)).ToArray(), Nothing)
        End Get
    End Property

    ''' <summary>
    ''' Conversor de AtividadeAnexo para ActivityAttDef
    ''' </summary>
    Public Overridable Function ToAttDef(ByVal attanx As AtividadeAnexo) As ActivityAttDef
        ' IsExternalFile is True for every TipoAnexo other than Dados. Identifier is always empty,
        ' and FlowId comes from this activity rather than from the attachment.
        Return New ActivityAttDef With {.Alias = attanx.AliasAnexo, .FlowId = FlowId, .Id = attanx.Id, .Identifier = "", .IsExternalFile = Not attanx.TipoAnexo = Constantes.TipoAnexo.Dados, .Title = attanx.Nome}
    End Function


    ''' <summary>
    ''' Lista de saídas possíveis
    ''' </summary>
    Public Overridable ReadOnly Property Exits As System.Collections.Generic.IEnumerable(Of IActivityExit) Implements IActivity.Exits
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Overridable Sub ClearAttachments() Implements IActivity.ClearAttachments
        Throw New NotImplementedException()
    End Sub

    Public Overridable Sub SaveFileAttachmentDef(ByVal title As String, ByVal [alias] As String) Implements IActivity.SaveFileAttachmentDef
        Throw New NotImplementedException()
    End Sub

    Public Overridable Sub SaveDataAttachmentDef(ByVal title As String, ByVal [alias] As String, ByVal fieldTitle As String, ByVal fieldName As String, ByVal fieldType As SchemaPropertyType) Implements IActivity.SaveDataAttachmentDef
        Throw New NotImplementedException()
    End Sub

    Public Overridable Sub SaveDataAttachmentDef(ByVal title As String, ByVal [alias] As String, ByVal attachmentType As Type) Implements IActivity.SaveDataAttachmentDef
        Throw New NotImplementedException()
    End Sub

    Public Overridable Sub SaveDataAttachmentDef(ByVal title As String, ByVal [alias] As String, ByVal fields As System.Collections.Generic.IEnumerable(Of SchemaProperty)) Implements IActivity.SaveDataAttachmentDef
        Throw New NotImplementedException()
    End Sub

    Public Overridable Sub RemoveAttachmentDef(ByVal [alias] As String) Implements IActivity.RemoveAttachmentDef
        Throw New NotImplementedException()
    End Sub

    Public Overridable Sub ClearExits() Implements IActivity.ClearExits
        Throw New NotImplementedException()
    End Sub

    Public Overridable Sub AddExit(ByVal title As String, ByVal tooltip As String) Implements IActivity.AddExit
        Throw New NotImplementedException()
    End Sub

    Public Overridable Sub RemoveExit(ByVal title As String) Implements IActivity.RemoveExit
        Throw New NotImplementedException()
    End Sub
End Class
