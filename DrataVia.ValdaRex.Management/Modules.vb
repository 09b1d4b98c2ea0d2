' Registers, reads, lists, updates and deletes portal module records through DBContext. Each
' public method catches its own exceptions and logs them with Events.Raise, so callers get
' Nothing, False, 0 or an empty list instead of an error. ImportModule is the main path. It loads
' a control file and reads its IAutoInstall data, finds an existing record by Guid or by component
' path, then hands the filled record to Create or Update. Create refuses a component that
' ModuleRegistered already finds. When the Trial constant is nonzero, the write methods return at
' once without touching the database.
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.DataMapper
Imports DrataVia.Monitoring
Imports DrataVia.Library.Miscellaneous
Imports DrataVia.DataMapper.Expressions
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.ValdaRex

Public Class Modules


#Region " Private Methods "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Checks if Module is already registered into DB
    ''' </summary>
    ''' <param name="Component">Component name Example : DrataVia.ValdaRex.dll </param>
    ''' -----------------------------------------------------------------------------
    Private Shared Function ModuleRegistered(ByVal Component As String) As Boolean

        Dim _ListFilter As FilterItem
        ' Matches on exact Component equality, which is the same normalised path form that
        ' ImportModule stores.
        _ListFilter = Filter.CreateFilter(Expressions.CreateFilter("Component", IListFilter.CompareType.Equal, Component))

        ' Any count above zero counts as registered, so duplicate rows still give True. Query
        ' exceptions are not caught here and reach the caller; in Create that is its own Try.
        If DBContext.ListItems(Of PortalModule)(Nothing, _ListFilter).Count > 0 Then
            Return True
        Else
            Return False
        End If

    End Function

#End Region

#Region " Public methods "


    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Gets a Module info
    ''' </summary>
    ''' <param name="Id">ModuleId</param>
    ''' -----------------------------------------------------------------------------
    Public Shared Function GetInfo(ByVal Id As Integer) As PortalModule

        Try
            ' Fetches by primary key. Whatever GetItem returns for an unknown Id is passed through
            ' unchanged, while any exception is logged and becomes Nothing.
            Return DBContext.GetItem(Of PortalModule)(Id)
        Catch ex As Exception
            Events.Raise(DrataVia.Monitoring.EventTypes.EventError, "Management.Modules.GetInfo", ex.ToString, EventCodes.PortalManagement_GenericError, ex)
            Return Nothing
        End Try

    End Function

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Gets a Module info by Guid
    ''' </summary>
    ''' <param name="ModuleGuid">Module Guid</param>
    ''' -----------------------------------------------------------------------------
    Public Shared Function GetByGuid(ByVal ModuleGuid As String) As PortalModule

        Try
            ' ImportModule takes a Nothing result here to mean the module is new and must be
            ' created.
            GetByGuid = DBContext.FindItem(Of PortalModule)("Guid", ModuleGuid)
        Catch ex As Exception
            Events.Raise(DrataVia.Monitoring.EventTypes.EventError, "Management.Modules.GetByGuid", ex.ToString, EventCodes.PortalManagement_GenericError, ex)
            GetByGuid = Nothing
        End Try

    End Function


    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Deletes a Module from the DB
    ''' </summary>
    ''' <param name="Id">ModuleId</param>
    ''' -----------------------------------------------------------------------------
    Public Shared Function Delete(ByVal Id As Integer) As Boolean

#If Trial = 0 Then
        Try
            ' The audit event below is raised only when DeleteItem did not throw, and only then is
            ' True reported.
            DBContext.DeleteItem(Of PortalModule)(Id)
            Events.Raise(DrataVia.Monitoring.EventTypes.Event_Audit, "Management.Modules.Delete", " Id : " & Id, EventCodes.PortalManagement_GenericError)
            Return True

        Catch ex As Exception
            Events.Raise(DrataVia.Monitoring.EventTypes.EventError, "Management.Modules.Delete", ex.ToString, EventCodes.PortalManagement_GenericError, ex)
            Return False
        End Try
#Else
        ' With Trial nonzero nothing is deleted, yet callers still receive True.
        Return True
#End If

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Retrieve a list of modules
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Shared Function List(Optional ByVal SortFields As IList = Nothing, Optional ByVal ListFilters As IList = Nothing) As ArrayList

        Try
            Dim _Filter As FilterItem = Nothing
            ' The first FilterItem becomes the root and every later item is added to its
            ' AndFilter, so all conditions must hold. For three filters A, B and C, the query uses
            ' A with B and C attached. A non-null but empty list makes Item(0) throw, which the
            ' Catch turns into an empty ArrayList.
            If Not ListFilters Is Nothing Then
                _Filter = CType(ListFilters.Item(0), FilterItem)
                For _item As Integer = 1 To ListFilters.Count - 1
                    _Filter.AndFilter.Add(CType(ListFilters.Item(_item), FilterItem))
                Next
            End If
            ' A Nothing sort list or filter is passed straight to ListItems, and the result is
            ' copied into a new ArrayList.
            Return New ArrayList(DBContext.ListItems(Of PortalModule)(SortFields, _Filter))
        Catch ex As Exception
            Events.Raise(DrataVia.Monitoring.EventTypes.EventError, "Management.Modules.List", ex.ToString, EventCodes.PortalManagement_GenericError, ex)
            Return New ArrayList
        End Try

    End Function

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Creates a new Module
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Shared Function Create(ByRef ModuleInfo As PortalModule) As Integer

