' Loads XML templates and form structure documents from disk, and builds an entity description
' from a form's structure. Each Template loader appends a file name to GetPathBaseTemplate, or
' takes a full path, and loads it into a new XmlDocument. On failure a loader raises a monitoring
' error event and still returns the document instead of throwing, so callers must check what they
' get. xhtml.CarregarXML parses a file only after converting its text to XHTML.
' XmlDataProxy.Convert reads a form's structure file and returns an Entity document whose Class
' part lists the typed fields and whose Procedure part lists the configured command texts.
Imports System.IO
Imports System.Web
Imports System.Xml

Public Class Template
    Public Shared Function GetXMLTemplateASCX() As XmlDocument
        Dim xmlTemplateFormulario As New Xml.XmlDocument

        Try
            ' The base already ends in a separator, so a root of C:\Content gives
            ' C:\Content\SelbeRa\Template\TemplateAscx.xml.
            Dim strPath As String = GetPathBaseTemplate() & "TemplateAscx.xml"

            xmlTemplateFormulario.Load(strPath)
        Catch ex As Exception
            ' A missing file or malformed XML is logged here, not rethrown, and execution
            ' continues to the Return.
            DrataVia.Monitoring.Events.Raise(Monitoring.EventTypes.Error, "SelbeRa.Engine.Template.GetXMLTemplateASCX", ex.ToString, Monitoring.EventCodes.SelbeRaEngine, Nothing)
        End Try

        Return xmlTemplateFormulario
    End Function

    ''' <summary>
    ''' Follows the same load-and-log pattern as GetXMLTemplateASCX, for the include template file.
    ''' </summary>
    Public Shared Function GetXMLTemplateASCXInclude() As XmlDocument
        Dim xmlTemplateFormulario As New Xml.XmlDocument

        Try
            Dim strPath As String = GetPathBaseTemplate() & "TemplateAscxInclude.xml"

            xmlTemplateFormulario.Load(strPath)
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(Monitoring.EventTypes.Error, "SelbeRa.Engine.Template.GetXMLTemplateASCXInclude", ex.ToString, Monitoring.EventCodes.SelbeRaEngine, Nothing)
        End Try

        Return xmlTemplateFormulario
    End Function

    ''' <summary>
    ''' Follows the same load-and-log pattern, for the VB template file.
    ''' </summary>
    Public Shared Function GetXMLTemplateASCXVB() As XmlDocument
        Dim xmlTemplateFormulario As New Xml.XmlDocument

        Try
            Dim strPath As String = GetPathBaseTemplate() & "TemplateAscxVb.xml"

            xmlTemplateFormulario.Load(strPath)
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(Monitoring.EventTypes.Error, "SelbeRa.Engine.Template.GetXMLTemplateASCXVB", ex.ToString, Monitoring.EventCodes.SelbeRaEngine, Nothing)
        End Try

        Return xmlTemplateFormulario
    End Function

    Public Shared Function GetXMLTemplateControl(ByVal pstrTipo As String) As XmlDocument
        Dim xmlTemplateFormulario As New Xml.XmlDocument

        Try
            ' The control kind is placed between "Template" and ".xml", so "TextBox" loads
            ' TemplateTextBox.xml. There is no existence check, so an unknown kind ends in the
            ' logged error.
            Dim strPath As String = GetPathBaseTemplate() & "Template" & pstrTipo & ".xml"

            xmlTemplateFormulario.Load(strPath)
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(Monitoring.EventTypes.Error, "SelbeRa.Engine.Template.GetXMLTemplateControl", ex.ToString, Monitoring.EventCodes.SelbeRaEngine, Nothing)
        End Try

        Return xmlTemplateFormulario
    End Function

    ''' <summary>
    ''' Takes a complete path rather than a name under the template base, and uses no existence
    ''' check.
    ''' </summary>
    Public Shared Function GetXMLEstrutura(ByVal pstrCaminhoCompleto As String) As XmlDocument
        Dim xmlTemplateFormulario As New Xml.XmlDocument

        Try
            xmlTemplateFormulario.Load(pstrCaminhoCompleto)
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(Monitoring.EventTypes.Error, "SelbeRa.Engine.Template.GetXMLEstrutura", ex.ToString, Monitoring.EventCodes.SelbeRaEngine, Nothing)
        End Try

        Return xmlTemplateFormulario
    End Function

    Public Shared Function GetXMLProcedure(ByVal pstrCaminhoCompleto As String) As XmlDocument
        Dim xmlTemplateFormulario As New Xml.XmlDocument

        Try
            ' Unlike GetXMLEstrutura, this checks for the file first, so a missing file returns an
            ' empty document and raises no event.
            If (System.IO.File.Exists(pstrCaminhoCompleto)) Then
                xmlTemplateFormulario.Load(pstrCaminhoCompleto)
            End If
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(Monitoring.EventTypes.Error, "SelbeRa.Engine.Template.GetXMLProcedure", ex.ToString, Monitoring.EventCodes.SelbeRaEngine, Nothing)
        End Try

        Return xmlTemplateFormulario
    End Function

    ''' <summary>
    ''' Follows the same load-and-log pattern, for the value object template.
    ''' </summary>
    Public Shared Function GetXMLTemplateValueObject() As XmlDocument
        Dim xmlTemplateFormulario As New Xml.XmlDocument

        Try
            Dim strPath As String = GetPathBaseTemplate() & "TemplateValueObject.xml"

            xmlTemplateFormulario.Load(strPath)
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(Monitoring.EventTypes.Error, "SelbeRa.Engine.Template.GetXMLTemplateValueObject", ex.ToString, Monitoring.EventCodes.SelbeRaEngine, Nothing)
        End Try

        Return xmlTemplateFormulario
    End Function

    ''' <summary>
    ''' Follows the same load-and-log pattern, for the facade template.
    ''' </summary>
    Public Shared Function GetXMLTemplateFacade() As XmlDocument
        Dim xmlTemplateFormulario As New Xml.XmlDocument

        Try
            Dim strPath As String = GetPathBaseTemplate() & "TemplateFacade.xml"

            xmlTemplateFormulario.Load(strPath)
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(Monitoring.EventTypes.Error, "SelbeRa.Engine.Template.GetXMLTemplateFacade", ex.ToString, Monitoring.EventCodes.SelbeRaEngine, Nothing)
        End Try

        Return xmlTemplateFormulario
    End Function

    ''' <summary>
    ''' The trailing separator matters because callers append file names with &amp;, not
    ''' Path.Combine.
    ''' </summary>
    Public Shared Function GetPathBaseTemplate() As String
        Dim strPathBase As String = String.Empty

        ' Outside a web request, such as a background job, there is no HttpContext, so the
        ' path comes from configuration instead. If that setting is absent, the result is the
        ' relative path "SelbeRa\Template\", resolved against the process's current directory.
        If HttpContext.Current Is Nothing Then
            strPathBase = Library.Settings.GetSetting(Of String)("ValdaRex.WFContentPath", String.Empty)
        Else
            strPathBase = ValdaRex.Management.Settings.AppSettings.Paths.RootContentPhysical
        End If

        ' A base of C:\Content becomes C:\Content\SelbeRa\Template\.
        Return Path.Combine(strPathBase, "SelbeRa", "Template") & Path.DirectorySeparatorChar
    End Function

