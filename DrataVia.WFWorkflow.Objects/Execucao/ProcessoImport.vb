' Defines the result that reports how an import preparation went (status, name, identifier and
' related items), the possible statuses, and a module configuration record tied to an activity by
' AtividadeId.
Imports System.Xml.Serialization
Imports Newtonsoft.Json
Imports DrataVia.Objects
Namespace Execucao
Public Class ProcessoImport

    <Serializable>
    Public Class PrepareReturn
        ''' <summary>
        ''' Set explicitly to OK because the default Short value 0 maps to Error, so a new
        ''' PrepareReturn reports success until Result is changed.
        ''' </summary>
        Public Result As PrepareResult = PrepareResult.OK
        Public Name As String = String.Empty
        Public Identifier As String = String.Empty
        Public relatedItems As New List(Of RelatedItemsInfo)
    End Class

    ''' <summary>
    ''' Stored as Short with implicit values Error = 0, WrongRelease = 1, OK = 2.
    ''' </summary>
    Public Enum PrepareResult As Short
        [Error]
        WrongRelease
        OK
    End Enum

    Public Structure ModuleConfig
        Public GUID As String
        Public Name As String
        Public AtividadeId As Integer
        Public Config As String
    End Structure

End Class
End Namespace
