Imports DrataVia.DataMapper.DMPAttributes

''' <summary>
''' One visit of a portal page (or news item), raised as an event in XML form and written to
''' WPTRK_TRACKING by PortalCore's TrackingProvider. The access reports (por_*Access) read the table.
''' </summary>
<Serializable()>
<DMPTableClass("ValdaRex", "WPTRK_TRACKING")>
Public Class Tracking

    <DMPIdProperty("TRK_N_ID", 0, False)>
    Public Overridable Property Id As Integer

    <DMPProperty("TRK_N_MEI_N_ID")>
    Public Overridable Property MenuItemId As Integer

    <DMPProperty("TRK_C_MENUPATH", 500)>
    Public Overridable Property MenuPath As String

    <DMPProperty("TRK_N_PAG_N_ID")>
    Public Overridable Property PageId As Integer

    <DMPProperty("TRK_C_PAGEALIAS", 200)>
    Public Overridable Property PageAlias As String

    <DMPProperty("TRK_N_ARE_N_ID")>
    Public Overridable Property AreaId As Integer

    <DMPProperty("TRK_C_AREANAME", 200)>
    Public Overridable Property AreaName As String

    <DMPProperty("TRK_N_POR_N_ID")>
    Public Overridable Property PortalId As Integer

    <DMPProperty("TRK_C_PORTALNAME", 200)>
    Public Overridable Property PortalName As String

    <DMPProperty("TRK_D_TIMESTAMP")>
    Public Overridable Property TimeStamp As Date

    <DMPProperty("TRK_N_USR_N_ID")>
    Public Overridable Property UserId As Integer

    <DMPProperty("TRK_C_USERNAME", 250)>
    Public Overridable Property Username As String

    <DMPProperty("TRK_C_USERIP", 50)>
    Public Overridable Property UserIP As String

End Class
