' Passes an archived-item record, by reference, straight to the domain layer's Create.
Imports DrataVia.WFWorkflow.Domain

Public Class ItemArquivado

    Public Shared Sub Create(ByRef itemInfo As Objects.ItemArquivado)

        Domain.ItemArquivado.Create(itemInfo)

    End Sub

End Class
