Option Strict On
Option Explicit On


'<summary>
'  A strongly-typed resource class for looking up localized strings of the mobile pages.
'</summary>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"),  _
 Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
 Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
Public Class LorvavexMobileTranslations
    
    Private Shared resourceMan As Global.System.Resources.ResourceManager
    
    Private Shared resourceCulture As Global.System.Globalization.CultureInfo
    
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Friend Sub New()
        MyBase.New
    End Sub
    
    '<summary>
    '  Returns the cached ResourceManager instance used by this class.
    '</summary>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Public Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
        Get
            If Object.ReferenceEquals(resourceMan, Nothing) Then
                Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("DrataVia.WFWorkflow.UI.LorvavexMobileTranslations", GetType(LorvavexMobileTranslations).Assembly)
                resourceMan = temp
            End If
            Return resourceMan
        End Get
    End Property
    
    '<summary>
    '  Overrides the current thread's CurrentUICulture property for all
    '  resource lookups using this strongly typed resource class.
    '</summary>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Public Shared Property Culture() As Global.System.Globalization.CultureInfo
        Get
            Return resourceCulture
        End Get
        Set
            resourceCulture = value
        End Set
    End Property
    
    '<summary>
    '  Looks up a localized string similar to About &quot;Lorvavex&quot;.
    '</summary>
    Public Shared ReadOnly Property jsabout() As String
        Get
            Return ResourceManager.GetString("jsabout", resourceCulture)
        End Get
    End Property
    
    '<summary>
    '  Looks up a localized string similar to Back.
    '</summary>
    Public Shared ReadOnly Property jsgoback() As String
        Get
            Return ResourceManager.GetString("jsgoback", resourceCulture)
        End Get
    End Property
    
    '<summary>
    '  Looks up a localized string similar to No Items found on the &apos;{0}&apos; process..
    '</summary>
    Public Shared ReadOnly Property jsnoItems() As String
        Get
            Return ResourceManager.GetString("jsnoItems", resourceCulture)
        End Get
    End Property
    
    '<summary>
    '  Looks up a localized string similar to No Activities were found.
    '</summary>
    Public Shared ReadOnly Property jsnoProcesses() As String
        Get
            Return ResourceManager.GetString("jsnoProcesses", resourceCulture)
        End Get
    End Property
    
    '<summary>
    '  Looks up a localized string similar to Status.
    '</summary>
    Public Shared ReadOnly Property jsprocesses() As String
        Get
            Return ResourceManager.GetString("jsprocesses", resourceCulture)
        End Get
    End Property
    
    '<summary>
    '  Looks up a localized string similar to An unexpected error occurred while retrieving data..
    '</summary>
    Public Shared ReadOnly Property jsunexpectedError() As String
        Get
            Return ResourceManager.GetString("jsunexpectedError", resourceCulture)
        End Get
    End Property
    
    '<summary>
    '  Looks up a localized string similar to Your device browser/operating system is unsupported..
    '</summary>
    Public Shared ReadOnly Property jsunsupported() As String
        Get
            Return ResourceManager.GetString("jsunsupported", resourceCulture)
        End Get
    End Property
    
    '<summary>
    '  Looks up a localized string similar to Desktop Version.
    '</summary>
    Public Shared ReadOnly Property mnuDesktopVersion() As String
        Get
            Return ResourceManager.GetString("mnuDesktopVersion", resourceCulture)
        End Get
    End Property
    
    '<summary>
    '  Looks up a localized string similar to Quit.
    '</summary>
    Public Shared ReadOnly Property mnuExit() As String
        Get
            Return ResourceManager.GetString("mnuExit", resourceCulture)
        End Get
    End Property
End Class
