' Reads each form's XML configuration file. The file path comes from Diretorios.GetPathName, built
' from the form's portal, area and id and the current user. GetFormDIVs collects the Apelido
' values of DIV elements under the Objetos node. By default it first calls GetDependentDivs, which
' gathers DependencyValue attributes from Radio, Combo and CheckBox items, and skips any DIV
' element whose name appears in that list. The two GetXmlConfig overloads return the whole
' document, looked up by form alias or by form id. They give Nothing when the file is missing or
' empty, or when loading fails.
Imports DrataVia.SelbeRa.Structs
Imports DrataVia.SelbeRa.Management.Ferramentas
Imports DrataVia.Monitoring
Imports System.XML
Imports System.IO

Namespace Tools
Public Module FormConfiguration

    ''' <summary>
    ''' Return a List(Of String) with DIVs alias present in an XML file of a transaction.
    ''' </summary>
    ''' <param name="formId">Transaction ID</param>
    ''' <returns>List(Of String) with DIVs alias</returns>
    Function GetFormDIVs(ByVal formId As Integer, Optional ByVal excludeDependency As Boolean = True) As List(Of String)
        Dim objFid As New DLFormulario
        Dim objFormulario As New confFormulario
        Dim pathXML As String
        Dim lxmlDoc As XmlDocument
        Dim lxmlNodes As XmlNodeList
        Dim divNames As New List(Of String)
        Dim divDpen As New List(Of String)

        ' When excludeDependency is False, divDpen stays empty and no DIV is filtered out. This
        ' also avoids a second read of the file.
        If excludeDependency = True Then
            divDpen = GetDependentDivs(formId)
        End If

        objFormulario = objFid.GetInfo_FormID(formId, DataTools.CurrentUserId())
        pathXML = Diretorios.GetPathName(objFormulario.PortalID, objFormulario.AreaID, formId, DataTools.CurrentUserId, Ferramentas.Diretorios.TipoArquivo.XMLConfig)
        ' A missing file yields an empty list. This method has no Try, so parse errors reach the
        ' caller.
        If File.Exists(pathXML) Then
            lxmlDoc = New XmlDocument
            lxmlDoc.Load(pathXML)
            lxmlNodes = lxmlDoc.SelectNodes("*/Objetos")
            For Each lxmlNode As XmlNode In lxmlNodes(0).ChildNodes
                ' The DIV test ignores case through ToUpper. The dependency test compares the
                ' element name exactly. Example: DIV1 with Apelido "a", DIV2 with Apelido "a", and
                ' DIV3 listed as a dependency give the result ["a"].
                If lxmlNode.Name.ToUpper().Contains("DIV") AndAlso Not divDpen.Contains(lxmlNode.Name) AndAlso Not divNames.Contains(lxmlNode("Apelido").InnerText) Then
                    divNames.Add(lxmlNode("Apelido").InnerText)
                End If
            Next
        End If

        Return divNames
    End Function

    Function GetDependentDivs(ByVal formId As Integer) As List(Of String)
        Dim objFid As New DLFormulario
        Dim objFormulario As New confFormulario
        Dim pathXML As String
        Dim lxmlDoc As XmlDocument
        Dim lxmlNodes As XmlNodeList
        Dim divDpen As New List(Of String)

        objFormulario = objFid.GetInfo_FormID(formId, DataTools.CurrentUserId())
        pathXML = Diretorios.GetPathName(objFormulario.PortalID, objFormulario.AreaID, formId, DataTools.CurrentUserId, Ferramentas.Diretorios.TipoArquivo.XMLConfig)
        If File.Exists(pathXML) Then
            lxmlDoc = New XmlDocument
            lxmlDoc.Load(pathXML)
            lxmlNodes = lxmlDoc.SelectNodes("*/Objetos")
            For Each lxmlNode As XmlNode In lxmlNodes(0).ChildNodes
                ' These name checks are case sensitive and match anywhere in the element name,
                ' such as "RadioList".
                If lxmlNode.Name.Contains("Radio") OrElse lxmlNode.Name.Contains("Combo") OrElse lxmlNode.Name.Contains("CheckBox") Then
                    If Not lxmlNode("Items") Is Nothing Then
                        For Each nodeItem As XmlNode In lxmlNode("Items").ChildNodes
                            ' Items with a missing or blank DependencyValue are skipped, and
                            ' repeated values are kept once. Each value is later compared to DIV
                            ' element names in GetFormDIVs.
                            If Not nodeItem.Attributes("DependencyValue") Is Nothing AndAlso Not String.IsNullOrWhiteSpace(nodeItem.Attributes("DependencyValue").Value) AndAlso Not divDpen.Contains(nodeItem.Attributes("DependencyValue").Value) Then
                                divDpen.Add(nodeItem.Attributes("DependencyValue").Value)
                            End If
                        Next
                    End If
                End If
            Next
        End If

        Return divDpen
    End Function

    Public Function GetXmlConfig(aliasForm As String) As XmlDocument
        Try
            Dim xmlConfig As New XmlDocument
            Dim formularioDl As New DLFormulario
            Dim objFormulario As New confFormulario
            Dim pathXML As String
            Dim xmlContent As String
            Dim divNames As New List(Of String)

            ' The form is looked up by alias, so its Id gives the file path. This overload reads
            ' the text first and parses it with LoadXml.
            objFormulario = formularioDl.GetInfo_Apelido(aliasForm, DrataVia.SelbeRa.Management.DataTools.CurrentUserId)
            pathXML = DrataVia.SelbeRa.Management.Ferramentas.Diretorios.GetPathName(objFormulario.PortalID, objFormulario.AreaID, objFormulario.Id, DrataVia.SelbeRa.Management.DataTools.CurrentUserId, DrataVia.SelbeRa.Management.Ferramentas.Diretorios.TipoArquivo.XMLConfig)
            If File.Exists(pathXML) Then
                xmlContent = File.ReadAllText(pathXML)
                xmlConfig.LoadXml(xmlContent)
                ' A file that exists but parses to an empty InnerXml still returns Nothing.
                If Not xmlConfig Is Nothing AndAlso Not String.IsNullOrWhiteSpace(xmlConfig.InnerXml) Then Return xmlConfig
            End If
            Return Nothing
        Catch ex As Exception
            ' Load or parse failures are logged under EventCodes.ConfigXML, and the caller just
            ' sees Nothing.
            Events.Raise(EventTypes.CriticalError, "FormConfig.GetXmlConfig()", ex.ToString(), EventCodes.ConfigXML, Nothing)
            Return Nothing
        End Try
    End Function

    Public Function GetXmlConfig(ByVal formId As Integer) As XmlDocument
        Try
            Dim xmlConfig As New XmlDocument
            Dim formularioDl As New DLFormulario
            Dim objFormulario As New confFormulario
            Dim pathXML As String
            Dim divNames As New List(Of String)

            ' This overload resolves the path from the id directly and loads the file with
            ' XmlDocument.Load. Otherwise it gives the same results as the alias overload.
            objFormulario = formularioDl.GetInfo_FormID(formId, DataTools.CurrentUserId())
            pathXML = Diretorios.GetPathName(objFormulario.PortalID, objFormulario.AreaID, formId, DataTools.CurrentUserId, Ferramentas.Diretorios.TipoArquivo.XMLConfig)
            If File.Exists(pathXML) Then
                xmlConfig.Load(pathXML)
                If Not xmlConfig Is Nothing AndAlso Not String.IsNullOrWhiteSpace(xmlConfig.InnerXml) Then Return xmlConfig
            End If

            Return Nothing
        Catch ex As Exception
            Events.Raise(EventTypes.CriticalError, "FormConfig.GetXmlConfig()", ex.ToString(), EventCodes.ConfigXML, Nothing)
            Return Nothing
        End Try
    End Function

End Module
End Namespace
