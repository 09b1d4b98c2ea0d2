' Reads three designer switches through DrataVia.Library.Settings on every property access, and
' nothing is stored in the class between reads.
Imports DrataVia.Library

''' <summary>
''' Being NotInheritable with only Shared members, it works as a holder that is never instantiated.
''' </summary>
Public NotInheritable Class LorvavexSettings

    Public Shared ReadOnly Property UseLegacyDesigner As Boolean
        Get
            Return DrataVia.Library.Settings.GetSetting(Of Boolean)("Lorvavex.Designer.UseLegacy", False)
        End Get
    End Property

    Public Shared ReadOnly Property ForceHTML5 As Boolean
        Get
            Return DrataVia.Library.Settings.GetSetting(Of Boolean)("Lorvavex.Designer.ForceHTML5", True)
        End Get
    End Property

    Public Shared ReadOnly Property HideLegacyOptions As Boolean
        Get
            Return DrataVia.Library.Settings.GetSetting(Of Boolean)("Lorvavex.Designer.HideLegacyOptions", True)
        End Get
    End Property

End Class