End Class

Public Class xhtml

    ''' <summary>
    ''' Returns the document whether or not parsing succeeded; failures are only reported through
    ''' the monitoring event.
    ''' </summary>
    Public Function CarregarXML(ByVal strPath As String) As XmlDocument
        Dim strXML As String
        Dim xml As New XmlDocument

        Try

            strXML = SelbeRa.Toolbox.File.Read(strPath, -1)
            ' The raw file text is converted to XHTML first so that LoadXml receives well-formed
            ' XML.
            strXML = SelbeRa.Toolbox.Convert.ToXhtml(strXML)
            xml.LoadXml(strXML)

        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(Monitoring.EventTypes.Error, "SelbeRa.Engine.xhtml.CarregarXML", ex.ToString, Monitoring.EventCodes.SelbeRaEngine, Nothing)
        End Try

        Return xml
    End Function

End Class

Public Class XmlDataProxy

    ''' <summary>
    ''' Unlike the Template loaders, this has no Try block. A missing structure file, or one with no
    ''' Objetos element, throws to the caller.
    ''' </summary>
    Public Shared Function Convert(ByVal objConfFormulario As DrataVia.SelbeRa.Structs.confFormulario) As XmlDocument

        Dim xmlClass As New XmlDocument
        Dim xmlProc As New XmlDocument
        Dim nodeProp, nodeObjetoClass, nodeObjetoProc As XmlNode

        ' The structure file is located from the portal, area, form id and current user, so
        ' different users can resolve different files.
        Dim strPath As String = Management.Ferramentas.Diretorios.GetPathName(objConfFormulario.PortalID, _
                   objConfFormulario.AreaID, objConfFormulario.Id, _
                   Management.DataTools.CurrentUserId(), Management.Ferramentas.Diretorios.TipoArquivo.xmlEstrutura)
        xmlProc.Load(strPath)

        ' Entity, Class and Procedure are created up front because the later steps look them up by
        ' name with Item.
        xmlClass.AppendChild(xmlClass.CreateElement("Entity"))
        xmlClass.Item("Entity").AppendChild(xmlClass.CreateElement("Class"))
        xmlClass.Item("Entity").AppendChild(xmlClass.CreateElement("Procedure"))

        ' Only the first Objetos element is read. If there is none, Item(0) is Nothing and reading
        ' ChildNodes throws.
        For Each nodeObjetoClass In xmlProc.GetElementsByTagName("Objetos").Item(0).ChildNodes

            ' Children with no TipoCampo element, or with empty TipoCampo text, produce no
            ' Property.
            If nodeObjetoClass("TipoCampo") IsNot Nothing Then
                If nodeObjetoClass("TipoCampo").InnerText <> "" Then
                    nodeProp = xmlClass.CreateElement("Property")
                    ' A typed field must also have an Apelido element, or this line throws.
                    nodeProp.Attributes.Append(xmlClass.CreateAttribute("Name")).Value = nodeObjetoClass("Apelido").InnerText
                    nodeProp.Attributes.Append(xmlClass.CreateAttribute("DBType")).Value = nodeObjetoClass("TipoCampo").InnerText
                    If nodeObjetoClass("Tipo") IsNot Nothing Then
                        nodeProp.Attributes.Append(xmlClass.CreateAttribute("ControlType")).Value = nodeObjetoClass("Tipo").InnerText
                    End If
                    If nodeObjetoClass("MaxLenght") IsNot Nothing Then
                        nodeProp.Attributes.Append(xmlClass.CreateAttribute("Size")).Value = nodeObjetoClass("MaxLenght").InnerText
                    End If
                    ' IsNull starts as "True" and becomes "False" only when Obrigatorio is exactly
                    ' "True". Because the comparison is case-sensitive, "true" leaves the field
                    ' nullable.
                    nodeProp.Attributes.Append(xmlClass.CreateAttribute("IsNull")).Value = "True"
                    If nodeObjetoClass("Obrigatorio") IsNot Nothing Then
                        If nodeObjetoClass("Obrigatorio").InnerText = "True" Then
                            nodeProp.Attributes("IsNull").Value = "False"
                        End If
                    End If
                    ' IsPK is copied verbatim when present and omitted otherwise.
                    If nodeObjetoClass("PK") IsNot Nothing Then
                        nodeProp.Attributes.Append(xmlClass.CreateAttribute("IsPK")).Value = nodeObjetoClass("PK").InnerText
                    End If
                    ' Only the exact text "Decimal" gets Scale and Precision. Scale is "2" when
                    ' Precisao is absent, and an empty Precisao gives an empty Scale. Precision is
                    ' always "16".
                    If nodeObjetoClass("TipoCampo").InnerText = "Decimal" Then
                        If nodeObjetoClass("Precisao") Is Nothing Then
                            nodeProp.Attributes.Append(xmlClass.CreateAttribute("Scale")).Value = "2"
                        Else
                            nodeProp.Attributes.Append(xmlClass.CreateAttribute("Scale")).Value = nodeObjetoClass("Precisao").InnerText
                        End If
                        nodeProp.Attributes.Append(xmlClass.CreateAttribute("Precision")).Value = "16"
                    End If
                    ' SensibleData is always written. It is "true" only when Sensivel is non-blank
                    ' and CBool reads it as true, so "True" and "1" give true. Text that CBool
                    ' cannot convert throws.
                    If nodeObjetoClass("Sensivel") IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(nodeObjetoClass("Sensivel").InnerText) AndAlso CBool(nodeObjetoClass("Sensivel").InnerText) Then
                        nodeProp.Attributes.Append(xmlClass.CreateAttribute("SensibleData")).Value = "true"
                    Else
                        nodeProp.Attributes.Append(xmlClass.CreateAttribute("SensibleData")).Value = "false"
                    End If
                    ' Properties are appended in the order the fields appear in the structure
                    ' file.
                    xmlClass.Item("Entity").Item("Class").AppendChild(nodeProp)
                End If
            End If
        Next

        ' Five CommandText elements are added in a fixed order: delete, save, get info, list, and
        ' get by parent. Each is told apart by its Type attribute, and its text comes from the
        ' configuration.
        nodeObjetoProc = xmlClass.CreateElement(System.Xml.XmlConvert.EncodeName("CommandText"))
        nodeObjetoProc.Attributes.Append(xmlClass.CreateAttribute("Type")).Value = "ProcDelete"
        nodeObjetoProc.InnerText = objConfFormulario.ProcDel
        xmlClass.Item("Entity").Item("Procedure").AppendChild(nodeObjetoProc)

        nodeObjetoProc = xmlClass.CreateElement(System.Xml.XmlConvert.EncodeName("CommandText"))
        nodeObjetoProc.Attributes.Append(xmlClass.CreateAttribute("Type")).Value = "ProcSave"
        nodeObjetoProc.InnerText = objConfFormulario.ProcSave
        xmlClass.Item("Entity").Item("Procedure").AppendChild(nodeObjetoProc)

        nodeObjetoProc = xmlClass.CreateElement(System.Xml.XmlConvert.EncodeName("CommandText"))
        nodeObjetoProc.Attributes.Append(xmlClass.CreateAttribute("Type")).Value = "ProcGetInfo"
        nodeObjetoProc.InnerText = objConfFormulario.ProcGet
        xmlClass.Item("Entity").Item("Procedure").AppendChild(nodeObjetoProc)

        nodeObjetoProc = xmlClass.CreateElement(System.Xml.XmlConvert.EncodeName("CommandText"))
        nodeObjetoProc.Attributes.Append(xmlClass.CreateAttribute("Type")).Value = "ProcList"
        nodeObjetoProc.InnerText = objConfFormulario.ProcList
        xmlClass.Item("Entity").Item("Procedure").AppendChild(nodeObjetoProc)

        nodeObjetoProc = xmlClass.CreateElement(System.Xml.XmlConvert.EncodeName("CommandText"))
        nodeObjetoProc.Attributes.Append(xmlClass.CreateAttribute("Type")).Value = "ProcGetByParent"
        nodeObjetoProc.InnerText = objConfFormulario.ProcGetByParent
        xmlClass.Item("Entity").Item("Procedure").AppendChild(nodeObjetoProc)

        ' The caller receives a new document; the structure file is only read, not modified.
        Return xmlClass
    End Function

End Class
