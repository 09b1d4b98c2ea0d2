' Provides service-level access to modules, forwarding each call to the domain Modulo type or, for
' attachment viewers, to the viewer registry. Only GetInfo does work of its own, choosing the
' lookup from the form of the identifier string.
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Domain

Namespace Configuration
Public Class Modulo

    ''' <summary>
    ''' The checks run in order: numeric text such as "42" is looked up by id, a GUID-shaped string
    ''' by GUID, and anything else by control name.
    ''' </summary>
    Public Shared Function GetInfo(moduloIdentifier As String) As Objects.Modulo
        If IsNumeric(moduloIdentifier) Then
            Return DrataVia.WFWorkflow.Domain.Modulo.GetInfo(CType(moduloIdentifier, Integer))
        Else
            If Tools.isGUID(moduloIdentifier) Then
                Return DrataVia.WFWorkflow.Domain.Modulo.GetInfobyGuid(moduloIdentifier)
            Else
                Return DrataVia.WFWorkflow.Domain.Modulo.GetInfobyASCXName(moduloIdentifier)
            End If
        End If
    End Function

    ''' <summary>
    ''' maximumRows and startRowIndex default to Nothing, which is 0 for Integer, and both pass
    ''' unchanged to the domain List.
    ''' </summary>
    Public Shared Function List(Optional categoria As String = Nothing, Optional incluirBasicos As Boolean = True, Optional sortField As String = Nothing, Optional ascending As Boolean = True, Optional maximumRows As Integer = Nothing, Optional startRowIndex As Integer = Nothing) As IEnumerable(Of Objects.Modulo)
        Return DrataVia.WFWorkflow.Domain.Modulo.List(categoria, incluirBasicos, sortField, ascending, maximumRows, startRowIndex)
    End Function

    Public Shared Function ListCategorias() As IEnumerable
        Return DrataVia.WFWorkflow.Domain.Modulo.ListCategorias
    End Function

    ''' <summary>
    ''' Returns the domain Create result. ByRef lets the domain replace the caller's object
    ''' reference.
    ''' </summary>
    Public Shared Function Create(ByRef ItemInfo As Objects.Modulo) As Integer
        Return DrataVia.WFWorkflow.Domain.Modulo.Create(ItemInfo)
    End Function

    Public Shared Sub Update(ItemInfo As Objects.Modulo)
        DrataVia.WFWorkflow.Domain.Modulo.Update(ItemInfo)
    End Sub

    Public Shared Sub Delete(ItemId As Integer)
        DrataVia.WFWorkflow.Domain.Modulo.Delete(ItemId)
    End Sub

    Public Shared Function GetAttachmentViewer(identifier As String) As ModuleAttachmentViewer
        Return DrataVia.WFWorkflow.Domain.Extentions.AttachmentViewers.GetViewer(identifier)
    End Function

End Class
End Namespace
