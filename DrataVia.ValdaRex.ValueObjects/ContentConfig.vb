Imports System.Web
Imports System.Xml.Linq
Imports DrataVia.DataMapper.DMPAttributes

''' <summary>
''' Class containing information of content placed in portal pages (portlets, html, etc).
''' </summary>
<DMPTableClass("ValdaRex", "WPCCF_CONTENT_CONFIG")> _
<Serializable()> _
Public Class ContentConfig

    Private _contentArea As String
    Private _parentArea As String
    Private _title As String
    Private _readers As String
    Private _editors As String
    Private _borderColor As String
    Private _bgColor As String
    Private _height As String
    Private _width As String
    Private _metaValues As String
    Private _ContentInfo As Content

    ''' <summary>
    ''' Content identifier.
    ''' </summary>
    <DMPIdProperty("CCF_N_CTT_N_ID", 0, True)> _
    Public Overridable Property ContentId As Integer

    ''' <summary>
    ''' Identifier of container (wizard step or simple type div/panel element) associated to this content instance.
    ''' </summary>
    <DMPProperty("CCF_N_CNT_N_ID", 0)> _
    Public Overridable Property ContainerId As Integer

    ''' <summary>
    ''' Identifier of page area in master page where this instance is applied.
    ''' </summary>
    <DMPProperty("CCF_C_PAGEAREA", 0)> _
    Public Overridable Property ContentArea As String
        Get
            ' ContentArea, ParentArea, Title, BorderColor, BgColor, Width, Height and MetaValues
            ' all read "" when unset.
            Return If(_contentArea, String.Empty)
        End Get
        Set(value As String)
            _contentArea = value
        End Set
    End Property

    ''' <summary>
    ''' Identifer of page top area of page. Container column identifier, top page element identifier like a tabset control, for example.
    ''' </summary>
    <DMPProperty("CCF_C_PARENTAREA", 0)> _
    Public Overridable Property ParentArea As String
        Get
            Return If(_parentArea, String.Empty)
        End Get
        Set(value As String)
            _parentArea = value
        End Set
    End Property

    ''' <summary>
    ''' Instance sequential order inside the page or a containing stack of elements (wizard steps, for example).
    ''' </summary>
    <DMPProperty("CCF_N_ORDER", 0)> _
    Public Overridable Property Order As Integer

    ''' <summary>
    ''' Portal page instance title shown to the final user only in portlet templates capable of show titles.
    ''' </summary>
    <DMPProperty("CCF_C_TITLE", 0)> _
    Public Overridable Property Title As String
        Get
            Return If(_title, String.Empty)
        End Get
        Set(value As String)
            _title = value
        End Set
    End Property

    ''' <summary>
    ''' Comma separated list th readers.
    ''' </summary>
    <DMPProperty("CCF_C_READERS", 0)> _
    Public Overridable Property Readers As String
        Get
            ' Leading and trailing whitespace is removed on read only; the stored value keeps it.
            ' An unset list reads as "".
            Return If(_readers, String.Empty).Trim
        End Get
        Set(value As String)
            _readers = value
        End Set
    End Property

    ''' <summary>
    ''' Comma separated list of editors.
    ''' </summary>
    <DMPProperty("CCF_C_EDITORS", 0)> _
    Public Overridable Property Editors As String
        Get
            Return If(_editors, String.Empty).Trim
        End Get
        Set(value As String)
            _editors = value
        End Set
    End Property

    ''' <summary>
    ''' Porttel box type div border color.
    ''' </summary>
    <DMPProperty("CCF_C_BORDERCOLOR")>
    Public Overridable Property BorderColor As String
        Get
            Return If(_borderColor, String.Empty)
        End Get
        Set(value As String)
            _borderColor = value
        End Set
    End Property

    ''' <summary>
    ''' Portlet box type div background color.
    ''' </summary>
    <DMPProperty("CCF_C_BGCOLOR")>
    Public Overridable Property BgColor As String
        Get
            Return If(_bgColor, String.Empty)
        End Get
        Set(value As String)
            _bgColor = value
        End Set
    End Property

    ''' <summary>
    ''' Starting validity date. If null, stars since always.
    ''' </summary>
    <DMPProperty("CCF_C_STARTDATE")>
    Public Overridable Property StartDate As Date?

    ''' <summary>
    ''' End date. If null content will be never expired.
    ''' </summary>
    <DMPProperty("CCF_C_ENDDATE")>
    Public Overridable Property EndDate As Date?

    ''' <summary>
    ''' Indicates if the change to content can be applied without approval or not.
    ''' </summary>
    <DMPProperty("CCF_N_BYPASSAPPROVAL")>
    Public Overridable Property BypassApproval As Boolean

    ''' <summary>
    ''' If changes were made to this content instance, even if metadata changes. Changes not yet in production.
    ''' </summary>
    <DMPProperty("CCF_N_CHANGED")>
    Public Overridable Property Changed As Boolean

    ''' <summary>
    ''' Indicates if the content instance is intended only to this portal context. If true it will be never replicated in other working versions of the portal.
    ''' </summary>
    <DMPProperty("CCF_N_LOCALONLY")>
    Public Overridable Property LocalOnly As Boolean

    ''' <summary>
    ''' Indicates if the next do the time portal is published in test environment, this content content will be deleted.
    ''' </summary>
    <DMPProperty("CCF_N_DELETENEXTPUBLISH")>
    Public Overridable Property DeleteNextPublish As Boolean

    ''' <summary>
    ''' Indicates if this portal el is shown to the user in print mode. If not, it will be invisible.
    ''' </summary>
    <DMPProperty("CCF_N_SHOWINPRINTMODE")>
    Public Overridable Property ShowinPrintMode As Boolean

