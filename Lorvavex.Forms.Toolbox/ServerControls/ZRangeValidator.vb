' Extends RangeValidator so bounds can be supplied as raw strings in MinValue and MaxValue and
' resolved into MinimumValue and MaximumValue during Load. For Date validation, bounds containing
' "%" are expanded through the context manager, and date bounds are normalized to short date
' strings. Other types copy the strings unchanged.
Imports Lorvavex.Forms
Imports DrataVia.Library
Imports System.Web.UI.WebControls

Namespace ServerControls

  Public Class ZRangeValidator : Inherits RangeValidator
    Private _MinValue As String
    Public Property MinValue As String
      Get
        Return _MinValue
      End Get
      Set(value As String)
        _MinValue = value
      End Set
    End Property

    Private _MaxValue As String
    Public Property MaxValue As String
      Get
        Return _MaxValue
      End Get
      Set(value As String)
        _MaxValue = value
      End Set
    End Property

    Private Sub ZRangeValidator_Load(sender As Object, e As EventArgs) Handles Me.Load
      If Me.Type = ValidationDataType.Date Then
        ' If a placeholder bound does not expand to a valid date, MinimumValue is left as it was
        ' and does not fall back to the default below.
        If Not String.IsNullOrWhiteSpace(MinValue) AndAlso MinValue.Contains("%") Then
          Dim processedMinValue As String = ContextManagement.ContextManager.ReplaceContextValues(MinValue)
          If IsDate(processedMinValue) Then
            Me.MinimumValue = CDate(processedMinValue).ToShortDateString
          End If
        ElseIf IsDate(MinValue) Then
          Me.MinimumValue = CDate(MinValue).ToShortDateString
        Else
          ' A blank or unparseable minimum becomes 1 January 1900, and the maximum likewise
          ' becomes Date.MaxValue, which leaves that side of the range effectively open.
          Me.MinimumValue = New Date(1900, 1, 1).ToShortDateString
        End If
        If Not String.IsNullOrWhiteSpace(MaxValue) AndAlso MaxValue.Contains("%") Then
          Dim processedMaxValue As String = ContextManagement.ContextManager.ReplaceContextValues(MaxValue)
          If IsDate(processedMaxValue) Then
            Me.MaximumValue = CDate(processedMaxValue).ToShortDateString
          End If
        ElseIf IsDate(MaxValue) Then
          Me.MaximumValue = CDate(MaxValue).ToShortDateString
        Else
          Me.MaximumValue = Date.MaxValue.ToShortDateString
        End If
      Else
        Me.MinimumValue = MinValue
        Me.MaximumValue = MaxValue
      End If
    End Sub

  End Class

End Namespace
