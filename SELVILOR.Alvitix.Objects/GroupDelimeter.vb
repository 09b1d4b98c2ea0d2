' Defines a group heading in a form. It holds no value of its own and reports itself as neither
' required nor read-only, whatever is assigned. It emits only declaration and AddField code for an
' AlvitixGroup, and for the mobile client it returns a GroupObject of type "group".
Imports System.Web
Imports DrataVia.Library
Imports DrataVia.DataMapper.DMPAttributes

<Serializable()> Public Class GroupDelimeter
    Inherits FormField

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal objFormField As FormField)
        MyBase.New(objFormField)
    End Sub

    Public Overrides Function GetMobileConfig() As Object
        ' Fields is not set here, so it is Nothing in the returned object.
        Return New GroupObject With {.Name = Name,
                                     .Title = Title, .IsRequired = False, .IsReadOnly = False, .UpdateSources = False, .Type = "group", .ValidationGroup = ValidationGroup}
    End Function

    Overrides Property IsReadOnly As Boolean
        Get
            Return False
        End Get
        Set(value As Boolean)
            'do nothing
        End Set
    End Property

    Overrides Property IsRequired As Boolean
        Get
            Return False
        End Get
        Set(value As Boolean)
            'do nothing
        End Set
    End Property

    Friend Overrides Function GetUIInitCode() As String
        ' Only ID, title and group are emitted. Quotes in the title are doubled so the string
        ' literal stays whole.
        Return String.Format(System.Globalization.CultureInfo.InvariantCulture, "        n{1} = AddField(New WF.Alvitix.Engine.AlvitixGroup() With {{.ID = ""{1}"", .Title = ""{3}""}}, ""{2}""){0}", ControlChars.CrLf, Name, GroupName, EscapeCodeString(Title))
    End Function

    Friend Overrides Function GetUIDeclareCode() As String
        Return GetUIDeclareCode("AlvitixGroup", Name)
    End Function

    ''' <summary>
    ''' Named shape for the mobile config, with the same members as the other fields' anonymous
    ''' objects plus Fields.
    ''' </summary>
    Public Class GroupObject
        Public Name As String
        Public Title As String
        Public IsRequired As Boolean
        Public IsReadOnly As Boolean
        Public UpdateSources As Boolean
        Public Type As String
        Public ValidationGroup As String
        Public Fields As IEnumerable(Of Object)
    End Class

End Class
