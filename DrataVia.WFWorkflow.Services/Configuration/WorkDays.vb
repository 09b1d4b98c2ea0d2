' Forwards workday and holiday operations to the domain layer, sending per-step workday settings
' to the domain WorkDays type and holidays to the domain Feriado type.
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Domain

Namespace Configuration
Public Module WorkDays

    Public Function Create(ByRef ItemInfo As Objects.Workdays) As Integer
        Return DrataVia.WFWorkflow.Domain.WorkDays.Create(ItemInfo)
    End Function


    Public Sub Update(ItemInfo As Objects.Workdays)
        DrataVia.WFWorkflow.Domain.WorkDays.Update(ItemInfo)
    End Sub

    Public Function GetInfoByEtapa(etapaId As Integer) As Objects.Workdays
        Return DrataVia.WFWorkflow.Domain.WorkDays.GetInfobyEtapa(etapaId)
    End Function

    ''' <summary>
    ''' Returns the domain Create result. ByRef lets the domain replace the caller's holiday
    ''' reference.
    ''' </summary>
    Public Function CreateHoliday(ByRef ItemInfo As Objects.Feriado) As Integer
        Return DrataVia.WFWorkflow.Domain.Feriado.Create(ItemInfo)
    End Function

    Public Sub DeleteHoliday(itemId As Integer)
        DrataVia.WFWorkflow.Domain.Feriado.Delete(itemId)
    End Sub

    Public Sub UpdateHoliday(ItemInfo As Objects.Feriado)
        DrataVia.WFWorkflow.Domain.Feriado.Update(ItemInfo)
    End Sub

    Public Function GetHoliday(id As Integer) As Objects.Feriado
        Return DrataVia.WFWorkflow.Domain.Feriado.GetInfo(id)
    End Function

    ''' <summary>
    ''' dia, mes and ano each default to -1 and are narrowed with CShort before the domain List. A
    ''' value outside the Short range throws OverflowException.
    ''' </summary>
    Public Function ListHolidays(localidadeId As Integer, Optional dia As Integer = -1, Optional mes As Integer = -1, Optional ano As Integer = -1) As IEnumerable(Of Objects.Feriado)
        Return DrataVia.WFWorkflow.Domain.Feriado.List(localidadeId, CShort(dia), CShort(mes), CShort(ano))
    End Function

End Module
End Namespace
