Imports System
Imports DrataVia.DataMapper.DMPAttributes

Namespace Analytics

  <Serializable()>
  <DMPTableClass("WFWorkflow", "AnalyticsStepItems")>
  Public Class AnalyticsStepItems
    Inherits AnalyticsStepItemsBase

    ''' <summary>
    ''' Closed is fixed by the type: False here, True in AnalyticsStepItemsClosed, so callers
    ''' holding the base type can tell the two tables apart.
    ''' </summary>
    Public Sub New()
      Closed = False
    End Sub

    ''' <summary>
    ''' Equality rests on Id (the step row's ANS_N_ID) alone, as GetHashCode does. The TryCast makes
    ''' Nothing, or an instance of any other type, compare unequal.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
      Dim other As AnalyticsStepItems = TryCast(obj, AnalyticsStepItems)

      Return other IsNot Nothing _
            AndAlso other.Id = Id
    End Function


  End Class

  <Serializable()>
  <DMPTableClass("WFWorkflow", "AnalyticsStepItemsClosed")>
  Public Class AnalyticsStepItemsClosed
    Inherits AnalyticsStepItemsBase

    Public Sub New()
      Closed = True
    End Sub

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
      Dim other As AnalyticsStepItemsClosed = TryCast(obj, AnalyticsStepItemsClosed)

      Return other IsNot Nothing _
            AndAlso other.Id = Id
    End Function

  End Class

  <Serializable()>
  Public Class AnalyticsStepItemsBase
    Inherits StepsAnalytics

    <DMPProperty("IWF_C_NOME")>
    Public Property ItemName As String

    Public Property Closed As Boolean


  End Class

End Namespace
