' Decides whether a "DATA:" identifier points to a form field marked sensitive. It takes a form
' alias and a field alias from the identifier, loads that form's XML definition and reads the
' matching field's Sensivel value. Results are cached per form and field. Any error is logged and
' gives False.
Imports DrataVia.SelbeRa.Toolbox
Imports DrataVia.Library
Imports DrataVia.SelbeRa.Management
Imports System.Xml
Imports System.Web
Imports DrataVia.Monitoring

Public Class SensibleDataProvider
    Inherits DrataVia.WFWorkflow.Objects.SensibleDataSource

    Public Overrides Function IsSensibleData(ByVal identifier As String) As Boolean
        Try
            ' The prefix check is case-sensitive, and these early returns are not cached.
            If Not identifier.StartsWith("DATA:") Then Return False

            Dim lorvavexFormIdentifier As String = DrataVia.Library.Text.GetEnclosedContent(identifier, "]", "/", 0, False)
            ' The field alias is the text after the last "/" with "@" and "%%" removed, for
            ' example "@Cliente%%" becomes "Cliente".
            Dim sdata As String = identifier.Substring(identifier.LastIndexOf("/") + 1).Replace("@", String.Empty).Replace("%%", String.Empty)
            If String.IsNullOrWhiteSpace(lorvavexFormIdentifier) OrElse String.IsNullOrWhiteSpace(sdata) Then
                Return False
            End If

            Dim cacheKey As String = String.Format("Lorvavex.Forms.SensibleData.{0}.{1}", lorvavexFormIdentifier, sdata)
            ' The cache is read only when a web request exists, though the result is saved to the
            ' cache in every case.
            If HttpContext.Current IsNot Nothing Then
                Dim sdataCache As Object = CacheManagement.GetFromCache(cacheKey)
                If sdataCache IsNot Nothing Then Return CBool(sdataCache)
            End If

            Dim isSensible As Boolean = False
            ' An unknown form alias gives False, which is cached.
            Dim form = ORMForm.GetInfobyAlias(lorvavexFormIdentifier)
            If form IsNot Nothing Then
                Dim xDoc As New XmlDocument
                Dim formTemplate As String = Ferramentas.Diretorios.GetPathName(form.PortalId, form.AreaId, form.Id, DataTools.CurrentUserId, Ferramentas.Diretorios.TipoArquivo.XMLFORM)
                xDoc.Load(formTemplate)

                For Each xFields As XmlNode In xDoc.GetElementsByTagName("Objetos").Item(0).ChildNodes
                    ' Field aliases are compared case-insensitively. The first match decides, and
                    ' a match without Sensivel gives False.
                    If xFields("Apelido") IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(xFields("Apelido").InnerText) AndAlso xFields("Apelido").InnerText.Equals(sdata, StringComparison.InvariantCultureIgnoreCase) Then
                        If xFields("Sensivel") Is Nothing Then Exit For

                        ' Text that CBool cannot convert throws, and the catch below then returns
                        ' False without caching it.
                        isSensible = CBool(xFields("Sensivel").InnerText)
                        Exit For
                    End If
                Next
            End If

            CacheManagement.SaveToCache(cacheKey, isSensible)
            Return isSensible
        Catch ex As Exception
            Events.Raise(EventTypes.Erroprevisto, "Forms.IsSensibleData", ex.ToString)
            Return False
        End Try
    End Function

End Class
