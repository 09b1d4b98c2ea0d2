' Generates the text of a Visual Basic class for an .ascx control from a ClassTemplateAscx XML
' template and a form document that lists its objects. ParserTemplateAscxVB appends template
' sections in a fixed order and inserts one protected-member declaration for each form object. The
' Format strategy decides each member's type and name. Format starts as ParserFormatAscxVB and can
' be replaced through the property before parsing.
Imports System.Text
Imports System.Xml

Public Class ParserAscxVB

#Region "MEMBERS"

    Dim objFormat As IParserFormatAscxVB

#End Region

#Region "SHARED PROPERTIES"

#End Region

#Region "INSTANCE PROPERTIES"

    Public Property Format() As IParserFormatAscxVB
        Get
            Return objFormat
        End Get
        Set(ByVal value As IParserFormatAscxVB)
            objFormat = value
        End Set
    End Property

#End Region

#Region "FUNCTIONS"

#End Region

#Region "CONSTRUCTORS"

    Public Sub New()
        objFormat = New ParserFormatAscxVB()
    End Sub

#End Region

#Region "SHARED METHODS"

#End Region

#Region "PRIVATE SHARED METHODS"

#End Region

#Region "PUBLIC METHODS"

#End Region

#Region "INSTANCE METHODS"

    ''' <summary>
    ''' Output order is Imports, HeaderClass, HeaderFormDesigner, one item per object,
    ''' FooterFormDesigner, GlobalItemClass, every ClassMember, then FooterClass. The optional
    ''' sections are skipped when they are absent from ClassTemplateAscx.
    ''' </summary>
    Public Function ParserTemplateAscxVB(ByVal ClassName As String, ByVal XmlDocumentObject As XmlDocument, ByVal pobjXMLTemplate As XmlDocument) As String

        'Criando um objeto arraylist para receber as linhas do arquivo
        Dim stbTemplate As New StringBuilder

        Dim objXmlNode As XmlNode

        ' Runs once for each Imports element anywhere in the template, and each pass appends the
        ' text of the ClassTemplateAscx/Imports child.
        For Each objXmlNode In pobjXMLTemplate.GetElementsByTagName("Imports")
            stbTemplate.Append(pobjXMLTemplate("ClassTemplateAscx")("Imports").InnerText)
            stbTemplate.Append(Environment.NewLine)
        Next

        'HeaderClass
        If pobjXMLTemplate("ClassTemplateAscx")("HeaderClass") IsNot Nothing Then
            stbTemplate.Append(pobjXMLTemplate("ClassTemplateAscx")("HeaderClass").InnerText)
            ' StringBuilder.Replace works on the whole buffer, so any %%ClassName%% in the Imports
            ' text appended above is replaced too.
            stbTemplate.Replace("%%ClassName%%", ClassName)
            stbTemplate.Append(Environment.NewLine)
        End If

        'Header FormDesigner
        If pobjXMLTemplate("ClassTemplateAscx")("HeaderFormDesigner") IsNot Nothing Then
            stbTemplate.Append(pobjXMLTemplate("ClassTemplateAscx")("HeaderFormDesigner").InnerText)
            stbTemplate.Append(Environment.NewLine)
        End If

        'Itens Object
        For Each objXmlNode In XmlDocumentObject.GetElementsByTagName("Objetos").Item(0).ChildNodes
            If objXmlNode.Item("Tipo") IsNot Nothing Then
                Dim objType As Type = Format.GetTypeProtectedName(objXmlNode.Item("Tipo").InnerText)
                stbTemplate.Append(pobjXMLTemplate("ClassTemplateAscx")("ItemProtectedFormDesigner").InnerText)
                ' The placeholders are replaced right after each append, so only the newest item
                ' still holds %%ProtectedName%% and %%ProtectedType%% and earlier items keep their
                ' own values.
                stbTemplate.Replace("%%ProtectedName%%", Format.FormatProtectedName(objXmlNode.Name, objType))
                stbTemplate.Replace("%%ProtectedType%%", objType.FullName)
                stbTemplate.Append(Environment.NewLine)
            End If
        Next

        'Footer FormDesigner
        If pobjXMLTemplate("ClassTemplateAscx")("FooterFormDesigner") IsNot Nothing Then
            stbTemplate.Append(pobjXMLTemplate("ClassTemplateAscx")("FooterFormDesigner").InnerText)
            stbTemplate.Append(Environment.NewLine)
        End If

        'GlobalClass
        If pobjXMLTemplate("ClassTemplateAscx")("GlobalItemClass") IsNot Nothing Then
            stbTemplate.Append(pobjXMLTemplate("ClassTemplateAscx")("GlobalItemClass").InnerText)
            stbTemplate.Append(Environment.NewLine)
        End If

        'Funções ou demais variáveis que vierem ser declaradas no início do fonte
        For Each objXmlNode In pobjXMLTemplate.GetElementsByTagName("ClassMember")
            If objXmlNode IsNot Nothing Then
                stbTemplate.Append(objXmlNode.InnerText)
                stbTemplate.Append(Environment.NewLine)
            End If
        Next

        'FooterClass
        If pobjXMLTemplate("ClassTemplateAscx")("FooterClass") IsNot Nothing Then
            stbTemplate.Append(pobjXMLTemplate("ClassTemplateAscx")("FooterClass").InnerText)
            stbTemplate.Append(Environment.NewLine)
        End If

        Return stbTemplate.ToString

    End Function

#End Region

End Class
