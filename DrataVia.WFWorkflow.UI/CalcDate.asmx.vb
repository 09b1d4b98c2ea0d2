' Computes a due date for a workflow item from a start date and a duration string. Time holds
' þ-separated name#days entries. The day counts are summed, with an appended MANUTENÇÃO#2 entry
' always adding two more days. The total goes to ItemProcesso.AddWorkDays with the process id
' found through ItemProcesso.GetInfo. Both methods share this logic and differ only in
' AddWorkDays' last argument.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel

<System.Web.Services.WebService(Namespace:="http://tempuri.org/")>
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)>
<ToolboxItem(False)>
Public Class CalcDate
    Inherits System.Web.Services.WebService

    <WebMethod()>
    Public Function SumDate(ItemProcessId As Integer, InicialDate As DateTime, Time As String) As DateTime
        ' TimeSpan.Parse gets 1 converted to the string "1", which parses as one day, so every
        ' early exit returns the current time plus 24 hours.
        If InicialDate = Nothing OrElse InicialDate = "00:00:00" OrElse Time = "0" Then
            Return DateTime.Now.Add(TimeSpan.Parse(1))
        End If

        Time &= "þMANUTENÇÃO#2"

        Dim TotalDays As Integer = 0
        Dim TestInt As Integer
        For Each Itm As String In Time.Split("þ")
            If Itm.IndexOf("#") > -1 Then
                Dim TempDays As String = Itm.Split("#")(1)
                ' Only the segment after the first # counts, and a non-integer adds 0; for example
                ' "A#3þB#x" plus the appended entry totals 3+0+2 = 5.
                If Not Integer.TryParse(TempDays, TestInt) Then
                    TempDays = "0"
                End If
                TotalDays += TempDays
            End If
        Next

        ' Only a positive item id reaches AddWorkDays; zero or negative ids get the
        ' now-plus-one-day fallback.
        If IsNumeric(ItemProcessId) AndAlso ItemProcessId > 0 Then
            Return WFWorkflow.Services.ItemProcesso.AddWorkDays(WFWorkflow.Services.ItemProcesso.GetInfo(ItemProcessId).ProcessoId, InicialDate, TotalDays, 1)
        Else
            Return DateTime.Now.Add(TimeSpan.Parse(1))
        End If
    End Function

    <WebMethod()>
    Public Function SumDateLoc(ItemProcessId As Integer, InicialDate As DateTime, Time As String, locationId As Integer) As DateTime
        If InicialDate = Nothing OrElse InicialDate = "00:00:00" OrElse Time = "0" Then
            Return DateTime.Now.Add(TimeSpan.Parse(1))
        End If

        Time &= "þMANUTENÇÃO#2"

        Dim TotalDays As Integer = 0
        Dim TestInt As Integer
        For Each Itm As String In Time.Split("þ")
            If Itm.IndexOf("#") > -1 Then
                Dim TempDays As String = Itm.Split("#")(1)
                If Not Integer.TryParse(TempDays, TestInt) Then
                    TempDays = "0"
                End If
                TotalDays += TempDays
            End If
        Next

        If IsNumeric(ItemProcessId) AndAlso ItemProcessId > 0 Then
            Return WFWorkflow.Services.ItemProcesso.AddWorkDays(WFWorkflow.Services.ItemProcesso.GetInfo(ItemProcessId).ProcessoId, InicialDate, TotalDays, locationId)
        Else
            Return DateTime.Now.Add(TimeSpan.Parse(1))
        End If
    End Function
End Class
