' Turns a form's HTML into XML and works on the controls marked in it, where a control is an img
' or div with non-empty moditemid and tipo attributes. Every file path comes from
' Ferramentas.Diretorios.GetPathName, using the portal, area and form IDs from the constructor
' plus the current user. LoadHMLToASCX feeds the parsing methods, and CollectionControlForm
' gathers and numbers the control ids. CleanXMLHTML then uses those ids to prune the ASCXVB XML
' file. Most methods log failures through Monitoring.Events and return a code such as "ERR" or
' "E5"; ValidateXMLHTML has no handler, so its errors are thrown.
Imports System.Text
Imports DrataVia.SelbeRa.Structs
Imports DrataVia.SelbeRa.Management
Imports DrataVia.SelbeRa.Toolbox
Imports DrataVia.SelbeRa.Management.DataTools

Public Class CodeConfigInterface


    ''' <summary>
    ''' Along with the current user, these IDs pick every file this class reads or writes, and
    ''' MakeLinkConfig puts them into each link in encrypted form.
    ''' </summary>
    Private intPortalID As Integer
    Private intAreaID As Integer
    Private intFormID As Integer


    Public Sub New(ByVal PortalID As Integer, ByVal AreaID As Integer, ByVal FormID As Integer)

        Me.intPortalID = PortalID
        Me.intAreaID = AreaID
        Me.intFormID = FormID

    End Sub


    ''' <summary>
    ''' Writes to the same HTML file that GetHTMLForm reads, and returns "" on success or "ERR"
    ''' after logging any exception.
    ''' </summary>
    Public Function GenerateHTML(ByVal HTML As String) As String

        Try
            File.Write(Ferramentas.Diretorios.GetPathName(Me.intPortalID, Me.intAreaID, Me.intFormID, CurrentUserId(), Ferramentas.Diretorios.TipoArquivo.HTML), HTML)
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "SelbeRa.Engine.CodeConfigInterface.GenerateHTML", ex.ToString())
            Return "ERR"
        End Try

        Return ""

    End Function

    ' Carrega os dados no ASCX e retorna boolean verificando se existe algum controle ou não.
    Public Function LoadControlList(ByVal strHTMLContent As String, ByRef objCollectionControlForm As CollectionControlForm) As Boolean

        ' Any exception, including a Nothing strHTMLContent failing at Trim, is logged and gives
        ' False.
        Try

            If strHTMLContent.Trim() = "" Then
                Return False
            End If

            Dim strPathAscxVB As String = Ferramentas.Diretorios.GetPathName(Me.intPortalID, Me.intAreaID, Me.intFormID, CurrentUserId(), Ferramentas.Diretorios.TipoArquivo.ASCXVB)
            Dim xmlDocASCX As New Xml.XmlDocument
            Dim xmlDocument As Xml.XmlDocument = Me.LoadHMLToASCX(strHTMLContent)
            Dim objListImg As Xml.XmlNodeList = xmlDocument.GetElementsByTagName("img")
            Dim objListDiv As Xml.XmlNodeList = xmlDocument.GetElementsByTagName("div")
            Dim objItemID, objTipo, objIDControle As Xml.XmlAttribute

            ' Verifica se tem controle e add a lista.
            If objListImg.Count > 0 Then
                For Each objNode As Xml.XmlNode In objListImg

                    objItemID = objNode.Attributes("moditemid")
                    objTipo = objNode.Attributes("tipo")
                    objIDControle = objNode.Attributes("id")

                    ' Only controls that already carry a non-empty id are registered; since that
                    ' id is not blank, Add keeps it and generates nothing.
                    If Me.CheckControl(objItemID, objTipo) Then
                        If Not objIDControle Is Nothing AndAlso Not objIDControle.Value.Equals("") Then

                            objCollectionControlForm.Add(objItemID.Value, objIDControle.Value)

                        End If
                    End If
                Next
            ElseIf objListDiv.Count = 0 Then
                ' With neither img nor div the page holds no control.
                Return False
            End If

            ' Divs are scanned whether or not images were found, so True comes back once parsing
            ' succeeds even if nothing qualified, e.g. images that lack a tipo.
            For Each objNode As Xml.XmlNode In objListDiv

                objItemID = objNode.Attributes("moditemid")
                objTipo = objNode.Attributes("tipo")
                objIDControle = objNode.Attributes("id")

                If Me.CheckControl(objItemID, objTipo) Then
                    If Not objIDControle Is Nothing AndAlso Not objIDControle.Value.Equals("") Then

                        objCollectionControlForm.Add(objItemID.Value, objIDControle.Value)

                    End If
                End If
            Next

        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "SelbeRa.Engine.CodeConfigInterface.LoadControlList", ex.ToString())
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Returns the id of the first img that has both id and formid attributes but has no child of
    ''' that name under the first Objetos element of the ASCXVB file. Returns "" when every such id
    ''' is found or there are no images. The id is used as an XPath step, so it must be a valid
    ''' XPath name.
    ''' </summary>
    Public Function ValidateXMLHTML(ByVal strHTMLContent As String, ByRef objCollectionControlForm As CollectionControlForm) As String

        Dim xmlStruct As New Xml.XmlDocument
        Dim xmlASCXVB As New Xml.XmlDocument
        Dim objList As Xml.XmlNodeList = Me.LoadHMLToASCX(strHTMLContent).GetElementsByTagName("img")

        If objList.Count > 0 Then

            Dim strPath As String = Ferramentas.Diretorios.GetPathName(Me.intPortalID, Me.intAreaID, Me.intFormID, CurrentUserId(), Ferramentas.Diretorios.TipoArquivo.ASCXVB)

            xmlASCXVB.Load(strPath)

            For index As Integer = 0 To objList.Count - 1
                If Not objList.Item(index).Attributes("id") Is Nothing AndAlso Not objList.Item(index).Attributes("formid") Is Nothing Then
                    If xmlASCXVB.GetElementsByTagName("Objetos").Item(0).SelectSingleNode(objList.Item(index).Attributes("id").Value) Is Nothing Then
                        Return objList.Item(index).Attributes("id").Value
                    End If
                End If
            Next

        End If

        Return ""
    End Function


    ''' <summary>
    ''' Gives ids to images first and then to divs, so generated numbers go to images before divs,
    ''' and returns the body content with "&amp;amp;" turned back into "&amp;". For example, an
    ''' attribute written "a=1&amp;amp;b=2" comes back as "a=1&amp;b=2". An empty input yields a
    ''' document with no body, so objHTML("body") fails and the result is "E5".
    ''' </summary>
    Public Function GenerateXMLHTML(ByVal strHTMLContent As String, ByRef objCollectionControlForm As CollectionControlForm, pageId As Integer) As String

        Dim strReturn As String = ""

        Try

            Dim objHTML As New Xml.XmlDocument
            objHTML = Me.LoadHMLToASCX(strHTMLContent)

            LoadXMLItems(objHTML, objCollectionControlForm, pageId, "img")
            LoadXMLItems(objHTML, objCollectionControlForm, pageId, "div")

            ' Retorna HTML.
            strReturn = objHTML("body").InnerXml.Replace("&amp;", "&")

        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "SelbeRa.Engine.CodeConfigInterface.GenerateXMLHTML", ex.ToString())
            strReturn = "E5"
        End Try

        Return strReturn

    End Function

    ''' <summary>
    ''' Loads html elements and add id in case it is empty.
    ''' </summary>
    ''' <param name="objHTML">The html element to complete the id.</param>
    ''' <param name="objCollectionControlForm">Collection control form.</param>
    ''' <param name="pageId">The page identifier.</param>
    ''' <param name="elementType">The type of the element to be search on page.</param>
    Private Sub LoadXMLItems(ByRef objHTML As Xml.XmlDocument, ByRef objCollectionControlForm As CollectionControlForm, pageId As Integer, ByVal elementType As String)
        Dim objItemID As Xml.XmlAttribute
        Dim objTipo As Xml.XmlAttribute
        Dim objIDControle As Xml.XmlAttribute
        Dim objListElement As Xml.XmlNodeList = objHTML.GetElementsByTagName(elementType)
        ' Verifica se tem controle.
        If objListElement.Count > 0 Then
            For Each objNode As Xml.XmlNode In objListElement

                objItemID = objNode.Attributes("moditemid")
                objTipo = objNode.Attributes("tipo")
                objIDControle = objNode.Attributes("id")

                If (Me.CheckControl(objItemID, objTipo)) Then

                    ' A missing or empty id gets a generated one; e.g. control name "txt" on page
                    ' 2 with its counter at 0 gives "txt2p1". With pageId 0 or less nothing is
                    ' generated, and the attribute is appended with an empty value.
                    If (objIDControle Is Nothing OrElse objIDControle.Value.Equals("")) Then

                        objIDControle = objHTML.CreateAttribute("id")
                        objIDControle.Value = objCollectionControlForm.Add(objItemID.Value, pageId, String.Empty)
                        objNode.Attributes.Append(objIDControle)

                    ElseIf Not objIDControle Is Nothing AndAlso Not String.IsNullOrWhiteSpace(objIDControle.Value) Then

                        ' An existing id comes back unchanged from Add and is registered, so later
                        ' generated names skip it. An id made only of spaces matches neither
                        ' branch, so it is neither changed nor registered.
                        objIDControle.Value = objCollectionControlForm.Add(objItemID.Value, pageId, objIDControle.Value)

                    End If

                End If

            Next

        End If
    End Sub

    ''' <summary>
    ''' Keeps only the Objetos children whose element names are ids in the collection, plus any
    ''' named Chave, then saves the file after creating its folder. Without the file it starts from
    ''' GetEmptyXMLEstruct, so a first call writes an empty structure.
    ''' </summary>
    Public Function CleanXMLHTML(ByRef objCollectionControlForm As CollectionControlForm) As String

        Try

            Dim pathAscxVb As String = Ferramentas.Diretorios.GetPathName(Me.intPortalID, Me.intAreaID, Me.intFormID, CurrentUserId(), Ferramentas.Diretorios.TipoArquivo.ASCXVB)
            Dim xmlStruct As New Xml.XmlDocument

            ' Vefica se o arquivo existe, caso exista carrega a esturutado XML caso não tenha o arquivo carrega a estrutura em branco.
            If System.IO.File.Exists(pathAscxVb) Then
                xmlStruct.Load(pathAscxVb)
            Else
                xmlStruct.LoadXml(Me.GetEmptyXMLEstruct())
            End If

            ' Percorre todos os nos de objetos testando se o objeto pertence a string dos itens add na collection.
            For index As Integer = xmlStruct.DocumentElement("Objetos").ChildNodes.Count - 1 To 0 Step -1
                Dim objNode As Xml.XmlNode = xmlStruct.DocumentElement("Objetos").ChildNodes(index)
                If Not objCollectionControlForm.Contains(objNode.Name) AndAlso (objNode.Name <> "Chave") Then
                    xmlStruct.DocumentElement("Objetos").RemoveChild(objNode)
                End If
            Next

            ' Salva o novo XML.
            Library.Folders.Create(pathAscxVb.Substring(0, pathAscxVb.LastIndexOf("\")))

            xmlStruct.Save(pathAscxVb)

        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "SelbeRa.Engine.CodeConfigInterface.CleanXMLHTML", ex.ToString())
            Return "ERR"
        End Try

        Return ""
    End Function


    ''' <summary>
    ''' Wraps each control image that has an id in an a element whose href opens that control's
    ''' admin modal, and returns the new body content. The body wrapper gives the input one root, so
    ''' the input must be well-formed XML. Returns "" when there are no images or after logging any
    ''' error.
    ''' </summary>
    Public Function GenerateHTMLinks(ByVal HTMLOrigem As String) As String

        Dim HTMLLinks As String = ""

        Try

            'Carrega o HTML original dentro de um XML, para ser lido
            Dim xDoc As New Xml.XmlDocument
            xDoc.LoadXml("<body>" & HTMLOrigem & "</body>")
            'monta a string que terá o HTML modificado
            Dim objList As Xml.XmlNodeList = xDoc.GetElementsByTagName("img")

            If objList.Count > 0 Then
                Dim objNode As Xml.XmlNode
                Dim objElement As Xml.XmlElement
                Dim objItemID, objTipo, objIDControle As Xml.XmlAttribute
                Dim link As String
                Dim objCollectionModule As New CollectionModule

                ' loop descendente, para manter o documento ao editarmos
                For index As Integer = objList.Count - 1 To 0 Step -1
                    objNode = objList(index)

                    objItemID = objNode.Attributes("moditemid")
                    objTipo = objNode.Attributes("tipo")
                    objIDControle = objNode.Attributes("id")

                    ' Images without a non-empty id stay as they are, so ids must already be
                    ' assigned, e.g. by GenerateXMLHTML.
                    If CheckControl(objItemID, objTipo) AndAlso objIDControle IsNot Nothing AndAlso Not objIDControle.Value.Equals("") Then

                        link = Me.MakeLinkConfig(objIDControle.Value, objItemID.Value, objCollectionModule)
                        objElement = CType(objNode, Xml.XmlElement)

                        'Cria uma tag para Cada Link
                        Dim newItem As Xml.XmlNode
                        Dim newAttrib As Xml.XmlAttribute
                        'cria um objeto <a>
                        newItem = xDoc.CreateElement("a")
                        'adiciona uma borda
                        newAttrib = xDoc.CreateAttribute("border")
                        newAttrib.Value = "0"
                        'adiciona o link e o HTML original de cada elemento da IMG a A
                        objNode.Attributes.Append(newAttrib)
                        newAttrib = xDoc.CreateAttribute("href")
                        newAttrib.Value = link
                        ' border="0" is appended to the img before its OuterXml is copied, so the
                        ' copy inside the a carries it, while href goes on the a itself.
                        newItem.InnerXml = objNode.OuterXml
                        newItem.Attributes.Append(newAttrib)
                        'substitui a tag IMG, pelo A que possui o HTML original e o link dos controles
                        objNode.ParentNode.ReplaceChild(newItem, objNode)

                    End If
                Next

                HTMLLinks = xDoc("body").InnerXml

            End If

        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "SelbeRa.Engine.CodeConfigInterface.GenerateHTMLinks", ex.ToString())
            Return ""
        End Try

        Return HTMLLinks

    End Function

    ''' <summary>
    ''' The file's PAGES root has one child per page, named PAGE plus the four-digit page number;
    ''' e.g. PageId 3 selects PAGES/PAGE0003. PageCount receives the number of PAGES children. If
    ''' the file is missing, PageCount keeps its passed value and "" is returned. A missing page
    ''' node is logged and yields glossary text E27.
    ''' </summary>
    Public Function GetHTMLForm(ByVal PageId As Integer, Optional ByRef PageCount As Integer = -1) As String

        Dim strResult As String = ""

        Try
            ' HTML template path.
            Dim pathHTML As String = Ferramentas.Diretorios.GetPathName(Me.intPortalID, Me.intAreaID, Me.intFormID, CurrentUserId(), Ferramentas.Diretorios.TipoArquivo.HTML)
            If System.IO.File.Exists(pathHTML) Then

                Dim xmlDoc As New Xml.XmlDocument
                Dim strTmp As String = File.Read(pathHTML)
                xmlDoc.LoadXml("<?xml version=""1.0"" encoding=""ISO-8859-1""?>" & strTmp)
                PageCount = xmlDoc("PAGES").ChildNodes.Count
                ' XmlConvert.DecodeName turns _xHHHH_ escapes in the stored text back into their
                ' characters.
                strResult = Xml.XmlConvert.DecodeName(xmlDoc.SelectSingleNode("PAGES/PAGE" + PageId.ToString("0000")).InnerText)

            End If

        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "SelbeRa.Engine.CodeConfigInterface.GetHTMLForm", ex.ToString())
            strResult = MngGlossary.GetText("E27")
        End Try

        Return strResult

    End Function

    ''' <summary>
    ''' Converts the HTML with Toolbox.Convert.GetXMLContent and, when a body element exists,
    ''' reloads the document from that body alone so body becomes the root. Only br elements
    ''' serialized exactly as the given XHTML text are removed. Blank input is logged and gives a
    ''' document with no root.
    ''' </summary>
    Private Function LoadHMLToASCX(ByVal strHTMLContent As String) As Xml.XmlDocument

        Dim xmlDocASCX As New Xml.XmlDocument

        Try

            If String.IsNullOrWhiteSpace(strHTMLContent) Then
                Monitoring.Events.Raise(Monitoring.EventTypes.Message, "SelbeRa.Engine.CodeConfigInterface.LoadHMLToASCX", "Empty string from HTMLContent")
                Return xmlDocASCX
            End If

            xmlDocASCX = Toolbox.Convert.GetXMLContent(strHTMLContent)
            If xmlDocASCX.GetElementsByTagName("body") IsNot Nothing AndAlso xmlDocASCX.GetElementsByTagName("body").Item(0) IsNot Nothing AndAlso xmlDocASCX.GetElementsByTagName("body").Item(0).OuterXml IsNot Nothing Then
                xmlDocASCX.LoadXml(xmlDocASCX.GetElementsByTagName("body").Item(0).OuterXml.Replace("<br xmlns=""http://www.w3.org/1999/xhtml"" />", ""))
            End If

        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "SelbeRa.Engine.CodeConfigInterface.strHTMLContent", ex.ToString())
        End Try

        Return xmlDocASCX

    End Function

    ''' <summary>
    ''' Skeleton that CleanXMLHTML starts from when no ASCXVB file exists: a root holding an empty
    ''' Objetos element.
    ''' </summary>
    Private Function GetEmptyXMLEstruct() As String
        Return "<?xml version='1.0' encoding='ISO-8859-1'?><forms2005_XML><Objetos></Objetos></forms2005_XML>"
    End Function

    ''' <summary>
    ''' Values made only of spaces still pass, since only "" is rejected.
    ''' </summary>
    Private Function CheckControl(ByVal pobjItemID As Xml.XmlAttribute, ByVal pobjTipo As Xml.XmlAttribute) As Boolean

        If Not pobjItemID Is Nothing AndAlso Not pobjTipo Is Nothing AndAlso Not pobjItemID.Value.Equals("") AndAlso Not pobjTipo.Value.Equals("") Then
            Return True
        End If

        Return False

    End Function


    ''' <summary>
    ''' True when some element named ID has a first ModItemID child whose text equals ItemID
    ''' exactly.
    ''' </summary>
    Private Function CheckControlXML(ByVal objXML As Xml.XmlDocument, ByVal ID As String, ByVal ItemID As String) As Boolean

        Dim objNodeList As Xml.XmlNodeList
        Dim objNode As Xml.XmlNode

        objNodeList = objXML.GetElementsByTagName(ID)

        If objNodeList.Count > 0 Then
            For index As Integer = 0 To (objNodeList.Count - 1)
                objNode = objNodeList(index)
                If Not objNode.SelectNodes("ModItemID") Is Nothing Then
                    If (objNode.SelectNodes("ModItemID").Item(0).InnerText.Equals(ItemID)) Then
                        Return True
                    End If
                End If
            Next
        End If

        Return False

    End Function

    ''' <summary>
    ''' Builds a javascript: URL that calls AbreModal with the admin page address. The control id
    ''' and module item id are encrypted by EncQueryStr, and the three numeric IDs by EncNumber. The
    ''' %%AspxAdm%%, %%PopAdmWidth%% and %%PopAdmHeight%% tokens are not replaced here and stay in
    ''' the returned text.
    ''' </summary>
    Private Function MakeLinkConfig(ByVal ID As String, ByVal ItemID As String, ByVal objCollectionModule As CollectionModule) As String

        Dim link As String = ""

        link = ValdaRex.Management.Settings.AppSettings.Paths.Admin + Constantes.GetFormsAdmPath() + "/%%AspxAdm%%?Objeto=%%ControleID%%&ModItemID=%%ItemID%%&FormID=%%FormID%%&PortalID=%%PortalID%%&AreaID=%%AreaID%%"
        link = "javascript:AbreModal('" + link + "', %%PopAdmWidth%%, %%PopAdmHeight%%);"
        Dim ControleID As String = Library.Encryption.EncQueryStr(ID)
        Dim strItemID As String = Library.Encryption.EncQueryStr(ItemID)
        Dim PortalID As String = Library.Encryption.EncNumber(Me.intPortalID)
        Dim AreaID As String = Library.Encryption.EncNumber(Me.intAreaID)
        Dim FormID As String = Library.Encryption.EncNumber(Me.intFormID)

        link = link.Replace("%%ControleID%%", ControleID)
        link = link.Replace("%%ItemID%%", strItemID)
        link = link.Replace("%%FormID%%", FormID)
        link = link.Replace("%%PortalID%%", PortalID)
        link = link.Replace("%%AreaID%%", AreaID)

        Return link

    End Function

End Class
