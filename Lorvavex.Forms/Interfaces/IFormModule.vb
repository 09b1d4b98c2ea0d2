Namespace Interfaces
    ''' <summary>
    ''' The form user control (the engine's FormControlBase) that hosts the IFormControl controls.
    ''' </summary>
    Public Interface IFormModule

        Enum ResultValue
            OK
            NOK
            ERR
            Success = OK
        End Enum

        ''' <summary>
        ''' Outcome of a save: the result and the data object that was saved.
        ''' </summary>
        <Serializable()>
        Class SaveResult
            Public Property ExecResult As ResultValue
            ''' <summary>
            ''' Id and GUID of the saved record.
            ''' </summary>
            Public Property PKValue As Object
            Public Property GUIDValue As Object
            Public Property DataValues As IFormsDataObject
        End Class

        Event FormDataSaved(formDataObject As IFormsDataObject, autoSaved As Boolean)
        Event CancelExec()
        ReadOnly Property IsGridMode As Boolean
        ReadOnly Property FormId As Integer
        ReadOnly Property CurrentGUID As String
        ReadOnly Property ControlsConfig As Structs.ControlConfig()
        ReadOnly Property ExecConfig As Structs.FormExecConfig
        Function GetControlConfig(controlIdentifier As String) As Object
        Function GetDataSourceValue(valuePath As String) As Object
        Function GetDataSourceValue(Of T)(valuePath As String, defaultvalue As T) As T
        Function GetDataSourceCollection(textPath As String, valuePath As String, distinctText As Boolean, distinctValue As Boolean) As IEnumerable(Of Structs.ControlConfig.CollectionItem)
        Function SaveForm(validate As Boolean) As SaveResult
        Sub RegisterStartupScript(category As String, scriptContent As String)
    End Interface
End Namespace