#If Trial = 0 Then
        Try
            ' A duplicate component is rejected by throwing, so the Catch logs the message and the
            ' caller gets 0, the same value as a database failure.
            If ModuleRegistered(ModuleInfo.Component) Then
                Throw New Exception("Module already registered : " & ModuleInfo.Component)
            End If
            DBContext.AddItem(ModuleInfo)
            ' AddItem is relied on to set the new primary key on ModuleInfo, so an Id still at 0
            ' is treated as a failed insert.
            If ModuleInfo.Id = 0 Then
                Throw New Exception("Error on saving module info")
            End If
            Events.Raise(DrataVia.Monitoring.EventTypes.Event_Audit, "Management.Modules.Create", "Module : " & ModuleInfo.Name & " Id : " & ModuleInfo.Id, EventCodes.PortalManagement_GenericError)

            Return ModuleInfo.Id
        Catch ex As Exception
            Events.Raise(DrataVia.Monitoring.EventTypes.EventError, "Management.Modules.Create", ex.ToString, EventCodes.PortalManagement_GenericError, ex)
            ' Nothing converts to 0 for an Integer return, which ImportModule reads as an error
            ' through its greater-than-zero test.
            Return Nothing
        End Try
#Else
        Return Nothing
#End If
    End Function

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Updates a Module into the DB
    ''' </summary>
    ''' <param name="ModuleInfo">Module info</param>
    ''' -----------------------------------------------------------------------------
    Public Shared Function Update(ByRef ModuleInfo As PortalModule) As Boolean

#If Trial = 0 Then
        Try
            ' Writes the whole record, with no duplicate-component check of the kind Create makes.
            DBContext.UpdateItem(ModuleInfo)
            Events.Raise(DrataVia.Monitoring.EventTypes.Event_Audit, "Management.Modules.Update", "Module : " & ModuleInfo.Name & " Id : " & ModuleInfo.Id, EventCodes.PortalManagement_GenericError)
            Return True
        Catch ex As Exception
            Events.Raise(DrataVia.Monitoring.EventTypes.EventError, "Management.Modules.Update", ex.ToString, EventCodes.PortalManagement_GenericError, ex)
            ' Nothing converts to False for a Boolean return, so a failed update yields False.
            Return Nothing
        End Try
#Else
        Return True
#End If
    End Function

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Registers the module control found at ModuleFile (relative to Paths.Modules, e.g.
    ''' "News/List.ascx") from what its IAutoInstall interface tells. A module already
    ''' registered under the same Guid is updated.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Shared Sub ImportModule(ByVal ModuleFile As String, ByRef Result As ValueObjects.Constants.ModuleImportResult)

        Try
            ' Normalises the path so that a ModuleFile of \News\List.ascx becomes News/List.ascx.
            ' This is the form stored in Component and used for lookups.
            Dim component As String = ModuleFile.Replace("\", "/").TrimStart("/"c)
            ' A throwaway Page exists only to call LoadControl. A missing or broken control file
            ' throws and ends in the Catch with Errors.
            Dim moduleControl As Object = New System.Web.UI.Page().LoadControl(Settings.AppSettings.Paths.Modules & component)
            Dim installInfo As ValueObjects.Modules.IAutoInstall = TryCast(moduleControl, ValueObjects.Modules.IAutoInstall)
            ' A control that does not implement IAutoInstall is reported as WithoutInterface, and
            ' nothing is written.
            If installInfo Is Nothing Then
                Result = ValueObjects.Constants.ModuleImportResult.WithoutInterface
                Return
            End If

            ' A module without a Guid (GetByGuid looks up none) is the one registered for its file.
            Dim moduleInfo As PortalModule = If(String.IsNullOrEmpty(installInfo.ModuleGUID),
                DBContext.ListItems(Of PortalModule)(Nothing, Filter.CreateFilter(Expressions.CreateFilter("Component", IListFilter.CompareType.Equal, component))).FirstOrDefault(),
                GetByGuid(installInfo.ModuleGUID))
            ' With no match the record is new and its Id stays 0, which sends it to Create below.
            If moduleInfo Is Nothing Then moduleInfo = New PortalModule
            ' Every descriptive field is overwritten from the control, so changed IAutoInstall
            ' values replace what was stored.
            With moduleInfo
                .Guid = installInfo.ModuleGUID
                .Name = installInfo.ModuleName
                .Owner = installInfo.ModuleOwner
                .Category = installInfo.Category
                .Interactive = installInfo.Interactive
                .LocalOnly = installInfo.LocalOnly
                .Component = component
            End With

            ' Create rejects a component that is already registered. A control carrying a new Guid
            ' at a path another record already holds therefore ends as Errors, not Imported.
            If moduleInfo.Id = 0 Then
                Result = If(Create(moduleInfo) > 0, ValueObjects.Constants.ModuleImportResult.Imported, ValueObjects.Constants.ModuleImportResult.Errors)
            Else
                Result = If(Update(moduleInfo), ValueObjects.Constants.ModuleImportResult.Updated, ValueObjects.Constants.ModuleImportResult.Errors)
            End If
        Catch ex As Exception
            ' The file name is prefixed to the logged exception so the failing control can be
            ' identified.
            Events.Raise(DrataVia.Monitoring.EventTypes.EventError, "Management.Modules.ImportModule", ModuleFile & " : " & ex.ToString, EventCodes.PortalManagement_GenericError, ex)
            Result = ValueObjects.Constants.ModuleImportResult.Errors
        End Try

    End Sub

#End Region

End Class
