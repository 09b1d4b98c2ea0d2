' Exposes SOAP web methods that pass statistics creation to the domain Import class, with True for
' active and False for closed, and run MixPanel data preparation, which reports its outcome as a
' fixed status string.
Imports System.ComponentModel
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports DrataVia.WFWorkflow.Domain
Imports DrataVia.WFWorkflow.Domain.Analytics

<System.Web.Services.WebService(Namespace:="http://tempuri.org/")>
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)>
<ToolboxItem(False)>
Public Class LorvavexAnalytics
    Inherits System.Web.Services.WebService

    <WebMethod>
    Public Function CreateActiveStatistics(count As Integer) As String()
        ' ToArray turns the returned sequence into a string array for the SOAP response.
        Return Domain.Analytics.Import.CreateStatistics(count, True).ToArray()
    End Function

    <WebMethod>
    Public Function CreateClosedStatistics(count As Integer) As String()
        Return Domain.Analytics.Import.CreateStatistics(count, False).ToArray()
    End Function

    <WebMethod>
    Public Function UpdateNSMData() As String

        Try
            MixPanel.PrepareData.ProcessData()
            Return "DATA UPDATED"
        Catch ex As Exception
            ' Callers get only this text, and the exception details are dropped.
            Return "ERROR UPDATING DATA"
        End Try

    End Function

End Class
