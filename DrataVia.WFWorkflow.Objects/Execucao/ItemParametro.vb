Imports DrataVia.WFWorkflow.Objects

Namespace Execucao
''' <summary>
''' A workflow step item
''' </summary>
<Serializable()>
Public Class ItemParametro
    Private _etapa As EtapaProcesso
    Private _processo As Processo
    ''' <summary>
    ''' Defines a structure to hold the values that should consider the process step item instance
    ''' </summary>
    <Serializable()>
    Public Structure ItemPropertyValues
        ''' <summary>
        ''' The item instance associated as subprocess (to the workflow item)
        ''' </summary>
        Public SubProcessId As Integer

        ''' <summary>
        ''' The token name
        ''' </summary>
        ''' <remarks>The same as item name when there is no subprocess, or subprocess instance specific item name</remarks>
        Public Name As String
        ''' <summary>
        ''' The token color
        ''' </summary>
        ''' <remarks>The same as item color when there is no subprocess, or subprocess instance specific item color</remarks>
        Public Color As String
        ''' <summary>
        ''' The current step item status 
        ''' </summary>
        ''' <remarks>The same as item status when there is no subprocess, or subprocess instance specific item status</remarks>
        Public Status As String
        ''' <summary>
        ''' The current step item parameter(s)
        ''' </summary>
        ''' <value>The same as item parameter(s) when there is no subprocess, or subprocess instance specific item paramter</value>
        Public Param1 As String
        Public Param2 As String
        Public Param3 As String
        Public Param4 As String
        Public Param5 As String
        Public Param6 As String
        Public Param7 As String
        Public Param8 As String
        Public Param9 As String
        Public Param10 As String
    End Structure
    ''' <summary>
    ''' Gets the token name, color, status and parameters considering the step item instance
    ''' </summary>
    ''' <remarks>Subclass property values take precedence over item property values</remarks>
    Public ReadOnly Property ItemProperties As ItemPropertyValues
        Get
            ' Item data is required in every case because it supplies the fallback for each value.
            If Me.ItemProcesso Is Nothing OrElse Me.ItemProcesso.Item Is Nothing Then
                Throw New System.Exception("ITEM INFORMATION MISSING !!")
            End If
            ' A positive SubProcessId comes from EtapaItem.RequestSequenceId, and without matching
            ' SubProcessInfo the values cannot be resolved. This throws rather than quietly using
            ' the item values.
            If (Me.SubProcessId > 0 AndAlso Me.SubProcessInfo Is Nothing) Then
                Throw New System.Exception(String.Format("SUBPROCESS INFORMATION MISSING FOR {0} ON ITEM {1}",
                    Me.SubProcessId,
                    Me.ItemProcesso.Item.Id))
            End If
            ' The single stored structure is refilled on every read. Being a structure, it is
            ' returned as a copy, so changes callers make to it are not kept.
            With _itemProperties
                ' Only SubProcessInfo decides the branch, so subprocess values are used even when
                ' SubProcessId is 0.
                If Me.SubProcessInfo Is Nothing Then
                    .Name = Me.ItemProcesso.Item.Nome
                    ' Colour comes from the item process status colour, not from the item itself.
                    .Color = Me.ItemProcesso.StatusColor
                    .Status = Me.ItemProcesso.Item.Status

                    .Param1 = Me.ItemProcesso.Item.Param1
                    .Param2 = Me.ItemProcesso.Item.Param2
                    .Param3 = Me.ItemProcesso.Item.Param3
                    .Param4 = Me.ItemProcesso.Item.Param4
                    .Param5 = Me.ItemProcesso.Item.Param5
                    .Param6 = Me.ItemProcesso.Item.Param6
                    .Param7 = Me.ItemProcesso.Item.Param7
                    .Param8 = Me.ItemProcesso.Item.Param8
                    .Param9 = Me.ItemProcesso.Item.Param9
                    .Param10 = Me.ItemProcesso.Item.Param10
                    ' Without subprocess info the reported SubProcessId is always 0.
                    .SubProcessId = 0
                Else
                    .SubProcessId = Me.SubProcessInfo.Id
                    ' Each subprocess value overrides the item value only when it has
                    ' non-whitespace text. Null, empty or blank falls back to the item, so
                    ' ItemName " " keeps the item's Nome.
                    If String.IsNullOrWhiteSpace(Me.SubProcessInfo.ItemName) Then
                        .Name = Me.ItemProcesso.Item.Nome
                    Else
                        .Name = Me.SubProcessInfo.ItemName
                    End If
                    If String.IsNullOrWhiteSpace(Me.SubProcessInfo.ItemColor) Then
                        .Color = Me.ItemProcesso.StatusColor
                    Else
                        .Color = Me.SubProcessInfo.ItemColor
                    End If
                    If String.IsNullOrWhiteSpace(Me.SubProcessInfo.ItemStatus) Then
                        .Status = Me.ItemProcesso.Item.Status
                    Else
                        .Status = Me.SubProcessInfo.ItemStatus
                    End If
                    If String.IsNullOrWhiteSpace(Me.SubProcessInfo.Param1) Then
                        .Param1 = Me.ItemProcesso.Item.Param1
                    Else
                        .Param1 = Me.SubProcessInfo.Param1
                    End If
                    If String.IsNullOrWhiteSpace(Me.SubProcessInfo.Param2) Then
                        .Param2 = Me.ItemProcesso.Item.Param2
                    Else
                        .Param2 = Me.SubProcessInfo.Param2
                    End If
                    If String.IsNullOrWhiteSpace(Me.SubProcessInfo.Param3) Then
                        .Param3 = Me.ItemProcesso.Item.Param3
                    Else
                        .Param3 = Me.SubProcessInfo.Param3
                    End If
                    If String.IsNullOrWhiteSpace(Me.SubProcessInfo.Param4) Then
                        .Param4 = Me.ItemProcesso.Item.Param4
                    Else
                        .Param4 = Me.SubProcessInfo.Param4
                    End If
                    If String.IsNullOrWhiteSpace(Me.SubProcessInfo.Param5) Then
                        .Param5 = Me.ItemProcesso.Item.Param5
                    Else
                        .Param5 = Me.SubProcessInfo.Param5
                    End If
                    If String.IsNullOrWhiteSpace(Me.SubProcessInfo.Param6) Then
                        .Param6 = Me.ItemProcesso.Item.Param6
                    Else
                        .Param6 = Me.SubProcessInfo.Param6
                    End If
                    If String.IsNullOrWhiteSpace(Me.SubProcessInfo.Param7) Then
                        .Param7 = Me.ItemProcesso.Item.Param7
                    Else
                        .Param7 = Me.SubProcessInfo.Param7
                    End If
                    If String.IsNullOrWhiteSpace(Me.SubProcessInfo.Param8) Then
                        .Param8 = Me.ItemProcesso.Item.Param8
                    Else
                        .Param8 = Me.SubProcessInfo.Param8
                    End If
                    If String.IsNullOrWhiteSpace(Me.SubProcessInfo.Param9) Then
                        .Param9 = Me.ItemProcesso.Item.Param9
                    Else
                        .Param9 = Me.SubProcessInfo.Param9
                    End If
                    If String.IsNullOrWhiteSpace(Me.SubProcessInfo.Param10) Then
                        .Param10 = Me.ItemProcesso.Item.Param10
                    Else
                        .Param10 = Me.SubProcessInfo.Param10
                    End If
                End If
            End With
            Return _itemProperties
        End Get
    End Property
    ''' <summary>
    ''' Backing store shared by every read of ItemProperties and overwritten each time.
    ''' </summary>
    Private _itemProperties As ItemPropertyValues
    Public Property EtapaItem As EtapaItem
    Public Property SubProcessInfo As Interfaces.IWSubprocess

    Public ReadOnly Property SubProcessId As Integer
        Get
            ' Both SubProcessId and StepId are 0 while EtapaItem is not set.
            Return If(Me.EtapaItem IsNot Nothing, Me.EtapaItem.RequestSequenceId, 0)
        End Get
    End Property
    Public ReadOnly Property StepId As Integer
        Get
            Return If(Me.EtapaItem IsNot Nothing, Me.EtapaItem.StepId, 0)
        End Get
    End Property
    Property ItemProcesso As Interfaces.IWItemProcesso
    Property AtividadeId As Integer
    ''' <summary>
    ''' The step where the item is executing
    ''' </summary>
    Public ReadOnly Property Etapa As WFWorkflow.Objects.EtapaProcesso
        Get
            Return _etapa
        End Get
    End Property
    ''' <summary>
    ''' The underlying process
    ''' </summary>
    Public ReadOnly Property Processo As WFWorkflow.Objects.Processo
        Get
            Return _processo
        End Get
    End Property
    ''' <summary>
    ''' Etapa and Processo have no setters, so after this constructor they stay Nothing.
    ''' </summary>
    Sub New()
    End Sub
    Sub New(ItemInfo As Interfaces.IWItemProcesso, EtapaItemInfo As EtapaItem, ProcessoInfo As Processo, EtapaInfo As EtapaProcesso)
        Me.ItemProcesso = ItemInfo
        Me.EtapaItem = EtapaItemInfo
		_processo = ProcessoInfo
        _etapa = EtapaInfo
    End Sub
    ''' <summary>
    ''' Instances are equal when EtapaItem.Id and AtividadeId both match. Both sides are evaluated,
    ''' so obj must be an ItemParametro and both instances need EtapaItem set.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        If (CType(obj, ItemParametro)).EtapaItem.Id = Me._EtapaItem.Id And CType(obj, ItemParametro).AtividadeId = Me._AtividadeId Then
            Return True
        Else
            Return False
        End If
    End Function
	''' <summary>
	''' Uses only EtapaItem.Id, so equal instances always share a hash. Instances that differ only
	''' in AtividadeId share a hash but stay unequal. EtapaItem must be set.
	''' </summary>
	Public Overrides Function GetHashCode() As Integer
		Return Me.EtapaItem.Id
	End Function
End Class
End Namespace
