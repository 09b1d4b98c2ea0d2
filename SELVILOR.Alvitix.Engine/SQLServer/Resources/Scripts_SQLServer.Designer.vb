Namespace SQLServer.Resources

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Class Scripts_SQLServer

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        Friend Sub New()
            MyBase.New()
        End Sub

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("SELVILOR.Alvitix.Engine.Scripts.SQLServer", GetType(Scripts_SQLServer).Assembly)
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

        Friend Shared ReadOnly Property addboolean() As String
            Get
                Return ResourceManager.GetString("addboolean", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property adddate() As String
            Get
                Return ResourceManager.GetString("adddate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property adddecimal() As String
            Get
                Return ResourceManager.GetString("adddecimal", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property adddefault() As String
            Get
                Return ResourceManager.GetString("adddefault", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property adddefaultdate() As String
            Get
                Return ResourceManager.GetString("adddefaultdate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property addgetdate() As String
            Get
                Return ResourceManager.GetString("addgetdate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property addint() As String
            Get
                Return ResourceManager.GetString("addint", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property addnotnull() As String
            Get
                Return ResourceManager.GetString("addnotnull", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property addnull() As String
            Get
                Return ResourceManager.GetString("addnull", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property addprimarykey() As String
            Get
                Return ResourceManager.GetString("addprimarykey", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property addtext() As String
            Get
                Return ResourceManager.GetString("addtext", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property addvarchar() As String
            Get
                Return ResourceManager.GetString("addvarchar", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property alteradd() As String
            Get
                Return ResourceManager.GetString("alteradd", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property altercolumn() As String
            Get
                Return ResourceManager.GetString("altercolumn", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property alterdrop() As String
            Get
                Return ResourceManager.GetString("alterdrop", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property createconstraint() As String
            Get
                Return ResourceManager.GetString("createconstraint", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property createend() As String
            Get
                Return ResourceManager.GetString("createend", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property createstart() As String
            Get
                Return ResourceManager.GetString("createstart", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dropdefault() As String
            Get
                Return ResourceManager.GetString("dropdefault", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dropscript() As String
            Get
                Return ResourceManager.GetString("dropscript", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property emptycolumn() As String
            Get
                Return ResourceManager.GetString("emptycolumn", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property execgo() As String
            Get
                Return ResourceManager.GetString("execgo", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property existconstraint() As String
            Get
                Return ResourceManager.GetString("existconstraint", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property tagbegin() As String
            Get
                Return ResourceManager.GetString("tagbegin", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property tagend() As String
            Get
                Return ResourceManager.GetString("tagend", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
