' Converts a form's XML layout file into an ASP.NET user control (.ascx) written to the same
' folder. ParserHTMLToASCX reads the layout, removes CDATA markers and parses it. It then replaces
' img elements, and afterwards div elements, that carry non-empty moditemid and tipo attributes
' with markup built from a per-tipo control template and the form's XMLConfig.xml. During both
' passes two shared ArrayLists collect the namespace declarations to strip and the Register
' directives to prepend. The body is then wrapped with the ASCX template's header, class member,
' footer and Register text, the config and datasource XML are embedded as string literals, PAGE
' elements become asp:Panel tags, and the file is named after the form's Apelido. Failures are
' logged and returned as glossary text instead of being thrown.
Imports System.Text

Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports System.IO
Imports System.Xml
Imports DrataVia.Monitoring
Imports DrataVia.SelbeRa.Structs
Imports DrataVia.SelbeRa.Management
Imports DrataVia.SelbeRa.Management.DataTools
Imports WFMng2005 = DrataVia.SelbeRa.Management
Imports WFToolbox = DrataVia.SelbeRa.Toolbox
Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.ValueObjects

Public Class ParserHTMLAscx

#Region " Propriedades de Classe "
    ''' <summary>
    ''' Form id used for the form lookup and to fill %%FormID%% in the class member text.
    ''' </summary>
    Private intFormID As Integer
    ''' <summary>
    ''' Folder prefix that is joined directly to the file names, so it must already end with a path
    ''' separator.
    ''' </summary>
    Private strFilePath As String
#End Region

#Region " Métodos Públicos "
    ''' <summary>
    ''' Only stores the arguments; no files are read until ParserHTMLToASCX runs.
    ''' </summary>
    Public Sub New(ByVal FormID As Integer, ByVal FilePath As String)
        intFormID = FormID
        strFilePath = FilePath
    End Sub

    ''' <summary>
    ''' Returns an empty string on success, and also when the layout has no img element, in which
    ''' case nothing is written. Any exception from the steps below, including one rethrown by
    ''' GetTagControl, ends up in the Catch and produces the E24 glossary text.
    ''' </summary>
    Public Function ParserHTMLToASCX() As String
        Dim strErro As String = ""
        Try
            Dim strXMLLayout As String = strFilePath & "XMLLayout.xml"
            Dim strXMLEstrutura As String = strFilePath & "XMLConfig.xml"
            Dim strXMLDatasources As String = strFilePath & "XMLDatasources.xml"
            Dim objXMLDoc As New XmlDocument
            Dim strXHTMLContent As String
            strXHTMLContent = WFToolbox.File.Read(strXMLLayout, -1)
            ' Dropping the CDATA markers makes the wrapped markup parse as real elements instead
            ' of a single text node, so the tag searches below can find it.
            strXHTMLContent = strXHTMLContent.Replace("<![CDATA[", "").ToString
            strXHTMLContent = strXHTMLContent.Replace("]]>", "").ToString
            ' XmlConvert.DecodeName turns _xHHHH_ escape sequences back into the characters they
            ' encode before parsing.
            strXHTMLContent = System.Xml.XmlConvert.DecodeName(strXHTMLContent)
            objXMLDoc = WFToolbox.Convert.GetXMLContent(strXHTMLContent)
            ' The whole conversion depends on this img count. A layout that holds only div
            ' controls returns an empty string and writes no file.
            Dim arrRoot As XmlNodeList = objXMLDoc.GetElementsByTagName("img")
            If arrRoot.Count > 0 Then
                Dim objDLForm As New DLFormulario
                Dim strNomeForm As String
                Dim structFormulario As New confFormulario
                ' Apelido becomes both the .ascx file name and the value of every %%ClassName%%
                ' placeholder.
                structFormulario = objDLForm.GetInfo_FormID(intFormID, WFMng2005.DataTools.CurrentUserId)
                strNomeForm = structFormulario.Apelido
                ' Both lists are shared by the img pass and the div pass, so each namespace or
                ' directive is stored once across the two passes.
                Dim arrXMLNS As New ArrayList
                Dim arrRegister As New ArrayList
                ChangeFormObjects(objNodeList:=arrRoot _
                                  , arrXMLNS:=arrXMLNS _
                                  , arrRegister:=arrRegister _
                                  , strXMLEstrutura:=strXMLEstrutura _
                                  , objXHTML:=objXMLDoc)

                ' The div list is queried only after the img elements have been replaced. Any div
                ' produced by an img template is therefore visited too, but it is converted only
                ' if it carries moditemid and tipo.
                arrRoot = objXMLDoc.GetElementsByTagName("div")
                If arrRoot.Count > 0 Then
                    ChangeFormObjects(objNodeList:=arrRoot _
                                      , arrXMLNS:=arrXMLNS _
                                      , arrRegister:=arrRegister _
                                      , strXMLEstrutura:=strXMLEstrutura _
                                      , objXHTML:=objXMLDoc)
                End If

                '-Adiciona a tag Register do toolbox SelbeRa
                Dim IsPresent As Boolean = False
                ' The comparison is an exact string match, so a template Register that differs
                ' only in spacing adds a second copy of the SelbeRa directive.
                For Cont As Integer = 0 To arrRegister.Count - 1
                    If arrRegister(Cont) = "<%@ Register TagPrefix=""SelbeRa"" Namespace=""DrataVia.SelbeRa.ToolBox.Web.UI"" Assembly=""DrataVia.SelbeRa.ToolBox.Web.UI"" %>" Then
                        IsPresent = True
                        Exit For
                    End If
                Next
                If Not IsPresent Then arrRegister.Add("<%@ Register TagPrefix=""SelbeRa"" Namespace=""DrataVia.SelbeRa.ToolBox.Web.UI"" Assembly=""DrataVia.SelbeRa.ToolBox.Web.UI"" %>")

                Dim strFilePathControl As String
                strFilePathControl = strFilePath
                strFilePathControl = strFilePathControl & strNomeForm & ".ascx"

                'Faz Novos Replaces - Cabeçalho
                strXHTMLContent = WFToolbox.Convert.GetBodyContent(objXMLDoc)
                ' Namespace removal runs on the body alone, before header, class member and footer
                ' are added, so template text added later keeps its declarations.
                strXHTMLContent = RemoveXMLNSFromText(arrXMLNS, strXHTMLContent)
                ' The header is prepended, the class member and then the footer are appended, and
                ' Register directives are prepended last so they sit above the header.
                strXHTMLContent = AppendHtmlHeaderFromText(strNomeForm, strXHTMLContent)
                strXHTMLContent = AppendHtmlClassMemberFromText(strNomeForm, strXHTMLContent)
                strXHTMLContent = AppendHtmlFooterFromText(strNomeForm, strXHTMLContent)
                strXHTMLContent = AppendRegisterFromText(strNomeForm, arrRegister, strXHTMLContent)
                ' The %%ReadXMLEstruct%% and %%ReadXMLDataSource%% placeholders in the template
                ' text receive the two XML files as VB string literal content.
                strXHTMLContent = AppendXMLProperty(strXHTMLContent, Template.GetXMLEstrutura(strXMLEstrutura), "%%ReadXMLEstruct%%")
                strXHTMLContent = AppendXMLProperty(strXHTMLContent, Template.GetXMLProcedure(strXMLDatasources), "%%ReadXMLDataSource%%")
                ' Only the all-uppercase and all-lowercase spellings of the PAGES wrapper are
                ' removed.
                strXHTMLContent = strXHTMLContent.Replace("<PAGES>", String.Empty).Replace("<pages>", String.Empty).Replace("</PAGES>", String.Empty).Replace("</pages>", String.Empty).ToString()
                strXHTMLContent = strXHTMLContent.Replace("</PAGE>", "</asp:Panel>").Replace("</page>", "</asp:Panel>").ToString

                ' Lowercase page tags are normalized so the splits below only need to look for
                ' "<PAGE".
                strXHTMLContent = strXHTMLContent.Replace("<page", "<PAGE").Replace("</page", "</PAGE").ToString
                ' Each segment after "<PAGE" starts with a four-digit number and ">". For example,
                ' "<PAGE0003>" gives the segment "0003>...", and that tag becomes an asp:Panel
                ' with id "pnl002", because the number is reduced by one and padded to three
                ' digits. Characters there that are not numeric make CInt throw, which sends
                ' control to the outer Catch.
                Dim _arrPage() As String = Split(strXHTMLContent, "<PAGE")
                For _cont As Integer = 1 To _arrPage.Length - 1
                    strXHTMLContent = strXHTMLContent.Replace("<PAGE" & Left(_arrPage(_cont), 5), String.Concat("<asp:Panel runat=""server"" id=""pnl", (CInt(Left(_arrPage(_cont), 4)) - 1).ToString("000"), """>")).ToString
                Next
                ' Closing tags such as "</PAGE0003>" are matched by their five following
                ' characters and become "</asp:Panel>". Bare "</PAGE>" tags were already handled
                ' above.
                _arrPage = Split(strXHTMLContent, "</PAGE")
                For _cont As Integer = 1 To _arrPage.Length - 1
                    strXHTMLContent = strXHTMLContent.Replace("</PAGE" & Left(_arrPage(_cont), 5), "</asp:Panel>").ToString
                Next

                ' Decodes any _xHHHH_ sequences still present in the assembled text, including
                ' those inside inserted template and config content.
                strXHTMLContent = System.Xml.XmlConvert.DecodeName(strXHTMLContent)
                ' %%FormID%% here takes the id returned by the form lookup, while the class member
                ' text was filled earlier from intFormID.
                strXHTMLContent = strXHTMLContent.Replace("%%FormID%%", structFormulario.Id.ToString).Replace("%%PORTAL%%", DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.Root)

                ' adiciona uma marcação de debug.
                If (System.Web.HttpContext.Current IsNot Nothing) AndAlso (System.Web.HttpContext.Current.Request IsNot Nothing) Then
                    ' Appended only when an HTTP request is present. The trailer holds the user
                    ' id, an ISO 8601 round-trip timestamp from the "o" format, and the client
                    ' address.
                    strXHTMLContent &= String.Format("{0}<!--(USID [{1}] - {2} - IP [{3}])-->", Environment.NewLine, WFMng2005.DataTools.CurrentUserId, System.DateTime.Now.ToString("o"), System.Web.HttpContext.Current.Request.UserHostAddress)
                End If

                WFToolbox.File.Write(strFilePathControl, strXHTMLContent, -1)
            End If

        Catch Exp As System.Exception
            ' The full exception text is logged, while the caller receives only the localized
            ' message.
            Events.Raise(EventTypes.DebugError, "SelbeRa.Engine.ParserHTMLAscx.ParserHTMLAscx", Exp.ToString, EventCodes.SelbeRaEngine, Nothing)
            strErro = SelbeRa.Management.MngGlossary.GetText("E24")
        End Try
        Return strErro
    End Function
#End Region

#Region " Métodos Privados "

    ''' <summary>
    ''' Walks the list backward because GetElementsByTagName returns a live list and each
    ''' ReplaceChild removes a node from it. Going backward also means that descendant divs, which
    ''' follow their ancestor in document order, are converted before the ancestor copies its inner
    ''' markup.
    ''' </summary>
    Private Sub ChangeFormObjects(ByRef objNodeList As XmlNodeList, ByRef arrXMLNS As ArrayList, ByRef arrRegister As ArrayList, ByVal strXMLEstrutura As String, ByRef objXHTML As XmlDocument)
        Dim objNode As XmlNode
        Dim objXMLAttrItemID As XmlAttribute
        Dim objXMLAttrTipo As XmlAttribute
        Dim objXMLAttrID As XmlAttribute
        Dim objXMLAttrWidth As XmlAttribute
        Dim objXMLAttrHeight As XmlAttribute
        Dim objXMLAttrStyle As XmlAttribute


        For Cont As Integer = objNodeList.Count - 1 To 0 Step -1
            objNode = objNodeList.Item(Cont)
            objXMLAttrItemID = objNode.Attributes("moditemid")
            objXMLAttrTipo = objNode.Attributes("tipo")
            objXMLAttrID = objNode.Attributes("id")

            objXMLAttrWidth = objNode.Attributes("width")
            objXMLAttrHeight = objNode.Attributes("height")
            objXMLAttrStyle = objNode.Attributes("style")

            ' The width and height attributes are defaults that a width or height declaration in
            ' the style attribute overrides.
            Dim strWidth As String = If(objXMLAttrWidth Is Nothing, "", objXMLAttrWidth.Value)

            Dim strStyle As String
            Dim strHeigth As String = If(objXMLAttrHeight Is Nothing, "", objXMLAttrHeight.Value)
            Dim strStylePosicao As Integer

            If objXMLAttrStyle Is Nothing Then
                strStyle = ""
            Else
                strStyle = objXMLAttrStyle.Value
                ' Example: the style "top:10px; height: 20px; color:red" gives the height "20PX"
                ' and the remaining style "top:10px;  color:red". Upper-casing also turns the unit
                ' into capitals.
                strStylePosicao = IndexOfStyleProperty(strStyle, "HEIGHT:")
                If strStylePosicao > -1 Then
                    strHeigth = strStyle.Substring(strStylePosicao)
                    strStyle = strStyle.Substring(0, strStylePosicao)
                    strStylePosicao = strHeigth.IndexOf(";")
                    If strStylePosicao > -1 Then
                        strStyle &= strHeigth.Substring(strStylePosicao + 1)
                        strHeigth = strHeigth.Substring(0, strStylePosicao)

                    End If
                    strHeigth = strHeigth.ToUpper.Replace(":", String.Empty).Replace(";", String.Empty).Replace(" ", String.Empty).Replace("HEIGHT", String.Empty)

                End If

                ' Width is pulled from the style already shortened by the height step, using the
                ' same cut-and-rejoin logic.
                strStylePosicao = IndexOfStyleProperty(strStyle, "WIDTH:")
                If strStylePosicao > -1 Then
                    strWidth = strStyle.Substring(strStylePosicao)
                    strStyle = strStyle.Substring(0, strStylePosicao)
                    strStylePosicao = strWidth.IndexOf(";")
                    If strStylePosicao > -1 Then
                        strStyle &= strWidth.Substring(strStylePosicao + 1)
                        strWidth = strWidth.Substring(0, strStylePosicao)

                    End If
                    strWidth = strWidth.ToUpper.Replace(":", String.Empty).Replace(";", String.Empty).Replace(" ", String.Empty).Replace("WIDTH", String.Empty)

                End If

            End If


            ' Elements missing either attribute are left in place, as are elements with an empty
            ' id.
            If CheckControl(pobjItemID:=objXMLAttrItemID, pobjTipo:=objXMLAttrTipo) Then
                If Not objXMLAttrID Is Nothing Then
                    If Not String.IsNullOrWhiteSpace(objXMLAttrID.Value) Then
                        Dim strTagControl As String = GetTagControl(pstrID:=objXMLAttrID.Value _
                                                                    , pstrTipo:=objXMLAttrTipo.Value _
                                                                    , pstrWidth:=strWidth _
                                                                    , pstrStyle:=strStyle _
                                                                    , pstrArquivoXMLEstrutura:=strXMLEstrutura)

                        ' %%height%% is filled only here, after GetTagControl has filled %%width%%
                        ' and the other placeholders.
                        strTagControl = strTagControl.Replace("%%height%%", strHeigth)

                        ' Namespaces and Register directives are collected only for controls that
                        ' are actually converted.
                        AddXMLNS(parrXMLNS:=arrXMLNS _
                               , pstrTipo:=objXMLAttrTipo.Value)
                        AddRegister(arrRegister, objXMLAttrTipo.Value)

                        ' The fragment is created by the target document, so it can be inserted
                        ' into it. Inserting a fragment places all of its top-level nodes.
                        Dim objNodeNew As XmlNode = NewXMLNode(strTagControl, objXHTML)

                        ' For a DIV tipo, the original children are carried into the new markup
                        ' through the %%OBJECT%% placeholder as text, and that text is parsed
                        ' again. Any controls among them were already converted by the earlier
                        ' passes.
                        If objXMLAttrTipo.Value.ToUpper = "DIV" Then
                            objNodeNew.InnerXml = objNodeNew.InnerXml.Replace("%%OBJECT%%", objNode.InnerXml)
                        End If

                        objNode.ParentNode.ReplaceChild(objNodeNew, objNode)

                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Both attributes must exist and be non-empty. A value made only of spaces still counts as
    ''' non-empty.
    ''' </summary>
    Private Function CheckControl(ByVal pobjItemID As XmlAttribute, ByVal pobjTipo As XmlAttribute) As Boolean
        Dim blnRetorno As Boolean

        If Not pobjItemID Is Nothing AndAlso _
            Not pobjTipo Is Nothing AndAlso _
            Not pobjItemID.Value.Equals("") AndAlso Not pobjTipo.Value.Equals("") Then
            blnRetorno = True
        End If

        Return blnRetorno
    End Function

    ''' <summary>
    ''' Position of a style declaration name such as "HEIGHT:", ignoring names that only end
    ''' with it, like "line-height:"; -1 when absent.
    ''' </summary>
    Private Function IndexOfStyleProperty(ByVal pstrStyle As String, ByVal pstrName As String) As Integer
        ' The lookbehind rejects a match that directly follows a letter, digit, underscore or
        ' hyphen. "max-width:" is therefore skipped, while "width:" at the start or after ";" or a
        ' space matches.
        Dim objMatch As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(pstrStyle, "(?<![\w-])" & System.Text.RegularExpressions.Regex.Escape(pstrName), System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        If objMatch.Success Then Return objMatch.Index
        Return -1
    End Function

    ''' <summary>
    ''' Returns a String typed as Object. Placeholders are filled in a fixed order: template
    ''' properties, item templates, namespace, id, style, width, mask. Any exception is logged
    ''' and rethrown to the caller.
    ''' </summary>
    Private Function GetTagControl(ByVal pstrID As String _
                                   , ByVal pstrTipo As String _
                                   , ByVal pstrWidth As String _
                                   , ByVal pstrStyle As String _
                                   , ByVal pstrArquivoXMLEstrutura As String) As Object
        Dim strRetorno As String = ""
        Dim objXMLTemplateControl As XmlDocument
        Dim objXMLTemplateEstrutura As XmlDocument

        Try
            objXMLTemplateControl = New XmlDocument
            objXMLTemplateEstrutura = New XmlDocument
            ' The template selected by tipo supplies the tag text, the placeholder rules and the
            ' namespace values. The config file supplies the values for this control's id.
            objXMLTemplateControl = Template.GetXMLTemplateControl(pstrTipo)
            objXMLTemplateEstrutura = Template.GetXMLEstrutura(pstrArquivoXMLEstrutura)
            Dim strTagTemplate As String
            strTagTemplate = GetTagTemplate(pstrTipo)
            strRetorno = ReplacementTagControl(pstrID, strTagTemplate, objXMLTemplateControl, objXMLTemplateEstrutura)
            strRetorno = ItemTemplateTagControl(pstrID, strRetorno, objXMLTemplateControl, objXMLTemplateEstrutura)

            ' The first value replaces every %%xmlnsremove%% occurrence, so later values find no
            ' placeholder left to replace.
            Dim arrXMLNSRemove As New ArrayList(GetXmlNsRemoveControl(pstrTipo))
            For Each strValue As String In arrXMLNSRemove
                strRetorno = strRetorno.Replace("%%xmlnsremove%%", strValue)
            Next

            strRetorno = strRetorno.Replace("%%IdControl%%", pstrID)
            strRetorno = strRetorno.Replace("%%style%%", pstrStyle)

            ' Fallback when neither the width attribute nor a "width:" declaration produced a
            ' value. Example: the style "width: 40px;color:red" cuts to "width: 40px", and
            ' dropping the first five characters, the colons and the spaces gives "40px".
            If String.IsNullOrWhiteSpace(pstrWidth) Then
                Dim strWidth As String = pstrStyle
                Dim posicao As Integer = IndexOfStyleProperty(strWidth, "WIDTH")

                If posicao > -1 Then

                    pstrWidth = strWidth.Substring(posicao)
                    pstrStyle = pstrStyle.Substring(0, posicao)
                    posicao = pstrWidth.IndexOf(";")

                    If posicao > -1 Then
                        pstrStyle = pstrStyle & pstrWidth.Substring(posicao + 1)
                        pstrWidth = pstrWidth.Trim().Substring(0, posicao)

                    End If
                    pstrWidth = pstrWidth.Substring(5).Replace(":", String.Empty).Replace(";", String.Empty).Trim()
                End If
            End If

            strRetorno = strRetorno.Replace("%%width%%", pstrWidth)

            Dim MaskFormat As String = String.Empty
            ' The mask is read from forms2005_XML/Objetos/{id}/Mask and becomes a data-mask
            ' attribute. The attribute is left empty when the node is missing or blank.
            If Not objXMLTemplateEstrutura.SelectSingleNode(String.Concat("forms2005_XML/Objetos/", pstrID, "/Mask")) Is Nothing Then
                MaskFormat = objXMLTemplateEstrutura.SelectSingleNode(String.Concat("forms2005_XML/Objetos/", pstrID, "/Mask")).InnerText
                If Not String.IsNullOrWhiteSpace(MaskFormat) Then MaskFormat = String.Concat("data-mask=""", MaskFormat, """")
            End If
            strRetorno = strRetorno.Replace("%%datamask%%", MaskFormat)


        Catch Exp As Exception
            Events.Raise(EventTypes.DebugError, "SelbeRa.Engine.ParserHTMLAscx.GetTagControl", Exp.ToString, EventCodes.SelbeRaEngine, Nothing)
            ' The exception is rethrown, and ChangeFormObjects has no handler, so one failing
            ' control aborts the whole file conversion.
            Throw
        End Try

        Return strRetorno
    End Function

    ''' <summary>
    ''' Returns the TagControl text of the tipo's template. A missing element or any error, which is
    ''' logged, gives an empty string.
    ''' </summary>
    Private Function GetTagTemplate(ByVal pstrTipo As String) As Object
        Dim strRetorno As String = ""
        Dim objXMLTemplateControl As XmlDocument

        Try
            objXMLTemplateControl = New XmlDocument
            objXMLTemplateControl = Template.GetXMLTemplateControl(pstrTipo)

            If Not objXMLTemplateControl("TemplateControl")("TagControl") Is Nothing Then
                strRetorno = objXMLTemplateControl("TemplateControl")("TagControl").InnerText
            End If
        Catch Exp As Exception
            Events.Raise(EventTypes.DebugError, "SelbeRa.Engine.ParserHTMLAscx.GetTagTemplate", Exp.ToString, EventCodes.SelbeRaEngine, Nothing)
        End Try

        Return strRetorno
    End Function

    ''' <summary>
    ''' Each child of the first Replacement element names a placeholder (PropertyName), an XPath
    ''' into the config (PathNode) and a fallback (PropertyDefaultValue). %%IdControl%% in the path
    ''' and in the fallback is replaced by the control id.
    ''' </summary>
    Private Function ReplacementTagControl(ByVal pstrID As String, ByVal pstrTagTemplate As String, ByVal pobjXMLTemplate As XmlDocument, ByVal pobjXMLEstrutura As XmlDocument) As String
        Dim strRetorno As String = pstrTagTemplate
        Try
            If Not pobjXMLTemplate.GetElementsByTagName("Replacement") Is Nothing AndAlso _
                pobjXMLTemplate.GetElementsByTagName("Replacement").Count > 0 Then
                For Each objNode As XmlNode In pobjXMLTemplate.GetElementsByTagName("Replacement").Item(0).ChildNodes
                    Dim strPropertyValue As String = ""
                    Dim strPropertyDefaultValue As String = ""
                    Dim strPropertyName As String = ""
                    Dim strPathNode As String = ""

                    If Not objNode("PropertyName") Is Nothing Then strPropertyName = objNode("PropertyName").InnerText
                    If Not objNode("PathNode") Is Nothing Then strPathNode = objNode("PathNode").InnerText.Replace("%%IdControl%%", pstrID)
                    If Not objNode("PropertyDefaultValue") Is Nothing Then strPropertyDefaultValue = objNode("PropertyDefaultValue").InnerText.Replace("%%IdControl%%", pstrID)
                    strPropertyValue = strPropertyDefaultValue

                    ' The config value wins when the path finds a node. Otherwise the default is
                    ' used, and an empty default removes the placeholder.
                    If Not pobjXMLEstrutura.SelectSingleNode(strPathNode) Is Nothing Then
                        strPropertyValue = pobjXMLEstrutura.SelectSingleNode(strPathNode).InnerText
                    End If

                    ' Only %%Text%% and %%PlaceHolder%% get quotes turned into &quot;, so
                    ' those values can sit in a double-quoted attribute.
                    If strPropertyName.Equals("%%Text%%") OrElse strPropertyName.Equals("%%PlaceHolder%%") Then
                        ' Other placeholders are inserted unchanged.
                        strRetorno = strRetorno.Replace(strPropertyName, strPropertyValue.Replace("""", "&quot;"))
                    Else
                        strRetorno = strRetorno.Replace(strPropertyName, strPropertyValue)
                    End If

                Next
            End If

        Catch Exp As Exception
            ' An exception stops the loop. The result keeps the replacements made so far and
            ' leaves later placeholders untouched.
            Events.Raise(EventTypes.DebugError, "SelbeRa.Engine.ParserHTMLAscx.ReplacementTagControl", Exp.ToString, EventCodes.SelbeRaEngine, Nothing)
        End Try

        Return strRetorno
    End Function

    ''' <summary>
    ''' For each child element N of ItemTemplateObject, %%N%% in the tag is replaced by N's
    ''' TemplateText. When Replacement/TemplateMatch selects k config nodes, the text is expanded k
    ''' times with indices 1 to k and joined with line breaks. For example, three matches give three
    ''' copies.
    ''' </summary>
    Private Function ItemTemplateTagControl(ByVal pstrID As String, ByVal pstrTagTemplate As String, ByVal pobjXMLTemplate As XmlDocument, ByVal pobjXMLEstrutura As XmlDocument) As String
        Dim strRetorno As String = pstrTagTemplate

        Try
            If Not pobjXMLTemplate.SelectNodes("*/ItemTemplateObject/*") Is Nothing AndAlso _
                pobjXMLTemplate.SelectNodes("*/ItemTemplateObject/*").Count > 0 Then
                Dim strName As String = ""
                Dim strTexto As String = ""
                Dim strXPathBase As String = ""

                For Each objNode As XmlNode In pobjXMLTemplate.SelectNodes("*/ItemTemplateObject/*")
                    strName = objNode.Name
                    strTexto = ""
                    strXPathBase = ""

                    ' Each item needs a TemplateText child. Without one, Item(0) is Nothing, and
                    ' the resulting exception is logged and ends the loop.
                    If Not objNode.SelectNodes("TemplateText") Is Nothing Then strTexto = objNode.SelectNodes("TemplateText").Item(0).InnerText

                    If Not objNode.SelectNodes("Replacement") Is Nothing AndAlso objNode.SelectNodes("Replacement").Count > 0 Then
                        ' The base path selects this item's Replacement by element name, relative
                        ' to the template root, and ApplyReplacement reads its Item children.
                        strXPathBase = String.Concat("*/ItemTemplateObject/", strName, "/Replacement")
                        Dim strXPathReplacement As String = ""
                        If Not objNode.SelectNodes("Replacement/TemplateMatch").Item(0) Is Nothing Then
                            strXPathReplacement = objNode.SelectNodes("Replacement/TemplateMatch").Item(0).InnerText.Replace("%%IdControl%%", pstrID)
                        End If

                        Dim qtdItem As Integer = 0
                        If Not pobjXMLEstrutura.SelectNodes(strXPathReplacement) Is Nothing Then
                            qtdItem = pobjXMLEstrutura.SelectNodes(strXPathReplacement).Count
                        End If

                        If qtdItem > 0 Then
                            Dim objsbReplacement As New StringBuilder
                            ' Indices start at 1 so they line up with XPath position predicates.
                            For itemId As Integer = 1 To qtdItem
                                objsbReplacement.Append(ApplyReplacement(pstrID, strTexto, pobjXMLTemplate, pobjXMLEstrutura, strXPathBase, itemId))
                                objsbReplacement.Append(Environment.NewLine)
                            Next
                            strTexto = objsbReplacement.ToString()
                        Else
                            ' With no match the text is expanded once with index -1. A path that
                            ' uses %%Index%% as a position then finds nothing, and the defaults
                            ' apply.
                            strTexto = ApplyReplacement(pstrID, strTexto, pobjXMLTemplate, pobjXMLEstrutura, strXPathBase, -1)
                        End If
                    End If

                    ' An item without a Replacement element inserts its TemplateText unchanged.
                    strRetorno = strRetorno.Replace(String.Concat("%%", strName, "%%"), strTexto)
                Next
            End If
        Catch Exp As Exception
            Events.Raise(EventTypes.DebugError, "SelbeRa.Engine.ParserHTMLAscx.ItemTemplateTagControl", Exp.ToString, EventCodes.SelbeRaEngine, Nothing)
        End Try

        Return strRetorno
    End Function

    ''' <summary>
    ''' PropertyValue holds an XPath, not a literal. %%IdControl%% and %%Index%% are substituted
    ''' into it before the config is queried.
    ''' </summary>
    Private Function ApplyReplacement(ByVal pstrID As String _
                                      , ByVal pstrTemplateText As String _
                                      , ByVal pobjXMLTemplate As XmlDocument _
                                      , ByVal pobjXMLEstrutura As XmlDocument _
                                      , ByVal pstrXPathBase As String _
                                      , ByVal pintIndex As Integer) As String
        Dim strRetorno As String = pstrTemplateText

        Try
            If Not pobjXMLTemplate.SelectNodes(pstrXPathBase) Is Nothing AndAlso _
                pobjXMLTemplate.SelectNodes(pstrXPathBase).Count > 0 Then
                For Each objNode As XmlNode In pobjXMLTemplate.SelectNodes(String.Concat(pstrXPathBase, "/Item"))
                    Dim strPropertyValue As String = ""
                    Dim strPropertyDefaultValue As String = ""
                    Dim strPropertyName As String = ""
                    Dim strPathNode As String = ""

                    If Not objNode("PropertyName") Is Nothing Then strPropertyName = objNode("PropertyName").InnerText
                    If Not objNode("PropertyValue") Is Nothing Then strPathNode = objNode("PropertyValue").InnerText.Replace("%%IdControl%%", pstrID)
                    If Not objNode("PropertyDefaultValue") Is Nothing Then strPropertyDefaultValue = objNode("PropertyDefaultValue").InnerText.Replace("%%IdControl%%", pstrID)
                    strPropertyValue = strPropertyDefaultValue

                    If Not pobjXMLEstrutura.SelectNodes(strPathNode.Replace("%%Index%%", CStr(pintIndex))) Is Nothing AndAlso pobjXMLEstrutura.SelectNodes(strPathNode.Replace("%%Index%%", CStr(pintIndex))).Count > 0 Then
                        strPropertyValue = ""
                        ' The value is the InnerText of every direct child of the first matching
                        ' node, joined without separators. Attributes of that node are not
                        ' included.
                        For Each objSubNode As XmlNode In pobjXMLEstrutura.SelectNodes(strPathNode.Replace("%%Index%%", CStr(pintIndex))).Item(0).ChildNodes
                            strPropertyValue = strPropertyValue & objSubNode.InnerText
                        Next
                    End If

                    strRetorno = strRetorno.Replace(strPropertyName, strPropertyValue)

                Next
            End If

        Catch Exp As Exception
            Events.Raise(EventTypes.DebugError, "SelbeRa.Engine.ParserHTMLAscx.ApplyReplacement", Exp.ToString, EventCodes.SelbeRaEngine, Nothing)
        End Try

        Return strRetorno
    End Function

    ''' <summary>
    ''' Collects every xmlnsremove text of the tipo's control template, in document order. On error
    ''' the list is empty.
    ''' </summary>
    Private Function GetXmlNsRemoveControl(ByVal pstrTipo As String) As ArrayList
        Dim arrRetorno As New ArrayList
        Dim objXMLTemplateControl As XmlDocument

        Try
            objXMLTemplateControl = New XmlDocument
            objXMLTemplateControl = Template.GetXMLTemplateControl(pstrTipo)

            If Not objXMLTemplateControl.SelectNodes("TemplateControl/xmlnsremove") Is Nothing AndAlso _
                objXMLTemplateControl.SelectNodes("TemplateControl/xmlnsremove").Count > 0 Then
                For Each objNode As XmlNode In objXMLTemplateControl.SelectNodes("TemplateControl/xmlnsremove")
                    arrRetorno.Add(objNode.InnerText)
                Next
            End If
        Catch Exp As Exception
            Events.Raise(EventTypes.DebugError, "SelbeRa.Engine.ParserHTMLAscx.GetXmlNsRemoveControl", Exp.ToString, EventCodes.SelbeRaEngine, Nothing)
        End Try

        Return arrRetorno
    End Function

    ''' <summary>
    ''' Returns an empty string when the template has no Register element. AddRegister still stores
    ''' that empty string once, which later prepends a blank line.
    ''' </summary>
    Private Function GetRegisterControl(ByVal pstrTipo As String) As String
        Dim strRetorno As String = ""
        Dim objXMLTemplateControl As XmlDocument

        Try
            objXMLTemplateControl = New XmlDocument
            objXMLTemplateControl = Template.GetXMLTemplateControl(pstrTipo)

            If Not objXMLTemplateControl("TemplateControl")("Register") Is Nothing Then
                strRetorno = objXMLTemplateControl("TemplateControl")("Register").InnerText
            End If
        Catch Exp As Exception
            Events.Raise(EventTypes.DebugError, "SelbeRa.Engine.ParserHTMLAscx.GetRegisterControl", Exp.ToString, EventCodes.SelbeRaEngine, Nothing)
        End Try

        Return strRetorno
    End Function

    ''' <summary>
    ''' Setting InnerXml parses the text and throws on malformed template output. No handler here,
    ''' so the exception reaches ParserHTMLToASCX.
    ''' </summary>
    Private Function NewXMLNode(ByVal pstrXML As String, ByRef objXMLDocument As XmlDocument) As XmlNode
        Dim objDocFrag As XmlDocumentFragment
        Dim objNodeNew As XmlNode

        objDocFrag = objXMLDocument.CreateDocumentFragment()
        objDocFrag.InnerXml = pstrXML
        objNodeNew = objDocFrag

        Return objNodeNew
    End Function

    ''' <summary>
    ''' Skips values already present, so each declaration is removed only once later.
    ''' </summary>
    Private Sub AddXMLNS(ByRef parrXMLNS As ArrayList, ByVal pstrTipo As String)
        Dim arrXMLNSRemove As New ArrayList(GetXmlNsRemoveControl(pstrTipo))
        For Each strValue As String In arrXMLNSRemove
            If Not parrXMLNS.Contains(strValue) Then
                parrXMLNS.Add(strValue)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Deduplicates by exact string across both passes.
    ''' </summary>
    Private Sub AddRegister(ByRef parrRegister As ArrayList, ByVal pstrTipo As String)
        Dim strRegister As String = GetRegisterControl(pstrTipo)

        If Not parrRegister.Contains(strRegister) Then
            parrRegister.Add(strRegister)
        End If
    End Sub


    ''' <summary>
    ''' Remove do texto a declaração de XMLNS das tags inclusas no Text.
    ''' </summary>
    Private Function RemoveXMLNSFromText(ByVal parrXMLNS As ArrayList _
                                         , ByVal pstrText As String) As String
        'Carrega as tags de Default
        For Each strValue As String In GetXmlNsRemoveASCX()
            ' Declarations from the ASCX template are removed first, then those collected from the
            ' converted controls.
            pstrText = pstrText.Replace(strValue, "")
        Next

        'Carrega as tags
        For cont As Integer = 0 To parrXMLNS.Count - 1
            ' Blank entries are skipped because String.Replace throws an ArgumentException when
            ' the value to find is empty.
            If Not Trim(CStr(parrXMLNS.Item(cont))) = "" Then
                pstrText = pstrText.Replace(CStr(parrXMLNS.Item(cont)), "")
            End If

        Next
        'Só aplica nos objetos REPEATER - Tira as tags body
        pstrText = pstrText.Replace("<body >", String.Empty).Replace("</body>", String.Empty)
        Return pstrText
    End Function

    ''' <summary>
    ''' Reads the xmlnsremove entries of the ASCX template. On error the list is empty.
    ''' </summary>
    Private Function GetXmlNsRemoveASCX() As ArrayList
        Dim arrRetorno As New ArrayList
        Dim objXMLTemplateASCX As XmlDocument

        Try
            objXMLTemplateASCX = New XmlDocument
            objXMLTemplateASCX = Template.GetXMLTemplateASCX

            If Not objXMLTemplateASCX.SelectNodes("TemplateAscx/xmlnsremove") Is Nothing AndAlso objXMLTemplateASCX.SelectNodes("TemplateAscx/xmlnsremove").Count > 0 Then
                For Each objNode As XmlNode In objXMLTemplateASCX.SelectNodes("TemplateAscx/xmlnsremove")
                    arrRetorno.Add(objNode.InnerText)
                Next
            End If

        Catch Exp As Exception
            Events.Raise(EventTypes.DebugError, "SelbeRa.Engine.ParserHTMLAscx.GetXmlNsRemoveASCX", Exp.ToString, EventCodes.SelbeRaEngine, Nothing)
        End Try

        Return arrRetorno
    End Function

    ''' <summary>
    ''' Every line is prepended, so the order reverses. With collected directives [A, B] and ASCX
    ''' template directives [X, Y], the result starts Y, X, B, A, then the text.
    ''' </summary>
    Private Function AppendRegisterFromText(ByVal pstrApelidoForm As String _
                                            , ByVal parrRegister As ArrayList _
                                            , ByVal pstrText As String) As String
        For cont As Integer = 0 To parrRegister.Count - 1
            pstrText = CStr(parrRegister.Item(cont)) & vbNewLine & pstrText
        Next

        For Each strRegister As String In GetRegisterASCX()
            ' Template directives are added after the collected ones, so they end up above them.
            pstrText = strRegister.Replace("%%ClassName%%", pstrApelidoForm) & vbNewLine & pstrText
        Next

        Return pstrText
    End Function

    Private Function AppendHtmlHeaderFromText(ByVal pstrApelidoForm As String, ByVal pstrText As String) As String
        pstrText = GetHtmlHeader().Replace("%%ClassName%%", pstrApelidoForm) & pstrText
        Return pstrText
    End Function

    ''' <summary>
    ''' Appended after the class member, so the class member text sits between the body and the
    ''' footer.
    ''' </summary>
    Private Function AppendHtmlFooterFromText(ByVal pstrApelidoForm As String, ByVal pstrText As String) As String
        Dim strHtmlFooter As String = GetHtmlFooter()
        strHtmlFooter = strHtmlFooter.Replace("%%ClassName%%", pstrApelidoForm)

        pstrText = pstrText & strHtmlFooter
        Return pstrText
    End Function

    Private Function AppendHtmlClassMemberFromText(ByVal pstrApelidoForm As String, ByVal pstrText As String) As String
        ' %%FormID%% here takes the constructor's form id.
        Dim strHtmlClassMember As String = GetHtmlClassMember().Replace("%%ClassName%%", pstrApelidoForm).Replace("%%FormID%%", intFormID.ToString)
        pstrText = pstrText & strHtmlClassMember
        Return pstrText
    End Function

    Private Function AppendXMLProperty(ByVal pstrText As String, ByVal objXML As XmlDocument, ByVal strMetaReplace As String) As String
        ' Produces VB string literal content. Double quotes are doubled, line breaks are removed,
        ' and before each ModItemID and RETURNVALUES element the string is closed and continued
        ' with " & _ on a new line. For example, <a x="1"><ModItemID> becomes <a x=""1"">" & _
        ' followed by a new line and "<ModItemID>.
        Return pstrText.Replace(strMetaReplace, objXML.OuterXml.Replace("""", """""").Replace(vbNewLine, "").Replace(vbLf, "").Replace(vbCr, "").Replace("<ModItemID>", """ & _ " & vbNewLine & """<ModItemID>").Replace("<RETURNVALUES>", """ & _ " & vbNewLine & """<RETURNVALUES>"))
    End Function

    ''' <summary>
    ''' Reads the template's Register directives in document order. On error the list is empty.
    ''' </summary>
    Private Function GetRegisterASCX() As ArrayList
        Dim arrRetorno As New ArrayList
        Dim objXMLTemplateAscx As XmlDocument

        Try
            objXMLTemplateAscx = New XmlDocument
            objXMLTemplateAscx = Template.GetXMLTemplateASCX

            If Not objXMLTemplateAscx.SelectNodes("TemplateAscx/Register") Is Nothing AndAlso objXMLTemplateAscx.SelectNodes("TemplateAscx/Register").Count > 0 Then
                For Each objNode As XmlNode In objXMLTemplateAscx.SelectNodes("TemplateAscx/Register")
                    arrRetorno.Add(objNode.InnerText)
                Next
            End If
        Catch Exp As Exception
            Events.Raise(EventTypes.DebugError, "SelbeRa.Engine.ParserHTMLAscx.GetRegisterASCX", Exp.ToString, EventCodes.SelbeRaEngine, Nothing)
        End Try
        Return arrRetorno
    End Function

    ''' <summary>
    ''' The HtmlHeader text, or an empty string when the element is missing or reading fails.
    ''' </summary>
    Private Function GetHtmlHeader() As String
        Dim strRetorno As String = ""
        Dim objXMLTemplateAscx As XmlDocument

        Try
            objXMLTemplateAscx = New XmlDocument
            objXMLTemplateAscx = Template.GetXMLTemplateASCX

            If Not objXMLTemplateAscx("TemplateAscx")("HtmlHeader") Is Nothing Then
                strRetorno = objXMLTemplateAscx("TemplateAscx")("HtmlHeader").InnerText
            End If
        Catch Exp As Exception
            Events.Raise(EventTypes.DebugError, "SelbeRa.Engine.ParserHTMLAscx.GetHtmlHeader", Exp.ToString, EventCodes.SelbeRaEngine, Nothing)
        End Try

        Return strRetorno
    End Function

    ''' <summary>
    ''' The HtmlFooter text, or an empty string when the element is missing or reading fails.
    ''' </summary>
    Private Function GetHtmlFooter() As String
        Dim strRetorno As String = ""
        Dim objXMLTemplateAscx As XmlDocument

        Try
            objXMLTemplateAscx = New XmlDocument
            objXMLTemplateAscx = Template.GetXMLTemplateASCX

            If Not objXMLTemplateAscx("TemplateAscx")("HtmlFooter") Is Nothing Then
                strRetorno = objXMLTemplateAscx("TemplateAscx")("HtmlFooter").InnerText
            End If
        Catch Exp As Exception
            Events.Raise(EventTypes.DebugError, "SelbeRa.Engine.ParserHTMLAscx.GetHtmlFooter", Exp.ToString, EventCodes.SelbeRaEngine, Nothing)
        End Try

        Return strRetorno
    End Function

    ''' <summary>
    ''' Joins the text of every HtmlClassMember element in document order, with no separator between
    ''' them.
    ''' </summary>
    Private Function GetHtmlClassMember() As String
        Dim strRetorno As New StringBuilder
        Dim objXMLTemplateAscx As XmlDocument

        Try
            objXMLTemplateAscx = New XmlDocument
            objXMLTemplateAscx = Template.GetXMLTemplateASCX

            If Not objXMLTemplateAscx.SelectNodes("TemplateAscx/HtmlClassMember") Is Nothing AndAlso objXMLTemplateAscx.SelectNodes("TemplateAscx/HtmlClassMember").Count > 0 Then
                For Each objNode As XmlNode In objXMLTemplateAscx.SelectNodes("TemplateAscx/HtmlClassMember")
                    If Not objNode Is Nothing Then strRetorno.Append(objNode.InnerText)
                Next
            End If
        Catch Exp As Exception
            Events.Raise(EventTypes.DebugError, "SelbeRa.Engine.ParserHTMLAscx.GetHtmlClassMember", Exp.ToString, EventCodes.SelbeRaEngine, Nothing)
        End Try

        Return strRetorno.ToString
    End Function
#End Region

End Class
