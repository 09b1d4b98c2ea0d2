' Serializable flat copy of an IWItemWorkflow. The constructor fills it value by value from the
' interface, with each ParamN copied from the slot that has the same number, so the object stays
' usable after the source is gone.
Imports System
Imports DrataVia.WFWorkflow.Objects.Interfaces

Namespace Listagens
<System.Serializable()>
Public Class ItemWorkflow
    Public Property Id As Integer
    Public Property Nome As String
    Public Property Status As String
    Public Property DataInicio As Nullable(Of DateTime)
    Public Property DataFim As Nullable(Of DateTime)
    ''' <summary>
    ''' Brackets are needed because ReadOnly is a Visual Basic keyword; this is an ordinary settable
    ''' Boolean.
    ''' </summary>
    Public Property [ReadOnly] As Boolean
    Public Property UsuOwner As Integer
    Public Property AreaOrigem As Integer
    Public Property ItemOrigem As Integer
    Public Property ProcessoOrigem As Integer

    ''' <summary>
    ''' Ten free string slots, copied one-to-one from the same-numbered slots of the source.
    ''' </summary>
    Public Property Param1 As String
    Public Property Param2 As String
    Public Property Param3 As String
    Public Property Param4 As String
    Public Property Param5 As String
    Public Property Param6 As String
    Public Property Param7 As String
    Public Property Param8 As String
    Public Property Param9 As String
    Public Property Param10 As String

    Public ReadOnly Property IdCrypt As String

    ''' <summary>
    ''' When the argument is Nothing, every property keeps its default: 0 for ids, Nothing for
    ''' strings and dates, False for ReadOnly.
    ''' </summary>
    Sub New(itemInfo As IWItemWorkflow)
        If Not itemInfo Is Nothing Then
            With itemInfo
                Me.Id = .Id
                Me.Nome = .Nome
                Me.Status = .Status
                Me.DataInicio = .DataInicio
                Me.DataFim = .DataFim
                Me.ReadOnly = .ReadOnly
                Me.UsuOwner = .UsuOwner
                Me.AreaOrigem = .AreaOrigem
                Me.ItemOrigem = .ItemOrigem
                Me.ProcessoOrigem = .ProcessoOrigem
                Me.Param1 = .Param1
                Me.Param2 = .Param2
                Me.Param3 = .Param3
                Me.Param4 = .Param4
                Me.Param5 = .Param5
                Me.Param6 = .Param6
                Me.Param7 = .Param7
                Me.Param8 = .Param8
                Me.Param9 = .Param9
                Me.Param10 = .Param10
            End With
        End If
    End Sub

    ''' <summary>
    ''' Empty constructor for callers that set the properties themselves.
    ''' </summary>
    Sub New()

    End Sub

End Class
End Namespace
