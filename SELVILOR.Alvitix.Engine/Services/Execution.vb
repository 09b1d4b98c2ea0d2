' Gives the integrations and the API one entry point for running a published form by its id.
' GetExecEngine builds the engine object, and GetFormDefinition joins the form's stored title with
' the engine's field definitions. Every other member passes its arguments unchanged to
' FormExecution and returns its result. The module keeps no state of its own, so each call reads
' what it needs anew.
Imports Newtonsoft.Json.Linq
Imports SELVILOR.Alvitix.Objects
Imports SELVILOR.Alvitix.Engine.Execution

Namespace Global.SELVILOR.Alvitix.Services

    ''' <summary>
    ''' Running a published form for the integrations (Lorvavex) and the API: the engine's
    ''' FormExecution and FormManagement, by form id.
    ''' </summary>
    Public Module Execution

        ''' <summary>
        ''' Builds a new FormManagement on each call, so two calls never share an engine instance.
        ''' </summary>
        Public Function GetExecEngine(formId As Integer) As IAlvitixEngine
            Return New FormManagement(formId)
        End Function

        ''' <summary>
        ''' The fields' mobile definitions after the data sources have been applied to them.
        ''' </summary>
        Public Function GetFormDefinition(formId As Integer, formFields As IEnumerable(Of FormField), sourcesUrl As String) As ApiFormDefinition
            ' When GetInfo returns Nothing, the definition is still built, but with a Nothing
            ' Title.
            Dim formInfo As Objects.Form = Global.SELVILOR.Alvitix.Management.Form.GetInfo(formId)
            ' The fields come from a new engine for the same formId, and sourcesUrl is copied as
            ' given.
            Return New ApiFormDefinition With {.FormId = formId,
                                               .Title = If(formInfo Is Nothing, Nothing, formInfo.Title),
                                               .SourcesUrl = sourcesUrl,
                                               .Fields = GetExecEngine(formId).GetDefinition(formFields)}
        End Function

        Public Function GetFormFields(formGuid As String, itemId As Integer) As IEnumerable(Of FormField)
            Return FormExecution.GetFormFields(formGuid, itemId)
        End Function

        Public Sub LoadDataSources(fieldsInfo As IEnumerable(Of FormField), Optional overrideDataSources As Dictionary(Of Integer, DataTable) = Nothing, Optional replaceCurrentItems As Boolean = False)
            FormExecution.LoadDataSources(fieldsInfo, overrideDataSources, replaceCurrentItems)
        End Sub

        ''' <summary>
        ''' Names of the fields that depend, directly or through other fields, on the trigger field
        ''' in the last published configuration.
        ''' </summary>
        Public Function GetDependentFields(formId As Integer, triggerName As String) As IEnumerable(Of String)
            ' The list starts empty, so the result holds only the names that AppendDependentFields
            ' adds to it.
            Dim fieldNames As New List(Of String)
            ' This reads the last published configuration, not the current design, so field
            ' changes that have not been published are not seen here.
            FormExecution.AppendDependentFields(fieldNames, Global.SELVILOR.Alvitix.Management.PublishedForm.GetLastPublishedConfig(formId), triggerName)
            Return fieldNames
        End Function

        Public Function GetUpdatedValues(formId As Integer, triggerName As String, fieldsInfo As IEnumerable(Of FormField)) As List(Of Object)
            ' The fourth argument of FormExecution.GetUpdatedValues is always passed as Nothing
            ' from here.
            Return FormExecution.GetUpdatedValues(formId, triggerName, fieldsInfo, Nothing)
        End Function

        Public Function GetLoadedObject(formId As Integer, existingId As Integer, fieldsInfo As IEnumerable(Of FormField), execInfo As JObject) As DBBaseObject
            Return FormExecution.GetLoadedObject(formId, existingId, fieldsInfo, execInfo)
        End Function

        Public Function SaveFormData(formId As Integer, compatible As Boolean, formDataObject As DBBaseObject) As Integer
            Return FormExecution.SaveFormData(formId, compatible, formDataObject)
        End Function

        Public Sub SetObjectValue(formId As Integer, ByRef formObject As DBBaseObject, propertyName As String, propertyValue As Object)
            FormExecution.SetObjectValue(formId, formObject, propertyName, propertyValue)
        End Sub

        Public Function GetObjectValue(formId As Integer, formObject As DBBaseObject, propertyName As String) As Object
            Return FormExecution.GetObjectValue(formId, formObject, propertyName)
        End Function

        Public Function GetXMLData(formId As Integer, loadedItem As DBBaseObject) As String
            Return FormExecution.GetXMLData(formId, loadedItem)
        End Function

    End Module

End Namespace
