' Holds the inputs for one workflow engine run: the item being processed, where the run came from,
' and the lists filled in as it proceeds. Every constructor passes its arguments to the
' six-argument one. That constructor sets the defaults (origin id 0, no duplicate skipping,
' Browser interface, user 0) and creates empty Saidas and Atividades lists. No constructor creates
' ExecutedEvents or ChainedStepItemIds, so they stay Nothing until assigned. The class and its
' nested ExecAtividade are marked Serializable.
Imports System.Collections.Generic
Imports System.Linq
Imports DrataVia.WFWorkflow.Objects

Namespace Execucao
''' <summary>
''' Execution Parameters that are passed to WFWorkflowEngine 
''' </summary>
<Serializable()>
Public Class ExecParametros
    ''' <summary>
    ''' Workflow item instance info
    ''' </summary>
    Public Property ItemInfo As ItemParametro
	Public Property DeleteEtapaItemId As Integer
	Public Property Origem As Constantes.ComponenteProcesso
    Public Property OrigemId As Integer
    Public Property EventoId As Integer
    Public Property Saidas As List(Of Integer)
    Public Sub AddSaida(SaidaId As Integer)
        ' Works on the backing list the constructor creates and keeps each id once, so calling
        ' AddSaida(7) twice leaves a single 7; the Contains check is a linear scan.
        If Not _Saidas.Contains(SaidaId) Then
            _Saidas.Add(SaidaId)
        End If
    End Sub
    Public Property Atividades As List(Of ExecParametros.ExecAtividade)
	Public Property UserId As Integer
    Public Property SkipDuplicate As Boolean
    Public Property ExecutedEvents As Dictionary(Of String, Integer)
    ''' <summary>
    ''' Input last process step type. Used to generate audit output.
    ''' </summary>
    ''' <remarks>Indicates the interface that the user used.
    ''' 
    ''' </remarks>
    Public Property DeviceInterface As Constantes.InterfaceType
    Public Property ChainedStepItemIds As List(Of Integer)
    Public Sub New(item As ItemParametro, tipoOrigem As Constantes.ComponenteProcesso)
        Me.New(item, tipoOrigem, 0, False)
    End Sub
    Public Sub New(item As ItemParametro, tipoOrigem As Constantes.ComponenteProcesso, idOrigem As Integer, skipDuplicate As Boolean)
        ' Adds the remaining defaults: the Browser interface and user id 0.
        Me.New(item, tipoOrigem, idOrigem, skipDuplicate, Constantes.InterfaceType.Browser, 0)
    End Sub
    Public Sub New(item As ItemParametro, tipoOrigem As Constantes.ComponenteProcesso, idOrigem As Integer, skipDuplicate As Boolean, deviceInterface As WFWorkflow.Objects.Constantes.InterfaceType)
        Me.New(item, tipoOrigem, idOrigem, skipDuplicate, deviceInterface, 0)
    End Sub
    Public Sub New(item As ItemParametro, tipoOrigem As Constantes.ComponenteProcesso, idOrigem As Integer, skipDuplicate As Boolean, deviceInterface As WFWorkflow.Objects.Constantes.InterfaceType, userId As Integer)
        Me.ItemInfo = item
        Me.Origem = tipoOrigem
        Me.OrigemId = idOrigem
        Saidas = New List(Of Integer)
        Atividades = New List(Of ExecAtividade)
        Me.SkipDuplicate = skipDuplicate
        Me.DeviceInterface = deviceInterface
        Me.UserId = userId
    End Sub

    ''' <summary>
    ''' One entry of Atividades: its component kind, its id and its subprocess id, held as public
    ''' fields.
    ''' </summary>
    <Serializable()>
    Public Class ExecAtividade
        Public Tipo As Constantes.ComponenteProcesso
        Public Id As Integer
        Public SubProcessId As Integer
    End Class
End Class
End Namespace
