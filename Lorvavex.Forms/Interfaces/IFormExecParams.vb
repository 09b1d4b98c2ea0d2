Namespace Interfaces
    ''' <summary>
    ''' Run settings of a form on a page (which form, item, sections and mode).
    ''' </summary>
    Public Interface IFormExecParams
        Property FormAlias As String
        Property FormItemId As Integer
        Property ParentGUID As String
        Property IsTestMode As Boolean
        Property Enabled As Boolean
        Property SerializedValues As String
        Property GridControls As IEnumerable(Of String)
        Property DisabledSections As IEnumerable(Of String)
        Property HiddenSections As IEnumerable(Of String)
        Property OverridenFiles As Dictionary(Of String, String)
    End Interface
End Namespace
