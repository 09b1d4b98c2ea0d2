' Applies one property edit, posted as an XML request body, to a form's stored XML definition
' file. The page reads controle, value, prop and formid from the body, looks up the form's portal
' and area to build the file path, then finds the control's element and overwrites or appends the
' named property beneath it. Procedure-related properties are grouped under a Procedure child that
' is created when missing. Any exception is caught and raised as an error event.
Imports DrataVia.Monitoring
Imports DrataVia.SelbeRa.Structs
Imports System.Xml
Imports System.IO
Imports DrataVia.SelbeRa.Management.Ferramentas

Namespace DrataVia.SelbeRa.UI
Public Class FormsUpdate
    Inherits System.Web.UI.Page

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim oReadStream As StreamReader
        Dim oDoc As XmlDocument = New XmlDocument()

        Try
            Dim XMLArquivoSaida As String
            oReadStream = New StreamReader(Request.InputStream)

            Dim doc As New XmlDocument()
            doc.LoadXml(oReadStream.ReadToEnd())
            oReadStream.Close()

            Dim Controle = doc.DocumentElement.SelectSingleNode("controle").InnerText

            ' A control name containing RADEDITORSAVEDTAG ends the request here, before any file
            ' is read or cache headers are set.
            If Controle.Contains("RADEDITORSAVEDTAG") Then
                Exit Sub
            End If


            Dim Value = doc.DocumentElement.SelectSingleNode("value").InnerText
            Dim Prop = doc.DocumentElement.SelectSingleNode("prop").InnerText
            ' CInt throws on a non-numeric formid, which sends control straight to the Catch
            ' block.
            Dim FormID As Integer = CInt(doc.DocumentElement.SelectSingleNode("formid").InnerText)

            Dim _dlform As New DrataVia.SelbeRa.Management.DLFormulario
            Dim _ConfFormulario As New confFormulario
            _ConfFormulario = _dlform.GetInfo_FormID(FormID, DrataVia.SelbeRa.Management.DataTools.CurrentUserId)

            Dim PortalID, AreaID As Integer
            PortalID = _ConfFormulario.PortalID
            AreaID = _ConfFormulario.AreaID

            ' The file path combines the form's portal and area, the form id and the current user
            ' id.
            XMLArquivoSaida = DrataVia.SelbeRa.Management.Ferramentas.Diretorios.GetPathName(PortalID, AreaID, FormID, DrataVia.SelbeRa.Management.DataTools.CurrentUserId, Diretorios.TipoArquivo.Form)

            oReadStream.Close()
            oReadStream = Nothing

            oDoc.Load(XMLArquivoSaida)

            Dim oXmlNodeListControle As XmlNodeList
            oXmlNodeListControle = oDoc.GetElementsByTagName(Controle)

            ' Only the first element named after the control is edited; when none exists the file
            ' is neither changed nor saved.
            If (oXmlNodeListControle.Count > 0) Then

                Dim oXmlNodeListProp As XmlNodeList
                Dim oXmlElementControl As XmlElement = oXmlNodeListControle(0)

                oXmlNodeListProp = oXmlElementControl.GetElementsByTagName(Prop)

                ' Non-numeric values fall back to defaults: a MaxLenght of "abc" becomes 100, and
                ' an empty Rows becomes 0.
                If Prop = "MaxLenght" Then
                    Value = IIf(IsNumeric(Value), Value, 100)
                ElseIf Prop = "Rows" OrElse Prop = "RepeatColums" Then
                    Value = IIf(IsNumeric(Value), Value, 0)
                End If

                ' GetElementsByTagName searches all descendants, so an existing property element
                ' anywhere below the control, including inside Procedure, is overwritten in place.
                If (oXmlNodeListProp.Count > 0) Then
                    oXmlElementControl = oXmlNodeListProp(0)
                    oXmlElementControl.InnerText = Value
                Else If (Prop = "NomeProcedure" Or Prop = "ParametroSaidaText" Or Prop = "ParametroSaidaValue" _
                    Or Prop = "NomeProcedureSel" Or Prop = "ParametroSaidaSel" Or Prop = "NomeProcedureComplete" _
                    Or Prop = "ParametroSaidaComplete") Then
                    oXmlNodeListProp = oXmlElementControl.GetElementsByTagName("Procedure")
                    If (oXmlNodeListProp.Count = 0) Then
                        Dim NewChildNode As XmlElement = oDoc.CreateElement("Procedure")
                        oXmlElementControl.AppendChild(NewChildNode)

                    End If
                    ' The query is repeated so that a Procedure element created just above is
                    ' found and used.
                    oXmlNodeListProp = oXmlElementControl.GetElementsByTagName("Procedure")
                    oXmlElementControl = oXmlNodeListProp(0)

                    Dim NewChildNode2 As XmlElement = oDoc.CreateElement(Prop)
                    NewChildNode2.InnerText = Value
                    oXmlElementControl.AppendChild(NewChildNode2)


                Else

                    ' Any other property not yet present is appended directly under the control
                    ' element.
                    Dim NewChildNode As XmlElement = oDoc.CreateElement(Prop)
                    NewChildNode.InnerText = Value
                    oXmlElementControl.AppendChild(NewChildNode)

                End If

                oDoc.Save(XMLArquivoSaida)
                oXmlElementControl = Nothing
                oXmlNodeListProp = Nothing
            End If

            oDoc = Nothing

            ' These headers mark the response private, already expired and not storable, so it is
            ' never served from a cache.
            Response.Cache.SetExpires(DateTime.Now.AddMinutes(-1))
            Response.Cache.SetCacheability(System.Web.HttpCacheability.Private)
            Response.Cache.SetValidUntilExpires(False)
            Response.Cache.SetNoStore()
        Catch ex As Exception
            ' The exception is only raised as an error event tagged with this page's name; nothing
            ' is rethrown.
            DrataVia.Monitoring.Events.Raise(EventTypes.Error, "SelbeRa.UI.FormsUpdate", ex.ToString)
        End Try
    End Sub

End Class
End Namespace
