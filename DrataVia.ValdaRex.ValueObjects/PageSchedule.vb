Imports DrataVia.DataMapper.DMPAttributes
''' <summary>
''' Both page links are plain Integer Ids rather than PortalPage references. Schedule is
''' nullable, so a row may carry no date.
''' </summary>
<Serializable()> _
<DMPTableClass("ValdaRex", "WPSCH_PAGE_SCHEDULE")> _
Public Class PageSchedule

#Region "Public Properties"

    ''' <summary>
    ''' Unique numeric id associated with the table WPSCH_PAGE_SCHEDULE.
    ''' </summary>
    <DMPIdProperty("SCH_N_ID", 0, False)>
    Public Overridable Property Id As Integer

    ''' <summary>
    ''' Unique numeric id associated with the table WPPAG_PAGE for a Page to be published.
    ''' </summary>
    <DMPProperty("SCH_N_PAGOUT_N_ID")>
    Public Overridable Property PageOutId() As Integer

    ''' <summary>
    ''' Unique numeric id associated with the table WPPAG_PAGE for a Page to be archived.
    ''' </summary>
    <DMPProperty("SCH_N_PAGIN_N_ID")>
    Public Overridable Property PageInId() As Integer

    ''' <summary>
    ''' The schedule datetime when the publication will be deployed.
    ''' </summary>
    <DMPProperty("SCH_D_SCHEDULE")>
    Public Overridable Property Schedule() As DateTime?

#End Region

#Region "Equality"

    ''' <summary>
    ''' Equality follows Id alone with an exact type check. The page Ids and date play no part,
    ''' so two rows for the same pages stay distinct.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        If obj Is Nothing OrElse Not obj.GetType() Is GetType(PageSchedule) Then Return False
        If Id = CType(obj, PageSchedule).Id Then Return True
        Return False
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return Me.Id
    End Function

#End Region

End Class
