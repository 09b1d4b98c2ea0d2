Imports HtmlAgilityPack
Imports System.Text
Imports System.Text.RegularExpressions

Namespace FormsCompiler
''' <summary>
''' Post-processing for designer HTML. FixHTMLContent runs its steps in a fixed order because the
''' later string passes expect the markup written by the HtmlAgilityPack pass.
''' </summary>
Public Module HTMLTools
#Region "Constantes"
    Public Const DIVstyle As String = "BORDER:gray 1px dotted;min-height:25px;width:100%;"
#End Region

    ''' <summary>
    ''' Perform automatic replacements and corrections on HTML content
    ''' </summary>
    ''' <param name="htmContent">HTML Content to be processed and fixed</param>
    Public Function FixHTMLContent(htmContent As String) As String

        ' Replace Icons to new path
        htmContent = htmContent.Replace("/WFResources/LorvavexForms/Tools/", "/WFResources/FormsWeb/Tools/") _
                                .Replace("check.gif", "check.png") _
                                .Replace("formfilho.gif", "childform.png") _
                                .Replace("formgrid.gif", "formgrid.png") _
                                .Replace("combo.gif", "dropdown.png") _
                                .Replace("html.gif", "htmledit.png") _
                                .Replace("label.gif", "label.png") _
                                .Replace("listaacesso.gif", "listasel.png") _
                                .Replace("radio.gif", "radio.png") _
                                .Replace("textbox.gif", "textbox.png") _
                                .Replace("upload.gif", "upload.png")

        ' Adiciona class="divEditorStyle" em propriedades ID="DIV1PXX", se não existir
        If Not htmContent.ToLower.Contains("diveditorstyle") Then
            ' This block runs only when no "diveditorstyle" text exists anywhere, so content that
            ' has already been through it is not rewritten a second time. The id match ignores
            ' case.
            Dim i As Integer = 0
            Dim pos As Integer = htmContent.ToLower.IndexOf("id=""div1p", i)
            While pos > 0
                ' The next search starts one character past this id, so the same id is not found
                ' again.
                i = pos + 1
                ' pos now points at the "<" that opens the tag holding the id.
                pos = htmContent.Substring(0, pos).LastIndexOf("<")
                If pos > 0 Then
                    ' The length includes the closing ">". If no ">" follows, IndexOf gives -1,
                    ' len becomes 0 and the tag is skipped.
                    Dim len As Integer = htmContent.Substring(pos).IndexOf(">") + 1
                    If len > 0 Then
                        Dim tagDiv As String = htmContent.Substring(pos, len)
                        Dim styleValue As String = String.Empty
                        Dim n As Integer = tagDiv.ToLower.IndexOf("style=")
                        If n <> -1 Then
                            ' Skips the six characters of style= plus the opening quote, so a
                            ' double-quoted value is assumed.
                            n = n + 7
                            Dim pEnd As Integer = tagDiv.IndexOf("""", n)
                            ' An empty style="" gives pEnd = n and is left alone.
                            If pEnd > n Then
                                styleValue = tagDiv.Substring(n, (pEnd - n))
                                Dim newStyle As String = String.Empty
                                ' Lê atributos width e height do style
                                For Each attr As String In styleValue.Split(";"c)
                                    ' Keeps only width and height declarations:
                                    ' style="border:1px;width:100px;height:20px" becomes
                                    ' style="width:100px; height:20px;". If neither is present,
                                    ' the emptied style="" is removed below.
                                    If attr.ToLower.Trim.StartsWith("width") Then
                                        newStyle = $"{newStyle} {attr};"
                                    End If
                                    If attr.ToLower.Trim.StartsWith("height") Then
                                        newStyle = $"{newStyle} {attr};"
                                    End If
                                Next

                                ' Remove atributo style
                                Dim div2 As String = tagDiv.Replace(styleValue, newStyle.Trim).Replace("style=""""", String.Empty).Replace(">", " class=""divEditorStyle"">")

                                ' String.Replace changes every identical copy of this tag text in
                                ' the document, not only the one found.
                                htmContent = htmContent.Replace(tagDiv, div2)

                            End If
                        End If

                    End If
                End If
                pos = htmContent.ToLower.IndexOf("id=""div1p", i)
            End While
        End If

        ' Only this exact double-quoted declaration is removed. It is removed before parsing.
        htmContent = htmContent.Replace("xmlns=""http://www.w3.org/1999/xhtml""", String.Empty)

        ' Loads Agility library
        htmContent = FixHTMLTags(htmContent)

        ' Remove empty lines
        htmContent = RemoveEmptyLines(htmContent)

        ' RemoveEmptyLines ends each kept line with Environment.NewLine; this drops only the final
        ' line-feed character.
        If htmContent.EndsWith(vbLf) Then
            htmContent = htmContent.Substring(0, htmContent.Length - 1)
        End If

        ' Runs after the HtmlAgilityPack pass, whose XML output writes empty elements self-closed
        ' with "/>". Elements without an id are handled there only when self-closed.
        htmContent = FixStyleAttributes(htmContent)

        Return htmContent
    End Function

    ''' <summary>
    ''' Returns a UTF-8 MemoryStream rewound to position 0. The writer is not disposed because that
    ''' would also close the stream, so the caller owns the stream.
    ''' </summary>
    Private Function GetStream(content As String) As IO.Stream
        Dim ms As IO.MemoryStream = New IO.MemoryStream()
        Dim sw As IO.StreamWriter = New IO.StreamWriter(ms)
        sw.Write(content)
        sw.Flush()
        ms.Position = 0
        Return ms
    End Function

    Private Function FixHTMLTags(htmContent As String) As String
        ' The attribute forms are removed before the bare text, so no empty id="" or class="" is
        ' left behind.
        If htmContent.Contains("acfifjfajpekbmhmjppnmmjgmhjkildl") Then
            htmContent = htmContent.Replace("id=""acfifjfajpekbmhmjppnmmjgmhjkildl""", String.Empty).
                                    Replace("class=""acfifjfajpekbmhmjppnmmjgmhjkildl""", String.Empty).
                                    Replace("acfifjfajpekbmhmjppnmmjgmhjkildl", String.Empty)
        End If
        Dim doc As HtmlDocument = HTMLTools.NewAgilityEditor(True)
        doc.LoadHtml(htmContent)
        ' The serializer escapes "&" as "&amp;". This turns every "&amp;" back to "&", including
        ' ones that were already escaped in the input.
        Return doc.DocumentNode.InnerHtml.Replace("&amp;", "&")
    End Function

    ''' <summary>
    ''' Splits on line feeds only and strips carriage returns from each kept line. Lines that are
    ''' blank or hold only "&amp;nbsp;" (in any case) are dropped.
    ''' </summary>
    Private Function RemoveEmptyLines(htmContent As String) As String
        Dim lines As String() = htmContent.Split(CChar(vbLf))
        Dim sb As New StringBuilder
        For Each linha As String In lines
            If Not String.IsNullOrWhiteSpace(linha) AndAlso linha.Trim.ToLower <> "&nbsp;" Then
                sb.AppendLine(linha.Replace(vbCr, String.Empty).Replace(vbCrLf, String.Empty))
            End If
        Next
        ' The empty-div removal below matches only lowercase divs with no attributes that are
        ' empty or contain exactly "&nbsp;".
        htmContent = sb.ToString

        ' Remove empty div's
        htmContent = htmContent.Replace("<div></div>", String.Empty).Replace("<div>&nbsp;</div>", String.Empty)

        Return htmContent
    End Function

    ''' <summary>
    ''' Walks the markup tag by tag and copies the text between tags unchanged. For designer ids
    ''' (TEXTBOX, COMBO, FORMCHILD, RADIO, CHECKBOX, UPLOAD, LISTAACESSO, DIV) and for self-closed
    ''' tags without an id, it moves numeric width and height attributes into the style. Example:
    ''' &lt;img width="50%" height="20" /&gt; gives style="height:20px;width:50%;".
    ''' </summary>
    Private Function FixStyleAttributes(htmlStr As String) As String
        Dim output As String = String.Empty
        Dim remain As String = htmlStr
        Dim tagPosition As Integer = remain.IndexOf("<")
        Dim currentTag As String = String.Empty

        While tagPosition > -1
            output &= remain.Substring(0, tagPosition)
            remain = remain.Remove(0, tagPosition)
            ' Current Element
            currentTag = remain.Substring(0, remain.IndexOf(">") + 1)
            remain = remain.Remove(0, remain.IndexOf(">") + 1)

            ' Certifica que é um elemento do Workflow
            If currentTag.ToUpper.Contains("ID=""TEXTBOX") _
                OrElse currentTag.ToUpper.Contains("ID=""COMBO") _
                OrElse currentTag.ToUpper.Contains("ID=""FORMCHILD") _
                OrElse currentTag.ToUpper.Contains("ID=""RADIO") _
                OrElse currentTag.ToUpper.Contains("ID=""CHECKBOX") _
                OrElse currentTag.ToUpper.Contains("ID=""UPLOAD") _
                OrElse currentTag.ToUpper.Contains("ID=""LISTAACESSO") _
                OrElse currentTag.ToUpper.Contains("ID=""DIV") _
                OrElse (Not currentTag.ToUpper.Contains("ID=""") AndAlso currentTag.LastIndexOf("/>") > -1) Then

                ' Normaliza style
                Dim myStyle As String = String.Empty
                ' An existing style wins. Attribute values are added only when the style has no
                ' width or height property of its own; "max-width" or "line-height" do not count.
                If currentTag.ToUpper.IndexOf("STYLE=""") > -1 Then
                    ' Com style
                    myStyle = currentTag.Substring(currentTag.ToUpper.IndexOf("STYLE=""") + 7)
                    myStyle = myStyle.Substring(0, myStyle.ToUpper.IndexOf(""""))

                    ' Verifica existência do atributo width (no style)
                    If Not Regex.IsMatch(myStyle, "(^|;)\s*width\s*:", RegexOptions.IgnoreCase) Then
                        ' width não consta no style
                        ' Verifica a propriedade width=""
                        WriteWidthHeightStyle("width", currentTag, myStyle)
                    End If

                    ' Verifica existência do atributo height (no style)
                    If Not Regex.IsMatch(myStyle, "(^|;)\s*height\s*:", RegexOptions.IgnoreCase) Then
                        ' height não consta no style
                        ' Verifica a propriedade height=""
                        WriteWidthHeightStyle("height", currentTag, myStyle)
                    End If

                    ' Reconstroi style
                    myStyle = "style=""" & myStyle & """"
                    ' Each bracket class accepts either case of one letter, so this matches
                    ' style="..." in any case, up to the next quote, and puts the rebuilt style in
                    ' its place.
                    currentTag = Regex.Replace(currentTag, "([s*S*]+[t*T*]+[y*Y*]+[l*L*]+[e*E*]+="".*?(?="")"")", myStyle)

                Else
                    ' Informações em propriedades width e  height do elemento
                    ' Sem style
                    Dim have As Boolean = False
                    ' Width is written first and height second. Each is prepended, so height ends
                    ' up first. have is True when either attribute is written.
                    have = WriteWidthHeightStyle("width", currentTag, myStyle)
                    If have Then
                        ' Verifica style->height
                        WriteWidthHeightStyle("height", currentTag, myStyle)
                    Else
                        ' Verifica style->height
                        have = WriteWidthHeightStyle("height", currentTag, myStyle)
                    End If


                    ' The new style goes just before the tag's closing "/>", or its ">" when it
                    ' is not self-closed.
                    If have Then
                        Dim tagEnd As String = If(currentTag.LastIndexOf("/>") > -1, "/>", ">")
                        myStyle = " style=""" & myStyle & """" & If(tagEnd = "/>", " />", ">")
                        currentTag = currentTag.Substring(0, currentTag.LastIndexOf(tagEnd)) & myStyle
                    End If

                End If

                ' Remove width and hight attribute's
                currentTag = Regex.Replace(currentTag, " ([w*W*]+[i*I*]+[d*D*]+[t*T*]+[h*H*]+)=""([0-9]+)%*""", String.Empty)
                currentTag = Regex.Replace(currentTag, " ([h*H*]+[e*E*]+[i*I*]+[g*G*]+[h*H*]+[t*T*]+)=""([0-9]+)%*""", String.Empty)
                ' Only these two exact style strings are removed; any other max-width style stays.
                currentTag = currentTag.Replace("style=""max-width: 100%;""", String.Empty).Replace("style=""max-width: none;""", String.Empty)

            End If

            output &= currentTag
            tagPosition = remain.IndexOf("<")

            If tagPosition < 0 Then
                output &= remain
            End If
        End While

        Return output
    End Function

    ''' <summary>
    ''' propertyValue is the whole tag. The method reads the first NAME= (any case) as a
    ''' double-quoted value. A "%" keeps a percent unit; anything else gets px. The result is
    ''' prepended, so width="40%" with "color:red;" gives "width:40%;color:red;". A value that is
    ''' not a plain integer, such as "auto" or "10px", is not written and gives False.
    ''' </summary>
    Private Function WriteWidthHeightStyle(propertyName As String, propertyValue As String, ByRef originalStyle As String) As Boolean
        Dim result As Boolean
        Dim iWidthOrHeight As Integer = 0
        Dim pos As Integer = propertyValue.ToUpper.IndexOf($"{propertyName.ToUpperInvariant}=")
        If pos > -1 Then
            Dim value As String = propertyValue.Substring(pos + propertyName.Length + 2)
            value = value.Substring(0, value.ToUpper.IndexOf(""""))

            Dim measurement = "px;"
            If value.Contains("%") Then
                measurement = "%;"
                value = value.Replace("%", String.Empty)
            End If
            If Integer.TryParse(value, iWidthOrHeight) Then
                originalStyle = $"{propertyName.ToLower}:{iWidthOrHeight.ToString}{measurement}{originalStyle}"
                result = True
            End If
        Else
            result = False
        End If
        Return result
    End Function
    ''' <summary>
    ''' Both setups are identical except for OptionOutputAsXml, which is on only when OpenAsXML is
    ''' True (the default).
    ''' </summary>
    Public Function NewAgilityEditor(Optional OpenAsXML As Boolean = True) As HtmlDocument
        Dim doc As HtmlDocument
        If OpenAsXML Then
            doc = New HtmlDocument With {
                    .OptionDefaultUseOriginalName = True,
                    .OptionOutputOriginalCase = True,
                    .OptionAutoCloseOnEnd = True,
                    .OptionFixNestedTags = True,
                    .OptionDefaultStreamEncoding = System.Text.Encoding.UTF8,
                    .OptionOutputAsXml = True,
                    .OptionWriteEmptyNodes = True,
                    .DisableImplicitEnd = True
                }
        Else
            doc = New HtmlDocument With {
                    .OptionDefaultUseOriginalName = True,
                    .OptionOutputOriginalCase = True,
                    .OptionAutoCloseOnEnd = True,
                    .OptionFixNestedTags = True,
                    .OptionDefaultStreamEncoding = System.Text.Encoding.UTF8,
                    .OptionWriteEmptyNodes = True,
                    .DisableImplicitEnd = True
                }
        End If
        Return doc
    End Function

End Module
End Namespace
