' Supplies table, column and button names and a date format for the form objects. Most values are
' fetched on every access by passing a WF.Alvitix key and a default string to Settings.GetSetting.
' The module itself holds nothing between calls. The three Get...FieldName functions choose, by
' their compatForm flag, between such a setting and a fixed name. DataTimeFormat and the Compat
' properties never consult the settings.
Option Explicit On
Option Infer Off

Imports DrataVia.Library

Public Module Defaults

    ''' <summary>
    ''' TablePrefix and FieldPrefix read separate keys but share the default "N_", so configuring
    ''' one leaves the other unchanged.
    ''' </summary>
    Public ReadOnly Property TablePrefix() As String
        Get
            Return Settings.GetSetting("WF.Alvitix.TablePrefix", "N_")
        End Get
    End Property
    Public ReadOnly Property FieldPrefix() As String
        Get
            Return Settings.GetSetting("WF.Alvitix.FieldPrefix", "N_")
        End Get
    End Property
    Public ReadOnly Property TemplateFile() As String
        Get
            Return Settings.GetSetting("WF.Alvitix.TemplateFile", "FormTemplate.ascx")
        End Get
    End Property

    ''' <summary>
    ''' When compatForm is True, the fixed name is returned and the PKFieldName setting is never
    ''' read.
    ''' </summary>
    Public Function GetPKFieldName(ByVal compatForm As Boolean) As String
      If compatForm Then
        Return PKFieldNameCompat
      End If
      Return PKFieldName
    End Function

    Private ReadOnly Property PKFieldName() As String
      Get
        Return Settings.GetSetting("WF.Alvitix.PKFieldName", "Id")
      End Get
    End Property

    Private ReadOnly Property PKFieldNameCompat() As String
      Get
        Return "CodigoAutomatico"
      End Get
    End Property

    ''' <summary>
    ''' Chooses in the same way as GetPKFieldName: True gives the fixed "GUID", False gives the
    ''' setting with default "ItemGUID".
    ''' </summary>
    Public Function GetIdentifierFieldName(ByVal compatForm As Boolean) As String
      If compatForm Then
        Return IdentifierFieldNameCompat
      End If
      Return IdentifierFieldName
    End Function

    Private ReadOnly Property IdentifierFieldName() As String
      Get
        Return Settings.GetSetting("WF.Alvitix.IdentifierFieldName", "ItemGUID")
      End Get
    End Property

    Private ReadOnly Property IdentifierFieldNameCompat() As String
      Get
        Return "GUID"
      End Get
    End Property

    ''' <summary>
    ''' Chooses in the same way again: True gives the fixed "CodigoUsuario", False gives the setting
    ''' with default "UserId".
    ''' </summary>
    Public Function GetUserIdFieldName(ByVal compatForm As Boolean) As String
      If compatForm Then
        Return UserIdFieldNameCompat
      End If
      Return UserIdFieldName
    End Function

    Private ReadOnly Property UserIdFieldName As String
      Get
        Return Settings.GetSetting("WF.Alvitix.UserIdFieldName", "UserId")
      End Get
    End Property

    Private ReadOnly Property UserIdFieldNameCompat() As String
      Get
        Return "CodigoUsuario"
      End Get
    End Property

    Public ReadOnly Property ParentGUIDFieldName As String
      Get
        Return Settings.GetSetting("WF.Alvitix.ParentGUIDFieldName", "ParentGUID")
      End Get
    End Property

    ''' <summary>
    ''' RelatedIdFieldName and RelatedIdName use different keys with the same default "ItemId", so
    ''' they can only differ once one of them is configured.
    ''' </summary>
    Public ReadOnly Property RelatedIdFieldName As String
      Get
        Return Settings.GetSetting("WF.Alvitix.RelatedIdFieldName", "ItemId")
      End Get
    End Property

    Public ReadOnly Property RelatedIdName As String
      Get
        Return Settings.GetSetting("WF.Alvitix.RelatedIdName", "ItemId")
      End Get
    End Property

    Public ReadOnly Property OKButtonValue As String
      Get
        Return Settings.GetSetting("WF.Alvitix.OKButtonValue", "NINKIOKBTN")
      End Get
    End Property

    Public ReadOnly Property OKButtonText() As String
      Get
        Return Settings.GetSetting("WF.Alvitix.OKButtonText", "OK")
      End Get
    End Property

    ''' <summary>
    ''' This is a .NET custom format string: four-digit year, 24-hour HH, and a literal T, which is
    ''' not a format specifier. It carries no fraction of a second and no UTC offset, so a value
    ''' formatted with it and parsed back loses both.
    ''' </summary>
    Public ReadOnly Property DataTimeFormat As String
      Get
        Return "yyyy-MM-ddTHH:mm:ss"
      End Get
    End Property

End Module
