Option Strict On
Option Explicit On

Imports System

Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
    Friend Class LocalGlossary
        
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo
        
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>  _
        Friend Sub New()
            MyBase.New
        End Sub
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("WF.Alvitix.Lorvavex.LocalGlossary", GetType(LocalGlossary).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        Friend Shared ReadOnly Property datasources() As String
            Get
                Return ResourceManager.GetString("datasources", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property docmob() As String
            Get
                Return ResourceManager.GetString("docmob", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property docmobfill() As String
            Get
                Return ResourceManager.GetString("docmobfill", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property docoff() As String
            Get
                Return ResourceManager.GetString("docoff", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property docoffcancel() As String
            Get
                Return ResourceManager.GetString("docoffcancel", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property docoffcancelled() As String
            Get
                Return ResourceManager.GetString("docoffcancelled", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property docoffcreated() As String
            Get
                Return ResourceManager.GetString("docoffcreated", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property errentrypoint() As String
            Get
                Return ResourceManager.GetString("errentrypoint", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property errform() As String
            Get
                Return ResourceManager.GetString("errform", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property errsummary() As String
            Get
                Return ResourceManager.GetString("errsummary", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property errusers() As String
            Get
                Return ResourceManager.GetString("errusers", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property forminfo() As String
            Get
                Return ResourceManager.GetString("forminfo", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property formname() As String
            Get
                Return ResourceManager.GetString("formname", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property mobileform() As String
            Get
                Return ResourceManager.GetString("mobileform", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property multiple() As String
            Get
                Return ResourceManager.GetString("multiple", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ninkimattachment() As String
            Get
                Return ResourceManager.GetString("ninkimattachment", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ninkimform() As String
            Get
                Return ResourceManager.GetString("ninkimform", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property offlinetitle() As String
            Get
                Return ResourceManager.GetString("offlinetitle", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property predecessor() As String
            Get
                Return ResourceManager.GetString("predecessor", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property returnpoint() As String
            Get
                Return ResourceManager.GetString("returnpoint", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property usersoff() As String
            Get
                Return ResourceManager.GetString("usersoff", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
