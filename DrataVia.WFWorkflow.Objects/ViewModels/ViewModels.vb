' Defines serializable data shapes: a start request naming a user, a process, an attachment and
' parameters; parameter entries that can nest lists of further entries; a start result carrying a
' status, message and item id; and a named set of typed links.
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json
Imports System.ComponentModel.Composition

Namespace ViewModels

    <Serializable>
    Public Class LorvavexItemStart

        ' SpecialUser
        Public Property UserId As Integer
        Public Property WinLogon As String

        ' ou Lorvavex
        Public Property LorvavexKey As String
        Public Property Login As String
        Public Property UserPWD As String

        '' Processo
        '' ProcessId ou ProcessIdentifier
        Public Property ProcessId As Integer
        Public Property ProcessIdentifier As String

        ' Anexos
        ' AttachmentProvider: default a FORMS
        ' AttachmentAlias: qual anexo definitorio
        '' exemplo FORMS:Attachment
        Public Property AttachmentProvider As String = "FORMS"
        Public Property AttachmentAlias As String

        ' Parameters
        Public Property ParamData As IEnumerable(Of ParamDetail)

    End Class

    <Serializable>
    Public Class ParamDetail
        Public Property FieldName As String

        ''' <summary>
        ''' Backing field for FieldValue, typed Object so one parameter can hold a value of any
        ''' type.
        ''' </summary>
        Dim _FieldValue As Object
        Public Property FieldValue As Object
            Get
                Return _FieldValue
            End Get
            Set(value As Object)
                _FieldValue = value
            End Set
        End Property

        Public Property Base64 As String
        ''' <summary>
        ''' A sequence of groups of ParamDetail entries; since each entry can carry its own
        ''' ListContent, the type places no limit on nesting depth.
        ''' </summary>
        Public Property ListContent As IEnumerable(Of IEnumerable(Of ParamDetail))

    End Class

    <Serializable>
    Public Class LorvavexItemStartResult

        Public StatusCode As Integer
        Public Message As String

        Public Property ItemId As Integer

        ''' <summary>
        ''' This is the only constructor, so every instance gets its status, message and item id
        ''' when it is created.
        ''' </summary>
        Public Sub New(status As Integer, msg As String, itemworkflowId As Integer)
            Me.StatusCode = status
            Me.Message = msg
            Me.ItemId = itemworkflowId
        End Sub
    End Class

    <Serializable>
    Public Class GPSView

        Public Property Id As Integer
        Public Property Name As String
        ''' <summary>
        ''' Stays Nothing until assigned.
        ''' </summary>
        Public Property Links As IEnumerable(Of GPSLink)

    End Class

    <Serializable>
    Public Class GPSLink

        Public Property Type As String
        Public Property Url As String

    End Class

End Namespace
