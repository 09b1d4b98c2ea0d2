Imports SELVILOR.Alvitix.Objects

Namespace Global.SELVILOR.Alvitix.Services.Management

    ''' <summary>
    ''' The forms and their published configurations, as the integrations (Lorvavex) and the
    ''' designer read them. A publishId of 0 means the last publication.
    ''' </summary>
    Public Class FormInfo

        Public Shared Function GetInfo(formId As Integer) As Objects.Form
            Return Global.SELVILOR.Alvitix.Management.Form.GetInfo(formId)
        End Function

        Public Shared Function GetInfobyGuid(formGuid As String) As Objects.Form
            Return Global.SELVILOR.Alvitix.Management.Form.GetInfobyGUID(formGuid)
        End Function

        ''' <summary>
        ''' The published forms of the area, of every area for 0; Nothing when there are none.
        ''' </summary>
        Public Shared Function ListPublished(Optional areaId As Integer = 0) As IEnumerable(Of Objects.Form)
            Return Global.SELVILOR.Alvitix.Management.Form.List(areaId, True)
        End Function

        ''' <summary>
        ''' Typed copies of the published fields, so callers may change them; Nothing when the
        ''' form was never published.
        ''' </summary>
        Public Shared Function GetPublishedFields(formId As Integer, Optional publishId As Integer = 0) As IEnumerable(Of FormField)
            Dim fields As IEnumerable(Of FormField) = GetPublishedConfig(formId, publishId).Fields
            If fields Is Nothing Then Return Nothing
            Return Global.SELVILOR.Alvitix.Management.FormField.ConvertToTypedFields(fields)
        End Function

        Public Shared Function GetPublishedDataSources(formId As Integer, Optional publishId As Integer = 0) As IEnumerable(Of Objects.DataSource)
            Return GetPublishedConfig(formId, publishId).DataSources
        End Function

        ''' <summary>
        ''' The XML model of the published data (see Publish), used as the attachment format of the
        ''' workflow steps that fill the form.
        ''' </summary>
        Public Shared Function GetPublishedDataFormat(formId As Integer, Optional publishId As Integer = 0) As String
            Return GetPublishedConfig(formId, publishId).DataStructure
        End Function

        ''' <summary>
        ''' The url of the export package of the form (see Engine.Export), or Nothing.
        ''' </summary>
        Public Shared Function GetFormsExportPackage(formId As Integer) As String
            Return Global.SELVILOR.Alvitix.Engine.Export.GetExportedFormFiles(formId)
        End Function

        Private Shared Function GetPublishedConfig(formId As Integer, publishId As Integer) As Objects.PublishedForm.PublishedConfig
            If publishId = 0 Then Return Global.SELVILOR.Alvitix.Management.PublishedForm.GetLastPublishedConfig(formId)
            Return Global.SELVILOR.Alvitix.Management.PublishedForm.GetPublishedConfig(formId, publishId)
        End Function

    End Class

End Namespace
