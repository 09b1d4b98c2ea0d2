' Writes an .ascx prototype file for a form by filling three sections of the ASCX-include XML
' template with the form's alias and id. GenerateAscxProtoType looks up the alias, then asks the
' header, member and footer builders for their text in that order. It appends a trace comment when
' a web request is present and writes the result. Each builder reads its section through
' GetTextFromSelectNodes, which logs and rethrows failures. GenerateAscxProtoType catches and logs
' them again, so a template error leaves no file written.
Imports System.Web
Imports DrataVia.Monitoring
Imports DrataVia.SelbeRa.Management
Imports DrataVia.SelbeRa.Toolbox
Imports System.Text
Imports System.Xml

Public Class ParserAscxProtoType

#Region "MEMBERS"

    Private intFormID As Integer
    ''' <summary>
    ''' Both fields are set once by the constructor. FilePath is prefixed to the file name by plain
    ''' concatenation, so it should end with a directory separator.
    ''' </summary>
    Private strFilePath As String

#End Region

#Region "SHARED PROPERTIES"

#End Region

#Region "INSTANCE PROPERTIES"

#End Region

#Region "FUNCTIONS"

#End Region

#Region "CONSTRUCTORS"

#End Region

#Region "SHARED METHODS"

    Public Sub New(FormID As Integer, FilePath As String)

        Me.intFormID = FormID
        Me.strFilePath = FilePath

    End Sub

#End Region

#Region "PRIVATE SHARED METHODS"

#End Region

#Region "PUBLIC METHODS"

#End Region

#Region "INSTANCE METHODS"

    ''' <summary>
    ''' Always returns an empty string, because strReturn is never assigned. The outcome shows only
    ''' in the file written or in the logged error.
    ''' </summary>
    Public Function GenerateAscxProtoType() As String

        Dim strReturn As String = ""

        Try

            Dim strClassName As String = ""
            strClassName = (New DLFormulario).GetInfo_FormID(intFormID, DataTools.CurrentUserId).Apelido

            Dim strFile As String = Me.strFilePath
            ' For alias Pedido the file is FilePath & "PedidoProtoType.ascx".
            strFile = strFile & strClassName & "ProtoType.ascx"

            'Create ProtoTipe header
            Dim strConteudo As String = ""
            strConteudo = strConteudo & Me.GetHtmlHeaderClass(strClassName)

            'Create ProtoTipe Atributes
            strConteudo = strConteudo & Me.GetHtmlClassMember(strClassName)

            'Create ProtoTipe footer
            strConteudo = strConteudo & Me.GetHtmlFooterClass(strClassName)
            If HttpContext.Current IsNot Nothing AndAlso HttpContext.Current.Request IsNot Nothing Then
                ' The trace comment records the current user id, the time in the round-trip "o"
                ' format and the client address from the request.
                strConteudo &= $"{Environment.NewLine}<!--(USID [{DataTools.CurrentUserId}] - {DateTime.Now.ToString("o")} - IP [{HttpContext.Current.Request.UserHostAddress}])-->"
            End If

            Toolbox.File.Write(strFile, strConteudo, -1)

        Catch ex As Exception
            Events.Raise(EventTypes.ApplicationError, "SelbeRa.Engine.ParserAscxProtoType.GenerateAscxProtoType", ex.ToString, 105000, Nothing)
        End Try

        Return strReturn

    End Function

    Private Function GetHtmlHeaderClass(pstrApelidoForm As String) As String
        ' Placeholders are replaced in the section text: for alias Pedido and form 7,
        ' %%ClassName%% becomes Pedido and %%FormID%% becomes 7. The two sibling builders below do
        ' the same for their sections.
        Return Me.GetTextFromSelectNodes("TemplateAscxInclude/HtmlHeader").Replace("%%ClassName%%", pstrApelidoForm).Replace("%%FormID%%", intFormID.ToString)
    End Function

    Private Function GetHtmlClassMember(pstrApelidoForm As String) As String
        Return Me.GetTextFromSelectNodes("TemplateAscxInclude/HtmlClassMember").Replace("%%ClassName%%", pstrApelidoForm).Replace("%%FormID%%", intFormID.ToString)
    End Function

    Private Function GetHtmlFooterClass(pstrApelidoForm As String) As String
        Return Me.GetTextFromSelectNodes("TemplateAscxInclude/HtmlFooter").Replace("%%ClassName%%", pstrApelidoForm).Replace("%%FormID%%", intFormID.ToString)
    End Function

    ''' <summary>
    ''' Joins the InnerText of every node matching the XPath. Each call fetches the template
    ''' again. On error it logs and rethrows. Returns empty when nothing
    ''' matched.
    ''' </summary>
    Private Function GetTextFromSelectNodes(strXPath As String) As String

        'Read Template html to add the bind atributes
        Dim stbHtml As New StringBuilder
        Dim objXMLDocument As XmlDocument
        Try

            objXMLDocument = New XmlDocument
            objXMLDocument = Template.GetXMLTemplateASCXInclude

            ' When the XPath matches nothing, the builder stays empty, so the section adds an
            ' empty string.
            If (objXMLDocument.SelectNodes(strXPath) IsNot Nothing) AndAlso (objXMLDocument.SelectNodes(strXPath).Count > 0) Then
                For Each objXMLNode As XmlNode In objXMLDocument.SelectNodes(strXPath)
                    If (objXMLNode IsNot Nothing) Then
                        stbHtml.Append(objXMLNode.InnerText)
                    End If
                Next
            End If

        Catch ex As Exception
            Events.Raise(EventTypes.ApplicationError, "SelbeRa.Engine.ParserAscxProtoType.GetTextFromSelectNodes", ex.ToString, EventCodes.StackList, Nothing)
            Throw
        End Try

        Return stbHtml.ToString
    End Function

#End Region

End Class