#Region "Dimensoes do portlet"
    ''' <summary>
    ''' Dimensions da caixa do portlet. Nem sempre será verificado, por exemplo em controle tabulados o próprio painel adapta
    ''' as dimensões de seus containeres de conteúdo.
    ''' </summary>
    <DMPProperty("CCF_C_WIDTH")>
    Public Overridable Property Width As String
        Get
            Return If(_width, String.Empty)
        End Get
        Set(value As String)
            _width = value
        End Set
    End Property

    <DMPProperty("CCF_C_HEIGHT")>
    Public Overridable Property Height As String
        Get
            Return If(_height, String.Empty)
        End Get
        Set(value As String)
            _height = value
        End Set
    End Property
#End Region

    <DMPProperty("CCF_C_METAVALUES")>
    Public Overridable Property MetaValues As String
        Get
            Return If(_metaValues, String.Empty)
        End Get
        Set(value As String)
            _metaValues = value
        End Set
    End Property

    ''' <summary>
    ''' Not defaulted, so it stays Nothing until assigned.
    ''' </summary>
    <DMPOneToOne(GetType(Content))>
    Public Overridable Property ContentInfo As Content
        Get
            Return _ContentInfo
        End Get
        Set(value As Content)
            _ContentInfo = value
        End Set
    End Property

    <DMPProperty("CCF_N_COLLAPSED")>
    Public Overridable Property Collapsed As Boolean

    ''' <summary>
    ''' Auto-property without the empty-string guard, so it reads Nothing until set.
    ''' </summary>
    <DMPProperty("CCF_C_INDEX")>
    Public Overridable Property ContentIndex As String

    ''' <summary>
    ''' Not a column of its own. The value lives as the css-class attribute inside ContentMetadata,
    ''' so setting it rewrites that XML.
    ''' </summary>
    Public Overridable Property CssClass As String
        Get
            Return GetMetaValue("css-class", String.Empty)
        End Get
        Set(value As String)
            SetMetaValue("css-class", value)
        End Set
    End Property

    ''' <summary>
    ''' Returns fallback when ContentMetadata is blank or fails to parse. Parse errors are swallowed
    ''' rather than raised.
    ''' </summary>
    Private Function GetMetaValue(key As String, fallback As String) As String
        Dim rc As String = fallback
        ' Locking the instance keeps this read from interleaving with SetMetaValue on the same
        ' object.
        SyncLock Me
            Try
                If Not String.IsNullOrWhiteSpace(ContentMetadata) Then
                    Dim root As XElement = XElement.Parse(ContentMetadata)
                    ' The key is looked up only as an attribute of the root element, never in
                    ' child elements.
                    rc = If(If(root IsNot Nothing, root.Attributes(XName.Get(key)).FirstOrDefault?.Value, Nothing), fallback)
                End If
            Catch ex As Exception
            End Try
        End SyncLock

        Return rc
    End Function

    ''' <summary>
    ''' Adds or replaces one attribute on the metadata root and writes the XML back to
    ''' ContentMetadata. Any exception before that write leaves ContentMetadata as it was.
    ''' </summary>
    Private Sub SetMetaValue(key As String, value As String)
        SyncLock Me
            Try
                Dim root As XElement = Nothing
                ' Metadata that is blank or does not parse is replaced by a new empty
                ' content-metadata root, so its earlier contents are dropped on write.
                If Not String.IsNullOrWhiteSpace(ContentMetadata) Then
                    Try
                        root = XElement.Parse(ContentMetadata)
                    Catch ex As Exception
                    End Try
                End If
                root = If(root, New XElement("content-metadata"))

                Dim att As XAttribute = root.Attributes(XName.Get(key)).FirstOrDefault
                If att IsNot Nothing Then
                    att.Value = value
                Else
                    ' A Nothing value is stored as an empty attribute.
                    root.Add(New XAttribute(key, If(value, String.Empty)))
                End If
                ' Output is on a single line. For example, setting css-class to "box" on blank
                ' metadata yields <content-metadata css-class="box" />.
                ContentMetadata = root.ToString(SaveOptions.DisableFormatting)
            Catch ex As Exception
            End Try
        End SyncLock
    End Sub


#Region "Metadados portal"
    ''' <summary>
    ''' Este campo vai guardar os metadados do portal em xml, facilitando a extensão dos metadados.
    ''' É possível com essa estrutura criar qualquer tipo de estrutura hierárquica e complexa
    ''' em formato xml.
    ''' </summary>
    <DMPProperty("CCF_C_CONTENT_METADATA")>
    Public Overridable Property ContentMetadata As String
#End Region

    Public Overrides Function Equals(obj As Object) As Boolean
        ' Requires the exact runtime type, so an instance of a derived class never equals a
        ' ContentConfig here.
        If obj Is Nothing OrElse obj.GetType IsNot GetType(ContentConfig) Then Return False

        If ContentId = DirectCast(obj, ContentConfig).ContentId Then Return True

        Return False
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' The hash is the id, consistent with Equals.
        Return ContentId
    End Function
End Class
