' Serves two script-callable lookups that return id and display-name pairs: the areas of a portal,
' and the forms of an area fetched for the current user. Areas come back sorted by the listing
' call's Name sort; forms are sorted by title in memory. A zero id returns an empty list without
' querying.
Imports System.ComponentModel
Imports System.Web.Services
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.ValdaRex.PortalCore
Imports DrataVia.SelbeRa.Engine
Imports DrataVia.SelbeRa.Management

Namespace DrataVia.SelbeRa.UI
	<WebService(Namespace:="http://tempuri.org/")>
	<WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)>
	<System.Web.Script.Services.ScriptService()>
	<ToolboxItem(False)>
	Public Class FormPickerService
		Inherits System.Web.Services.WebService
        ''' <summary>
        ''' Each item's Id holds a numeric key as text, and Name holds its display label.
        ''' </summary>
        Public Class PickerListItem
            Public Id As String
            Public Name As String
            Public Sub New(ByVal pId As String, ByVal pName As String)
                Id = pId
                Name = pName
            End Sub
        End Class

        <WebMethod()>
        Public Function ListAreas(ByVal portalId As Integer) As IEnumerable(Of PickerListItem)
            If portalId = 0 Then
                Return New List(Of PickerListItem)()
            End If
            ' Null entries are dropped, and each remaining object is converted by GetInfo.
            Return (From areaInfo In DrataVia.ValdaRex.Management.Area.List(DrataVia.DataMapper.Sort.CreateSortList("Name", True), Nothing, portalId)
                Where areaInfo IsNot Nothing
                Select GetInfo(areaInfo)).ToArray()
        End Function
        <WebMethod()>
        Public Function ListForms(ByVal areaId As Integer) As IEnumerable(Of PickerListItem)
            Dim result As New List(Of PickerListItem)()
            If areaId = 0 Then
                Return result
            End If
            Dim dl As New DrataVia.SelbeRa.Management.DLFormulario
            Dim DataFormB As System.Data.DataTable
            DataFormB = dl.List(DataTools.CurrentUserId(), areaId, False, True, True)
            For Each dr As DataRow In DataFormB.Rows
                ' CStr throws on a DBNull code or title.
                result.Add(New PickerListItem(CStr(dr("FOR_N_CODIGO")), CStr(dr("FOR_C_TITULO"))))
            Next
            ' The sort runs after conversion, so it orders by title with the default string
            ' comparer.
            Return (From item In result Select item Order By item.Name).ToArray()
        End Function
        Private Function GetInfo(ByVal areaInfo As Object) As PickerListItem
            ' This implicit cast throws if the object is not an Area.
            Dim area As Area = areaInfo
            Return New PickerListItem(area.Id.ToString(), area.Name)
        End Function
    End Class
End Namespace
