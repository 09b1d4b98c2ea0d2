' Loads a module's settings from a binary-serialized Hashtable kept as a string on a content
' record, and writes them back. GetSettings picks the published record in visualization mode and
' the content config record otherwise, deserializes it, creates a T, sets its Id and hands the
' table to the derived OnLoad. The ReadValue overloads return the fallback when the table is
' Nothing, the key is absent or the value will not convert. The protected Save overload replaces
' the whole MetaValues string on the config record.
Imports DrataVia.Library
Imports System.Configuration
Imports Newtonsoft.Json

''' <summary>
''' Creates a default template to load all Module settings with default values.
''' </summary>
<Serializable()>
Public MustInherit Class ModuleSettingsBase(Of T As {New, ModuleSettingsBase(Of T)})

#Region " Properties "

    ''' <summary>
    ''' GetSettings assigns this before OnLoad runs, so derived OnLoad and Save code can rely on it.
    ''' JsonIgnore keeps it out of JSON output.
    ''' </summary>
    <JsonIgnore()>
    Protected Friend Property Id As Integer

#End Region

#Region " Public Shared Methods "

    Public MustOverride Function Save() As Boolean

    ''' <summary>
    ''' Retrieves the settings for the requested Id
    ''' </summary>
    ''' <param name="id">Id of the requested module</param>
    Public Shared Function GetSettings(ByVal id As Integer) As T
        Dim metavalues As Hashtable = Nothing
        If ValdaRex.Management.Settings.Request.IsVisualizationMode Then
            metavalues = GetPublishedSettings(id)
        Else
            metavalues = GetModuleSettings(id)
        End If
        ' The New constraint allows Activator.CreateInstance. Id is set before Load so that OnLoad
        ' already sees it.
        Dim sets As T = Activator.CreateInstance(Of T)
        sets.Id = id
        ' metavalues is Nothing when no record exists or its string is blank; OnLoad still runs
        ' and receives Nothing.
        Return sets.Load(metavalues)
    End Function


#End Region

#Region " Private Methods "

    Protected Shared Function GetModuleSettings(ByVal id As Integer) As Hashtable
        Dim ContentConfig As ValdaRex.ValueObjects.ContentConfig = ValdaRex.Management.Content.Config.GetInfo(id)
        Dim metavalues As Hashtable = Nothing
        ' The ?. makes a missing record behave like a blank string. TryCast yields Nothing if the
        ' deserialized object is not a Hashtable.
        If Not String.IsNullOrWhiteSpace(ContentConfig?.MetaValues) Then
            metavalues = TryCast(Library.Objects.GetObjectFromString(GetType(Hashtable), SettingsSerializeAs.Binary, ContentConfig.MetaValues), Hashtable)
        End If
        Return metavalues
    End Function

    Protected Shared Function GetPublishedSettings(ByVal id As Integer) As Hashtable
        Dim PublishedContent As ValdaRex.ValueObjects.PublishedContent = ValdaRex.Management.Content.Published.GetInfo(id)
        Dim metavalues As Hashtable = Nothing
        If Not String.IsNullOrWhiteSpace(PublishedContent?.MetaValues) Then
            metavalues = TryCast(Library.Objects.GetObjectFromString(GetType(Hashtable), SettingsSerializeAs.Binary, PublishedContent.MetaValues), Hashtable)
        End If
        Return metavalues
    End Function

    ''' <summary>
    ''' The cast holds because T is constrained to this base type and GetSettings created the
    ''' instance as T.
    ''' </summary>
    Private Function Load(ByVal values As Hashtable) As T
        OnLoad(values)
        Return DirectCast(Me, T)
    End Function

    Protected MustOverride Sub OnLoad(ByVal values As Hashtable)

    ''' <summary>
    ''' Returns False without writing when no config record exists for id; otherwise the previous
    ''' MetaValues string is fully overwritten.
    ''' </summary>
    Protected Overridable Function Save(ByVal id As Integer, ByVal metavalues As Hashtable) As Boolean
        Dim ContentConfig As ValdaRex.ValueObjects.ContentConfig = ValdaRex.Management.Content.Config.GetInfo(id)
        If ContentConfig IsNot Nothing Then
            ContentConfig.MetaValues = Library.Objects.ConvertObjectToString(metavalues, SettingsSerializeAs.Binary)
            ValdaRex.Management.Content.Config.Update(ContentConfig)
            Return True
        Else
            Return False
        End If
    End Function

    Protected Shared Function ReadValue(values As Hashtable, key As String, fallback As Integer) As Integer
        Dim result As Integer = fallback
        ' values?.ContainsKey gives Nothing for a null table, which If treats as False. "12" gives
        ' 12, while "abc" throws in CInt and falls back.
        If values?.ContainsKey(key) Then
            Try
                result = CInt(values(key))
            Catch ex As Exception
                result = fallback
            End Try
        End If
        Return result
    End Function

    Protected Shared Function ReadValue(values As Hashtable, key As String, fallback As Boolean) As Boolean
        Dim result As Boolean = fallback
        If values?.ContainsKey(key) Then
            Try
                ' "True" or a nonzero number converts; a string such as "yes" throws and falls
                ' back.
                result = CBool(values(key))
            Catch ex As Exception
                result = fallback
            End Try
        End If
        Return result
    End Function

    Protected Shared Function ReadValue(values As Hashtable, key As String, Optional fallback As String = Nothing) As String
        Dim result As String = fallback
        If values?.ContainsKey(key) Then
            ' Only values already stored as String are used. A stored Integer 5 is not converted
            ' and gives the fallback.
            result = TryCast(values(key), String)
            If result Is Nothing Then
                result = fallback
            End If
        End If
        Return result
    End Function

#End Region

End Class
