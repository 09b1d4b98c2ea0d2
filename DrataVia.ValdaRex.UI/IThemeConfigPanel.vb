''' <summary>
''' Declares a contract requiring implementers to expose a read-only Name string and a Save function
''' returning Boolean.
''' </summary>
Public Interface IThemeConfigPanel

#Region "Properties"

    ReadOnly Property Name As String

#End Region

#Region "Methods"

    Function Save() As Boolean

#End Region

End Interface
