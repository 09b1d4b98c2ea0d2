' Reads, saves, lists and counts form records through DBContext, builds URL or disk folder paths
' for a form under its area's data path, and derives per-form stored procedure names from the form
' alias. List and Count share GetFilters, so a paged list and its total apply the same conditions.
' GetFilters may call ListPortalAreas, which reads area ids for a portal from a stored procedure.
' Save writes the form and then clears the cached FormularioConfig for that id.
Imports DrataVia.ValdaRex.Management
Imports Lorvavex.Forms.Interfaces
Imports Lorvavex.Forms.Objects
Imports DrataVia.AccessManagement.AdvancedManagement
Imports DrataVia.DataMapper
Imports DrataVia.Library.CacheManagement

Public Class FormManagement


#Region " Constructors "

    Public Sub New()
    End Sub

#End Region

#Region " Public Functions "

    Public Shared Function GetInfo(ByVal formId As Integer) As Formulario
        ' Reads through the static cache, so repeated calls for the same id do not go back to the
        ' database each time.
        Return DBContext.GetItem(Of Formulario)(formId, Nothing, Nothing, CacheType.Static)
    End Function

    Public Shared Function GetByAlias(ByVal formAlias As String) As Formulario
        Return DBContext.FindItem(Of Formulario)("Apelido", formAlias, Nothing, Nothing, CacheType.Static)
    End Function

    ''' <summary>
    ''' The form's AreaId is read without a null check, so formId must belong to an existing form.
    ''' In the relative branch a missing trailing slash is added first: area path "/data" and formId
    ''' 7 give "/data/Formulario/7/".
    ''' </summary>
    Public Shared Function GetFormPath(ByVal formId As Integer, ByVal getRelativeAddress As Boolean) As String
        Dim formInfo As Formulario = GetInfo(formId)
        If getRelativeAddress Then
            Dim dataPath As String = Area.GetDataPath(formInfo.AreaId)
            If Not dataPath.EndsWith("/") Then dataPath = $"{dataPath}/"
            Return $"{dataPath}Formulario/{formId}/"
        Else
            Dim dataPath As String = Area.GetDataPhysicalPath(formInfo.AreaId)
            Return System.IO.Path.Combine(Area.GetDataPhysicalPath(formInfo.AreaId), $"Formulario\{formId}\")
        End If
    End Function

    ''' <summary>
    ''' Same pattern as GetFormPath with a Controls subfolder added: area path "/data" and formId 7
    ''' give "/data/Formulario/7/Controls/".
    ''' </summary>
    Public Shared Function GetFormControlsPath(ByVal formId As Integer, ByVal getRelativeAddress As Boolean) As String
        Dim formInfo As Formulario = GetInfo(formId)
        If getRelativeAddress Then
            Dim dataPath As String = Area.GetDataPath(formInfo.AreaId)
            If Not dataPath.EndsWith("/") Then dataPath = $"{dataPath}/"
            Return $"{dataPath}Formulario/{formId}/Controls/"
        Else
            Dim dataPath As String = Area.GetDataPhysicalPath(formInfo.AreaId)
            Return System.IO.Path.Combine(Area.GetDataPhysicalPath(formInfo.AreaId), $"Formulario\{formId}\Controls\")
        End If
    End Function

    Public Shared Sub Save(ByRef formInfo As Formulario)
        ' The editor is stamped only when a user is logged in; otherwise the Editor value already
        ' on the object is saved unchanged.
        If UserInfoManager.CurrentUser IsNot Nothing Then formInfo.Editor = UserInfoManager.CurrentUser.Id
        formInfo.DataEdicao = Now

        ' An Id of 0 marks a form that has not been stored yet, so it is inserted; any other Id
        ' updates the existing row.
        If formInfo.Id = 0 Then
            DBContext.AddItem(Of Formulario)(formInfo, Nothing)
        Else
            DBContext.UpdateItem(Of Formulario)(formInfo, Nothing)
        End If

        ' Clears the cached config entry keyed by this form's id, so later reads of it are not
        ' served from the cache.
        DBContext.ClearItemCache(GetType(FormularioConfig), formInfo.Id.ToString, Nothing, Nothing)
    End Sub

    Public Shared Sub Del(ByVal formId As Integer)
        ' The form is loaded first because DeleteItem takes the item itself rather than an id.
        DBContext.DeleteItem(Of Formulario)(GetInfo(formId), Nothing, False)
    End Sub

    ''' <summary>
    ''' List the area forms
    ''' </summary>
    ''' <param name="areaId"></param>
    ''' <param name="portalId"></param>
    ''' <param name="searchText"></param>
    ''' <param name="publishedOnly"></param>
    ''' <param name="maximumRows"></param>
    ''' <param name="startRowIndex"></param>
    ''' <param name="sortBy"></param>
    ''' <param name="ascending"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function List(ByVal areaId As Integer, Optional ByVal portalId As Integer = 0, Optional ByVal searchText As String = Nothing, Optional ByVal publishedOnly As Boolean = False,
                                Optional ByVal maximumRows As Integer = 0, Optional ByVal startRowIndex As Integer = 0, Optional ByVal sortBy As String = Nothing, Optional ByVal ascending As Boolean = True) As IEnumerable(Of Formulario)
        ' Titulo is the default sort and also the tie-breaker. With sortBy "DataEdicao" and
        ' ascending False, rows come out by DataEdicao descending, then Titulo ascending.
        If String.IsNullOrWhiteSpace(sortBy) Then sortBy = "Titulo"
        Dim sortList As List(Of DMPAttributes.Interfaces.ISortCriteria) = Sort.CreateSortList(sortBy, ascending)
        If sortBy <> "Titulo" Then sortList.Add(Sort.CreateSortCriteria("Titulo", True))

        Dim formFilter As DMPAttributes.FilterItem = GetFilters(areaId, portalId, searchText, publishedOnly)
        ' ToArray runs the query at once, so callers get a fixed array. This uses
        ' CacheType.Standard, while Count uses CacheType.Static.
        Return DBContext.ListItems(Of Formulario)(sortList, formFilter, Nothing, maximumRows, startRowIndex, Nothing, True, CacheType.Standard).ToArray
    End Function

    ''' <summary>
    ''' Counts the forms posted on a given area
    ''' </summary>
    ''' <param name="areaId"></param>
    ''' <param name="portalId"></param>
    ''' <param name="searchText"></param>
    ''' <param name="publishedOnly"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Count(ByVal areaId As Integer, Optional ByVal portalId As Integer = 0, Optional ByVal searchText As String = Nothing, Optional ByVal publishedOnly As Boolean = False) As Integer
        Dim formFilter As DMPAttributes.FilterItem = GetFilters(areaId, portalId, searchText, publishedOnly)
        Return DBContext.CountItems(Of Formulario)(formFilter, True, CacheType.Static)
    End Function

    ''' <summary>
    ''' areaId takes priority over portalId. When both are 0, every form with an Id above 0 matches.
    ''' </summary>
    Private Shared Function GetFilters(ByVal areaId As Integer, Optional ByVal portalId As Integer = 0, Optional ByVal searchText As String = Nothing,
                                       Optional ByVal publishedOnly As Boolean = False) As DMPAttributes.FilterItem
        'define base filter 
        Dim listFilter As DMPAttributes.FilterItem = Nothing

        If areaId <> 0 Then
            listFilter = Filter.CreateFilter(Expressions.CreateFilter("AreaId", DMPAttributes.Interfaces.IListFilter.CompareType.Equal, areaId, True))
        ElseIf portalId <> 0 Then
            'get portal areas
            Dim lstAreas As System.Collections.ArrayList = ListPortalAreas(portalId)
            'add filters for area
            listFilter = Filter.CreateFilter(Expressions.CreateInFilter("AreaId", lstAreas, False))
        Else
            ' The Id > 0 condition gives a base filter that is never Nothing, so the search and
            ' published conditions below always have something to attach to with AndFilter.
            listFilter = Filter.CreateFilter(Expressions.CreateFilter("Id", DMPAttributes.Interfaces.IListFilter.CompareType.GreaterThan, 0, True))
        End If

        If Not String.IsNullOrWhiteSpace(searchText) Then
            ' Title and alias are tested with OR inside one group, and that group is then ANDed
            ' onto the base filter. Search text "cad" becomes "%cad%" and matches either column.
            Dim filterTitle As DMPAttributes.FilterItem = Filter.CreateFilter(Expressions.CreateFilter("Titulo", DMPAttributes.Interfaces.IListFilter.CompareType.Like, $"%{searchText}%", True))
            filterTitle.OrFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Apelido", DMPAttributes.Interfaces.IListFilter.CompareType.Like, $"%{searchText}%", True)))
            listFilter.AndFilter.Add(filterTitle)
        End If

        If publishedOnly Then
            ' A form counts as published when DataPublicacao is not null.
            listFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("DataPublicacao", DMPAttributes.Interfaces.IListFilter.CompareType.IsNotNull, Nothing, True)))
        End If

        Return listFilter
    End Function


    ''' <summary>
    ''' Gets the areas of the portal, made here until the method will be fixed on dratavia classes
    ''' (result of custom filtering)
    ''' </summary>
    ''' <param name="portalId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function ListPortalAreas(portalId As Integer) As ArrayList
        ' Returns an empty list when there are no rows or the query fails. The failure is only
        ' logged, and the caller's In filter then receives an empty set.
        Dim listaOutput As New ArrayList
        Dim cmm As New DrataVia.DataAccess.Controls.DACommand("frm_ListAllAreas") With {.CommandType = CommandType.StoredProcedure}
        cmm.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter("@IN_N_PORTALID", DrataVia.DataAccess.Controls.DATypes.Integer))
        cmm.Parameters("@IN_N_PORTALID").Value = portalId
        Try
            Dim dtOutput As DataTable = DrataVia.DataAccess.DAContext.ExecuteDataTable("SelbeRa", cmm, "")
            If dtOutput IsNot Nothing Then
                'codigos das áreas dos portais
                For Each dr As DataRow In dtOutput.Rows
                    Dim valObj As Object = dr.Item("ARE_N_ID")
                    ' Null and non-numeric ids are skipped, and an id already in the list is not
                    ' added a second time.
                    If Not IsDBNull(valObj) AndAlso IsNumeric(valObj) AndAlso Not listaOutput.Contains(CInt(valObj)) Then
                        listaOutput.Add(CInt(valObj))
                    End If
                Next
            End If
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, cmm.CommandText, ex.ToString, CType(105000, DrataVia.Monitoring.EventCodes), Nothing)
        End Try
        Return listaOutput
    End Function

    Public Shared Function GetFormProcedureName(ByVal formId As Integer, ByVal action As FormAction) As String
        ' Loads the form through the cached GetInfo and hands it to the overload below.
        Return GetFormProcedureName(GetInfo(formId), action)
    End Function

    Public Shared Function GetFormProcedureName(ByVal formInfo As IFormulario, ByVal action As FormAction) As String

        ' Returns Nothing when the form is missing or its alias is blank, so callers must check
        ' for it before running a procedure.
        If formInfo Is Nothing OrElse String.IsNullOrWhiteSpace(formInfo.Apelido) Then Return Nothing

        ' Each name is a fixed prefix followed by the alias: alias "Cliente" with FormAction.Save
        ' gives "fd_Save_Cliente". An action not listed here falls through and returns Nothing.
        Select Case action
            Case FormAction.GetInfo
                Return $"fd_Get_{formInfo.Apelido}"
            Case FormAction.Save
                Return $"fd_Save_{formInfo.Apelido}"
            Case FormAction.List
                Return $"fd_List_{formInfo.Apelido}"
            Case FormAction.Del
                Return $"fd_Del_{formInfo.Apelido}"
            Case FormAction.GetByParent
                Return $"fd_GetByParent_{formInfo.Apelido}"
        End Select
        Return Nothing
    End Function

#End Region

#Region " Public Enums "

    ''' <summary>
    ''' Each value selects one name prefix in GetFormProcedureName, so a value added here also needs
    ''' its own Case there.
    ''' </summary>
    Public Enum FormAction
        GetInfo
        Save
        List
        Del
        GetByParent
    End Enum

#End Region

End Class
