' Edits REST and web-service data sources on a page. Existing REST definitions are read back from
' the data-source XML into form controls. A sample XML document is flattened into field
' descriptors that become the attachment format: ParseXMLConfig walks the element and text nodes,
' GetConfigNode turns each into descriptor elements named from GetFullName's slash path, and
' SetAttachmentConfiguration applies this to the main config and to each entry of anexoArrays.
' ListResultOnScreen then reads that format back to fill the field labels and RETURNVALUE markup,
' so AttachmentFormat must be set before it runs. The remaining handlers switch panels and call
' the save, listing and parameter routines.
Imports DrataVia.Library
Imports DrataVia.Monitoring
Imports DrataVia.Objects
Imports DrataVia.SelbeRa.Engine
Imports DrataVia.ValdaRex
Imports DrataVia.WFWorkflow
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services

Imports DrataVia.WebControls.Exceptions

Imports System.IO
Imports System.Web
Imports System.Net
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text.RegularExpressions

Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace DrataVia.SelbeRa.UI

    Partial Public Class ConfigDataSources
        Inherits System.Web.UI.Page

#Region "Methods"

        ''' <summary>
        ''' Fills the main config's attachment format from xml, then each anexoArrays entry's Format
        ''' from that entry's own XML. The root name gets "_" and the entry key appended so names
        ''' differ per entry; for example, key 2 with alias "Alias" gives root "Alias_2".
        ''' </summary>
        Private Sub SetAttachmentConfiguration(config As RestApi, xml As String)
            Dim config2 As String = String.Empty
            Dim formats As List(Of String) = New List(Of String)
            If config IsNot Nothing Then
                config.AttachmentFormat = ParseXMLConfig(config, xml, "")
                ' When anexoArrays is Nothing or empty, only the main format is set; otherwise
                ' entries are updated in place through their Format property.
                If Not IsNothing(anexoArrays) AndAlso anexoArrays.Any Then
                    For Each k In anexoArrays
                        anexoArrays(k.Key).Format = ParseXMLConfig(config, k.Value.XML, "_" & k.Key)
                    Next
                End If
            End If
        End Sub
        ''' <summary>
        ''' Returns an XML string whose root is named after the sanitized attachment alias plus
        ''' concat and holds one descriptor element per distinct field path in xml. Returns an empty
        ''' string for blank input, or when parsing or building fails, because the exception is
        ''' swallowed.
        ''' </summary>
        Private Function ParseXMLConfig(config As RestApi, xml As String, Optional concat As String = "") As String
            Dim r As String = String.Empty
            Dim formats As List(Of String) = New List(Of String)
            If Not String.IsNullOrWhiteSpace(xml) Then
                Try
                    Dim xmlStruct As XElement = XElement.Parse(xml)
                    Dim name As String = SanitizeElementName(config.AttachmentAlias) & concat
                    ' Renaming the parsed root makes every descriptor path start with name, which
                    ' the prefix removal below strips so that field names are relative to the
                    ' root.
                    xmlStruct.Name = name
                    Dim newConfig = New XElement(name)
                    ' Only descendants are taken, so the root's own attributes produce no
                    ' descriptor; text nodes are kept because they carry the leaf values.
                    Dim nodes As XNode() = xmlStruct.DescendantNodes().Where(Function(n) n.NodeType = XmlNodeType.Element OrElse n.NodeType = XmlNodeType.Text).Select(Function(n) n).ToArray()
                    For Each node As XNode In nodes
                        For Each element As XElement In GetConfigNode(node)
                            ' Deduplication is by lower-cased full name, so several repeated item
                            ' children yield one descriptor, and names differing only in case keep
                            ' the first one seen.
                            If element IsNot Nothing AndAlso Not formats.Contains(element.Name.LocalName.ToLowerInvariant) Then
                                formats.Add(element.Name.LocalName.ToLowerInvariant)
                                ' Strips the root prefix, so "Alias__order__id" becomes
                                ' "order__id"; text directly under the root yields just "Alias",
                                ' which has no such prefix and stays as it is.
                                element.Name = element.Name.LocalName.Replace(String.Format(name & "__"), String.Empty)
                                newConfig.Add(element)
                            End If
                        Next
                    Next
                    r = newConfig.ToString
                Catch ex As Exception
                End Try
            End If
            Return r
        End Function
        ''' <summary>
        ''' Turns one node into descriptor elements. A text node gives one descriptor for its
        ''' parent's path, and an element gives one per attribute and none for itself, so an element
        ''' without attributes contributes only through its text children. Each descriptor has type
        ''' "N" when the value passes IsNumeric and "A" otherwise, pkey "0", and the slash-separated
        ''' sourcepath.
        ''' </summary>
        Friend Function GetConfigNode(node As XNode) As IEnumerable(Of XElement)
            Dim result As List(Of XElement) = New List(Of XElement)
            If node IsNot Nothing AndAlso (node.NodeType = XmlNodeType.Text OrElse node.NodeType = XmlNodeType.Element) Then
                Dim val As String = String.Empty
                Dim tpedef As String = "A"
                Dim nodePath As String = GetFullName(node)
                Dim name As String = String.Empty
                If node.NodeType = XmlNodeType.Text Then
                    Dim textValue As XText = TryCast(node, XText)
                    If textValue IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(textValue.Value) Then
                        val = textValue.Value
                    End If
                    ' The pattern turns both "/" and "/@" into "__", so "Alias/order/total"
                    ' becomes "Alias__order__total"; a text node's path equals its parent
                    ' element's path.
                    name = Regex.Replace(nodePath, "/@{0,1}", "__")
                    ' A value of "12" gives "N", while an empty or whitespace value stays "A".
                    If Not String.IsNullOrWhiteSpace(val) AndAlso IsNumeric(val) Then
                        tpedef = "N"
                    End If
                    result.Add(New XElement(name,
                                  New XAttribute("type", tpedef),
                                  New XAttribute("pkey", "0"),
                                  New XAttribute("sourcepath", nodePath)))
                ElseIf node.NodeType = XmlNodeType.Element Then
                    Dim elementValue As XElement = TryCast(node, XElement)
                    For Each param As XAttribute In elementValue.Attributes
                        ' Attribute paths add "/@" and the attribute name; for example,
                        ' "Alias/order/@id" is named "Alias__order__id". tpedef is reset for each
                        ' attribute so that a numeric attribute does not mark the next one.
                        nodePath = GetFullName(node) & "/@" & param.Name.LocalName
                        val = param.Value
                        tpedef = "A"
                        name = Regex.Replace(nodePath, "/@{0,1}", "__")
                        If Not String.IsNullOrWhiteSpace(val) AndAlso IsNumeric(val) Then
                            tpedef = "N"
                        End If
                        result.Add(New XElement(name,
                                  New XAttribute("type", tpedef),
                                  New XAttribute("pkey", "0"),
                                  New XAttribute("sourcepath", nodePath)))
                    Next
                End If
            End If
            Return result
        End Function
        ''' <summary>
        ''' Builds the slash-joined local-name path from the document root down by recursing through
        ''' parents. Namespaces are dropped, and a text node adds no segment, so it returns its
        ''' parent's path.
        ''' </summary>
        Private Function GetFullName(node As XNode) As String
            Dim r As String = String.Empty
            If node.NodeType = XmlNodeType.Element Then
                r = TryCast(node, XElement).Name.LocalName
            End If
            If node.Parent IsNot Nothing Then
                Dim tmp As String = GetFullName(node.Parent)
                If String.IsNullOrWhiteSpace(r) Then
                    r = tmp
                Else
                    r = (tmp & "/" & r)
                End If
            End If
            Return r
        End Function
        ''' <summary>
        ''' Returns False and changes nothing when wsResult is null or blank; beyond that check its
        ''' content is not read. The listed fields come from cfg.AttachmentFormat, which must hold
        ''' well-formed XML or LoadXml throws. It also stores the serialized cfg in RestConfig and
        ''' the RETURNVALUE list in WebRetValues.
        ''' </summary>
        Private Function ListResultOnScreen(wsResult As String, btnOK As Button, lblResultFormat As Label, cfg As RestApi, lblCampos As Label) As Boolean
            ListResultOnScreen = False
            If wsResult IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(wsResult) Then
                lblResultFormat.Text = String.Empty
                ListResultOnScreen = True
                btnOK.Visible = True
                RestConfig = SerializeToString(Of RestApi)(cfg)
                Dim xd As New XmlDocument()
                xd.LoadXml(cfg.AttachmentFormat)
                ' For a format built by ParseXMLConfig, the root's first child is a descriptor
                ' with no child nodes, so the root's children, the descriptors themselves, are
                ' listed.
                Dim nodes As XmlNodeList = GetChildNodes(xd.FirstChild)
                lblCampos.Text = String.Empty
                For Each xn As XmlNode In nodes
                    lblCampos.Text += $"<tr><td>{xn.Name}</td></tr>"
                    ' Each field becomes a RETURNVALUE tag with cfg.Name as owner, appended in
                    ' document order to the cleared label text.
                    lblResultFormat.Text += $"<RETURNVALUE NAME=""{xn.Name}"" OWNER=""{cfg.Name}""/>"
                Next
                WebRetValues = lblResultFormat.Text
            End If
        End Function
        ''' <summary>
        ''' Follows only the first-child chain down to the first level whose first child has no
        ''' children, and returns that level's nodes; children of other siblings are not inspected.
        ''' </summary>
        Private Function GetChildNodes(parent As XmlNode) As XmlNodeList
            If parent.FirstChild IsNot Nothing AndAlso parent.FirstChild.HasChildNodes Then
                Return GetChildNodes(parent.FirstChild)
            Else
                Return parent.ChildNodes
            End If
        End Function
        ''' <summary>
        ''' Serializes value by its runtime type, so value must not be Nothing. The empty namespace
        ''' entry keeps xsi and xsd declarations off the root, and the result is indented with no
        ''' XML declaration.
        ''' </summary>
        Private Function SerializeToString(Of T)(ByVal value As T) As String
            Dim namespaces As XmlSerializerNamespaces = New XmlSerializerNamespaces(New XmlQualifiedName() {XmlQualifiedName.Empty})
            Dim serializer As XmlSerializer = New XmlSerializer(value.GetType())
            Dim settings As XmlWriterSettings = New XmlWriterSettings() With {.Indent = True, .OmitXmlDeclaration = True}
            Using output As StringWriter = New StringWriter()
                Using writer As XmlWriter = XmlWriter.Create(output, settings)
                    serializer.Serialize(writer, value, namespaces)
                    Return output.ToString()
                End Using
            End Using
        End Function
        ''' <summary>
        ''' Loads the REST data source named methodName into the edit form; when no REST DATASOURCE
        ''' has that name, it returns before any panel changes.
        ''' </summary>
        Private Sub RecuperaDadosRest(methodName As String)
            Try
                strNomeMethodEdit = methodName
                strNomeMethod = methodName
                'REST A SER EDITADO
                Dim editXML As XmlNode = GetXML(False).SelectSingleNode($"DATASOURCES/DATASOURCE[@TYPE='REST' and @NAME={XPathLiteral(methodName)}]")
                If editXML Is Nothing Then
                    Exit Sub
                End If
                pnlInsert.Visible = False
                pnlRest.Visible = True
                txtUrlRest.Text = String.Empty
                ParametrosSaidaRest.Visible = False
                txtName.Text = methodName
                Dim configXml As New XmlDocument()
                ' CONFIG's inner XML is loaded as a document of its own, so it must have exactly
                ' one root element.
                configXml.LoadXml(editXML.SelectSingleNode("CONFIG").InnerXml)

                Dim uri As String = configXml.GetElementsByTagName("Url")(0)?.InnerText
                ' A Url beginning with "/" is made absolute, so "/api/items" becomes BaseAppUrl
                ' followed by "api/items" with the leading slash removed.
                If uri IsNot Nothing AndAlso uri.StartsWith("/") Then
                    txtUrlRest.Text = DrataVia.Library.Settings.BaseAppUrl & uri.TrimStart("/"c)
                Else
                    txtUrlRest.Text = uri
                End If

                Dim auth As String = configXml.GetElementsByTagName("Authentication")(0)?.InnerText
                Call SetAuthInfo(auth)

                ' Each child of Headers is deserialized into a ParamInfo, so its element must
                ' match ParamInfo's XML form; the same applies to Parameters below.
                Dim headers As XmlNodeList = configXml.GetElementsByTagName("Headers")(0)?.ChildNodes
                If headers.Count > 0 Then
                    Dim newParameters As New List(Of RestApi.ParamInfo)()
                    For Each n As XmlNode In headers
                        Dim serializer As New System.Xml.Serialization.XmlSerializer(GetType(RestApi.ParamInfo))
                        Dim reader = New StringReader(n.OuterXml)
                        Dim iparam As DrataVia.Objects.RestApi.ParamInfo = DirectCast(serializer.Deserialize(reader), DrataVia.Objects.RestApi.ParamInfo)
                        newParameters.Add(iparam)
                    Next
                    restHeaders.Items = newParameters
                End If

                Dim parameters As XmlNodeList = configXml.GetElementsByTagName("Parameters")(0)?.ChildNodes
                If parameters.Count > 0 Then
                    Dim newParameters As New List(Of RestApi.ParamInfo)()
                    For Each n As XmlNode In parameters
                        Dim serializer As New System.Xml.Serialization.XmlSerializer(GetType(RestApi.ParamInfo))
                        Dim reader = New StringReader(n.OuterXml)
                        Dim iparam As DrataVia.Objects.RestApi.ParamInfo = DirectCast(serializer.Deserialize(reader), DrataVia.Objects.RestApi.ParamInfo)
                        newParameters.Add(iparam)
                    Next
                    SetRestAPIParams(newParameters)
                End If

                ' FindByValue yields Nothing for a value not in the list, and setting Selected on
                ' it throws. Like any failure in this method, this skips the remaining fields and
                ' is reported through the error event below.
                Dim method As String = configXml.GetElementsByTagName("Method")(0)?.InnerText
                If method IsNot Nothing Then
                    ddlMethod.Items.FindByValue(method).Selected = True
                End If

                Dim contentType As String = configXml.GetElementsByTagName("ContentType")(0)?.InnerText
                If contentType IsNot Nothing Then
                    ddlRequestContentType.Items.FindByValue(contentType).Selected = True
                End If

                Dim content As String = configXml.GetElementsByTagName("Content")(0)?.InnerText
                If content IsNot Nothing Then
                    txtContent.Text = content
                End If

                Dim Accept As String = configXml.GetElementsByTagName("Accept")(0)?.InnerText
                If Accept IsNot Nothing Then
                    ddlResultType.Items.FindByValue(Accept).Selected = True
                End If

            Catch ex As Exception
                DrataVia.Monitoring.Events.Raise(EventTypes.Error, "SelbeRa.UI.ConfigDataSources.RecuperaDadosRest", ex.ToString(), EventCodes.SelbeRa_ConfigDataSources_Rest_ConfigError, Nothing)
            End Try

        End Sub
        ''' <summary>
        ''' Only index 1 shows the credentials panel, and only index 3 shows the certificate panel
        ''' and reloads the list; any other index hides both.
        ''' </summary>
        Private Sub rblAuthType_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rblAuthType.SelectedIndexChanged
            If rblAuthType.SelectedIndex = 1 Then
                pnlAuth.Visible = True
            Else
                pnlAuth.Visible = False
            End If
            If rblAuthType.SelectedIndex = 3 Then
                pnlCertificate.Visible = True
                LoadCertificates()
            Else
                pnlCertificate.Visible = False
            End If
        End Sub
        ''' <summary>
        ''' Binds the certificates with the friendly name as text and the thumbprint as value, then
        ''' preselects the configured thumbprint when one is stored.
        ''' </summary>
        Private Sub LoadCertificates()

            ddlCertificates.DataTextField = "FriendlyName"
            ddlCertificates.DataValueField = "Thumbprint"
            ddlCertificates.DataSource = Certificate.GetCertificates()
            ddlCertificates.DataBind()

            If Not String.IsNullOrWhiteSpace(Configuration.Certificate) Then
                ddlCertificates.SelectedValue = Configuration.Certificate
            End If
        End Sub
        ''' <summary>
        ''' Switches from the insert choice to an empty web-service form with its output parameters
        ''' hidden.
        ''' </summary>
        Protected Sub btnInserirWEB_Click(sender As Object, e As EventArgs) Handles btnInserirWEB.Click
            pnlInsert.Visible = False
            ParametrosSaidaWeb.Visible = False
            pnlWEB.Visible = True
            txtUrlWeb.Text = String.Empty
        End Sub
        ''' <summary>
        ''' Index 0 of the method list returns to the insert panel; any other selection runs the
        ''' client-side CancelEdit script instead.
        ''' </summary>
        Protected Sub btnCancelWeb_Click(sender As Object, e As EventArgs) Handles btnCancelWeb.Click
            If lstMethodsWeb.SelectedIndex = 0 Then
                pnlInsert.Visible = True
                pnlWEB.Visible = False
                ParametrosSaidaWeb.Visible = False
            Else
                Page.ClientScript.RegisterStartupScript(Page.GetType(), "Close", "CancelEdit();", True)
            End If
        End Sub
        ''' <summary>
        ''' The dialog closes and rebinds only when SaveWebServiceData reports success; otherwise
        ''' the web panel stays as it is.
        ''' </summary>
        Protected Sub btnOkWeb_Click(sender As Object, e As EventArgs) Handles btnOkWeb.Click
            If SaveWebServiceData() Then
                CloseAndRebind()
            End If
        End Sub
        Protected Sub btnSearchWeb_Click(sender As Object, e As EventArgs) Handles btnSearchWeb.Click
            ListWebMethods()
        End Sub
        Protected Sub lstMethodsWeb_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstMethodsWeb.SelectedIndexChanged
            LoadWebParameters()
        End Sub


#End Region

    End Class

End Namespace
