' Persistable PDF-creation settings for an activity, tagged with the MWPDF_PDFCREATOR table name,
' holding a file name, an access list and a configuration string. Parameters is a typed view over
' Configuracao rather than a stored value of its own. Its getter parses the XML in Configuracao
' into FieldConfig pairs through ReadString, and its setter rebuilds that XML through ToXElement.
' AtividadeId alone decides equality and hashing.
Imports DrataVia.Framework
Imports DrataVia.Framework.Core
Imports DrataVia.DataMapper.DMP
Imports DrataVia.DataMapper.DMP.DMPConstants
Imports DrataVia.DataMapper.DMPAttributes

<Serializable()>
<DMPTableClass("WFWorkflow", "MWPDF_PDFCREATOR")>
Public Class PDFCreator
#Region "Methods"

    Public Sub New()
    End Sub

#End Region

#Region "Properties"
    Private _AtividadeId As Integer

    <DMPIdProperty("PDF_N_ATV_N_CODIGO", Nothing, True)>
    Public Property AtividadeId() As Integer
        Get
            Return _AtividadeId
        End Get
        Set(ByVal value As Integer)
            _AtividadeId = value
        End Set
    End Property


    Private _FileName As String

    <DMPProperty("PDF_C_FILENAME", Nothing, Nothing, False, False)>
    Public Property FileName() As String
        Get
            Return _FileName
        End Get
        Set(ByVal value As String)
            _FileName = value
        End Set
    End Property

    Private _Configuracao As String

    <DMPProperty("PDF_C_CONFIG", Nothing, Nothing, False, False)>
    Public Property Configuracao() As String
        Get
            Return _Configuracao
        End Get
        Set(ByVal value As String)
            _Configuracao = value
        End Set
    End Property

    ''' <summary>
    ''' Each read parses Configuracao afresh and returns a new list, so edits to the returned list
    ''' are lost unless the list is assigned back. A null or whitespace Configuracao yields Nothing.
    ''' Otherwise it must be well-formed XML, or XElement.Parse throws.
    ''' </summary>
    Public Property Parameters() As List(Of FieldConfig)
        Get
            If Not String.IsNullOrWhiteSpace(Configuracao) Then
                Dim doc As XElement = XElement.Parse(Configuracao)
                If Not doc Is Nothing Then
                    ' Descendants finds PARAMETER elements at any depth, not only those directly
                    ' under the root.
                    Return (
                    From item In doc.Descendants("PARAMETER")
                    Select New FieldConfig() With
                            {.FieldName = ReadString(item, "Name"),
                             .FieldValue = ReadString(item, "Value")
                            }).ToList()
                End If
            End If

            Return Nothing
        End Get
        Set(value As List(Of FieldConfig))
            ' An empty or missing list stores String.Empty, which the getter then reads back as
            ' Nothing rather than as an empty list.
            If value Is Nothing OrElse value.Count = 0 Then
                Configuracao = String.Empty
                Return
            End If
            ' Example: one FieldConfig with FieldName "Copies" and FieldValue "2" is stored as a
            ' PARAMETERS root holding <PARAMETER Name="Copies" Value="2" />.
            Dim doc As XElement = New XElement("PARAMETERS",
            (From n In value Select ToXElement(n)))
            Configuracao = doc.ToString
        End Set
    End Property
    ''' <summary>
    ''' A missing attribute reads as String.Empty, so a PARAMETER lacking Value still produces an
    ''' entry with an empty FieldValue.
    ''' </summary>
    Private Function ReadString(ByVal item As XElement, name As String) As String
        Dim result As String = String.Empty
        Dim fieldAttribute As XAttribute = item.Attribute(name)
        If Not fieldAttribute Is Nothing Then result = If(fieldAttribute.Value Is Nothing, String.Empty, fieldAttribute.Value)
        Return result
    End Function

    ''' <summary>
    ''' FieldName and FieldValue must not be Nothing, because the XAttribute constructor throws
    ''' ArgumentNullException for a null value.
    ''' </summary>
    Private Function ToXElement(ByVal item As FieldConfig) As XElement
        Return New XElement("PARAMETER",
                New XAttribute("Name", item.FieldName),
                New XAttribute("Value", item.FieldValue)
               )
    End Function

    <DMPProperty("PDF_C_LISTAACESSO", Nothing, Nothing, False, False)>
    Public Property ListaAcesso As String
#End Region

    Public Overrides Function Equals(obj As Object) As Boolean

        If AtividadeId = CType(obj, PDFCreator).AtividadeId Then

            Equals = True
        Else
            Equals = False

        End If

    End Function

    Public Overrides Function GetHashCode() As Integer
        GetHashCode = AtividadeId
    End Function

    <Serializable>
    Public Class FieldConfig
        Public FieldName As String
        Public FieldValue As String
    End Class

End Class
