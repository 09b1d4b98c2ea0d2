' Stores phone book entries in their own mapped table and exposes them through the UserBookBase
' contract. Reads and lists go through DBContext using the nested UserBookItemCustom class, whose
' attributes map each property to a column, so results come back as that subtype typed as
' UserBookItem. The shared Save and Delete methods work on the same nested class and pick insert,
' update or delete from the Id alone, with zero or negative meaning not yet stored.
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.DataMapper
Imports DrataVia.ValdaRex.BaseModules.ValueObjects
Imports DrataVia.Monitoring
Imports DrataVia.Library
Imports DrataVia.ValdaRex.BaseModules.Management.UserBook


Friend Class UserBookCustom
    Inherits UserBookBase

#Region " public methods "

    ''' <summary>
    ''' The entry comes back as a UserBookItemCustom, so a caller can cast it to reach ContentId.
    ''' </summary>
    Public Overrides Function Read(id As Integer) As UserBookItem

        Return DBContext.GetItem(Of UserBookItemCustom)(id)

    End Function

    ''' <summary>
    ''' An Id above zero means an existing row, which is updated; otherwise the item is inserted. A
    ''' null item is returned as Nothing without touching the database.
    ''' </summary>
    Friend Shared Function Save(ByRef item As UserBookItemCustom)
        If item IsNot Nothing Then
            If CInt(item.Id) > 0 Then
                DBContext.UpdateItem(Of UserBookItemCustom)(item)
            Else
                DBContext.AddItem(Of UserBookItemCustom)(item)
            End If
        End If
        Return item
    End Function

    ''' <summary>
    ''' Only stored items, with an Id above zero, are deleted; True means a delete was issued, not
    ''' that a row existed.
    ''' </summary>
    Friend Shared Function Delete(item As UserBookItemCustom) As Boolean
        If item IsNot Nothing AndAlso CInt(item.Id) > 0 Then
            DBContext.DeleteItem(Of UserBookItemCustom)(item)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Results are sorted by Name. A search of "ann" becomes the pattern "%ann%", matching any name
    ''' containing it. A null or whitespace search adds no condition, leaving only whatever grouping
    ''' filter applies.
    ''' </summary>
    Public Overrides Function List(settings As UserBookSettings, search As String, grouping As String) As IEnumerable(Of UserBookItem)
        Dim groupSearchFilter As FilterItem = Nothing
        Dim orderBy As List(Of ISortCriteria) = Sort.CreateSortList("Name")

        If Not String.IsNullOrWhiteSpace(search) Then
            groupSearchFilter = Filter.CreateFilter(Expressions.CreateFilter("Name", IListFilter.CompareType.LikeContains, String.Format("%{0}%", search)))
        End If

        groupSearchFilter = SetGroupingFilter(settings, groupSearchFilter, grouping)

        Return DBContext.ListItems(Of UserBookItemCustom)(orderBy, groupSearchFilter)

    End Function

#End Region

#Region " private methods "

    ''' <summary>
    ''' Maps the chosen grouping to a property name on UserBookItemCustom; any other option yields
    ''' an empty string.
    ''' </summary>
    Protected Overrides Function GetGroupFieldName(settings As UserBookSettings) As String

        Select Case settings.Grouping
            Case UserBookSettings.GroupByOptions.FirstLetter
                Return "Name"

            Case UserBookSettings.GroupByOptions.Company
                Return "Company"

            Case UserBookSettings.GroupByOptions.Area
                Return "Area"

            Case Else
                Return String.Empty
        End Select

    End Function

#End Region

#Region " internal objects which does not support centralization "

    ''' <summary>
    ''' Maps entries to the WCPBK_PHONEBOOK table; Company is stored in the PBK_C_CATEGORY column.
    ''' </summary>
    <DMPTableClass("ValdaRex", "WCPBK_PHONEBOOK")>
    <Serializable()>
    Friend Class UserBookItemCustom
        Inherits UserBookItem

#Region " public properties "

        Public Sub New()

        End Sub

        <DMPIdProperty("PBK_N_ID")>
        Public Overrides Property Id As Integer

        <DMPProperty("PBK_N_CTT_N_ID")>
        Public Overridable Property ContentId As Integer

        <DMPProperty("PBK_C_NAME")>
        Public Overrides Property Name As String

        <DMPProperty("PBK_C_CATEGORY")>
        Public Overrides Property Company As String

        <DMPProperty("PBK_C_AREA")>
        Public Overrides Property Area As String

        <DMPProperty("PBK_C_EXTENTION")>
        Public Overrides Property Extension As String

        <DMPProperty("PBK_C_EMAIL")>
        Public Overrides Property Email As String

        <DMPProperty("PBK_C_PHONERES")>
        Public Overrides Property HomeTelephone As String

        <DMPProperty("PBK_C_MOBILE")>
        Public Overrides Property MobileTelephone As String

        <DMPProperty("PBK_C_PHONEBUS")>
        Public Overrides Property WorkTelephone As String

        <DMPProperty("PBK_C_JOBTITLE")>
        Public Overrides Property JobTitle As String

        <DMPProperty("PBK_C_FREE1")>
        Public Overrides Property Free1 As String

        <DMPProperty("PBK_C_FREE2")>
        Public Overrides Property Free2 As String

#End Region

    End Class

#End Region

End Class
