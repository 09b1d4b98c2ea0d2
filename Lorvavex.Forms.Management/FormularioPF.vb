' Discovers three kinds of plugin providers with MEF, keeps cached, filtered lists of them, and
' stores per-item workflow records through DBContext. FormActions, FormModule and FormsDataSources
' each hold a shared nested composer whose constructor imports every export of one provider base
' type from the folder holding that type's assembly. The composer is built once, when the outer
' class's shared fields are first initialized. The listing methods filter the imported array to
' enabled entries on their first call and keep the result in a shared field, and the lookup
' methods search those lists by identifier without regard to case. FormItemWorkflow builds AND
' filters over an alias and numeric keys to find, list, insert or update FormularioItemWorkflow
' rows.
Imports System.ComponentModel
Imports System.ComponentModel.Composition
Imports System.ComponentModel.Composition.Hosting
Imports System.IO
Imports System.Reflection
Imports DrataVia.AccessManagement.AdvancedManagement
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.Library
Imports DrataVia.Library.CacheManagement
Imports DrataVia.Objects.Attributes
Imports DrataVia.Objects.Interfaces.Attributes
Imports Lorvavex.Forms.Objects

Public Class FormActions

    ''' <summary>
    ''' Built by the shared initializer, so composition runs before FormActions' shared members are
    ''' first used. An exception from its constructor surfaces as a TypeInitializationException and
    ''' leaves the class unusable for the rest of the process.
    ''' </summary>
    Private Shared _allProviders As New FormsActions
    ''' <summary>
    ''' Lazily filled cache of enabled action providers sorted by Title. It stays Nothing until
    ''' ListProviders finds at least one import.
    ''' </summary>
    Private Shared _activeProviders As IEnumerable(Of Lorvavex.Forms.Providers.ActionProvider) = Nothing

    Public NotInheritable Class FormsActions
        <ImportMany()> _
        Public Property FormActionModules As Lorvavex.Forms.Providers.ActionProvider()

        Public Sub New()
            Try

                Using catalog = New AggregateCatalog()
                    ' Converts the escaped code base URI of the assembly that defines
                    ' ActionProvider into a local file path and keeps only its directory, so
                    ' plugins are looked for beside that assembly.
                    Dim codeBasePath As String = System.IO.Path.GetDirectoryName(New Uri(GetType(Lorvavex.Forms.Providers.ActionProvider).Assembly.EscapedCodeBase).LocalPath)
                    catalog.Catalogs.Add(DrataVia.Library.MEFHelper.BinCatalog(codeBasePath))
                    Dim container = New CompositionContainer(catalog, {})
                    ' Fills FormActionModules with every ActionProvider export in the catalog. The
                    ' container gets no export providers beyond the catalog.
                    container.ComposeParts(Me)
                End Using

            Catch ex As ReflectionTypeLoadException
                ' The names of failing assemblies and types sit in Types and LoaderExceptions
                ' rather than in the exception's message, so they are gathered into one text and
                ' rethrown as a single exception.
                Dim sb As New System.Text.StringBuilder()
                sb.AppendLine()
                sb.AppendLine("Error caught when loading the library information.")
                sb.AppendLine("Error details --->")
                ' Types holds Nothing for each type that failed to load, so only the entries that
                ' loaded are written.
                For Each maint In ex.Types
                    If maint IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(maint.ToString) Then
                        sb.AppendLine(String.Format("Type Info : {0}", maint.ToString))
                    End If
                Next
                For Each lex In ex.LoaderExceptions
                    If lex IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(lex.Message) Then
                        sb.AppendLine(String.Format("Exception message : {0}", lex.Message))
                        sb.AppendLine(String.Format("Exception details : {0}", lex.ToString))
                    End If
                Next
                sb.AppendLine("--- End of  details ---")
                ' Only ReflectionTypeLoadException is rewrapped; any other composition error
                ' propagates unchanged.
                Throw New Exception(sb.ToString())
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Returns the enabled action providers ordered by Title, or Nothing when composition imported
    ''' an empty array. An empty result is not cached, so later calls check the imports again.
    ''' </summary>
    Public Shared Function ListProviders() As IEnumerable(Of Lorvavex.Forms.Providers.ActionProvider)
        If _activeProviders Is Nothing Then

            If _allProviders Is Nothing OrElse Not _allProviders.FormActionModules?.Any Then Return Nothing

            ' Disabled providers are dropped before sorting. ToArray fixes the result, so every
            ' later call returns this same array without re-running the query.
            _activeProviders = _allProviders.FormActionModules.Where(Function(a) a.Enabled).Select(Function(a) a).OrderBy(Function(a) a.Title).ToArray
        End If
        Return _activeProviders
    End Function

    ''' <summary>
    ''' Only enabled providers are searched, with an invariant case-insensitive comparison, so
    ''' "Email" and "EMAIL" find the same provider. Returns the first match in Title order, or
    ''' Nothing when there is no list or no match.
    ''' </summary>
    Public Shared Function GetProvider(identifier As String) As Lorvavex.Forms.Providers.ActionProvider
        Return ListProviders()?.Where(Function(m) m.Identifier.Equals(identifier, StringComparison.InvariantCultureIgnoreCase)).Select(Function(m) m).FirstOrDefault()
    End Function

End Class

Public Class FormModule

    ''' <summary>
    ''' Composer for ControlProviderBase exports, created once with the class in the same way as the
    ''' one in FormActions.
    ''' </summary>
    Private Shared _allModules As New FormsModules
    ''' <summary>
    ''' Cache of modules that are both enabled and not hidden. It is kept apart from _hidmoduleList
    ''' because the two filters differ.
    ''' </summary>
    Private Shared _moduleList As IEnumerable(Of Lorvavex.Forms.Providers.ControlProviderBase) = Nothing

    ''' <summary>
    ''' Lists the enabled modules
    ''' </summary>
    ''' <param name="showhidden">flag if you want to show modules
    ''' which are "hidden"</param>
    Public Shared Function ListModules(Optional showhidden As Boolean = False) As IEnumerable(Of Lorvavex.Forms.Providers.ControlProviderBase)
        ' With showhidden set, the caller gets every enabled module, hidden ones included, from a
        ' separate cache. Neither module list is sorted.
        If showhidden Then
            Return ListHiddenModules()
        Else
            If _moduleList Is Nothing Then

                If _allModules Is Nothing OrElse Not _allModules.FormModules?.Any Then Return Nothing

                _moduleList = _allModules.FormModules.Where(Function(a) a.Enabled AndAlso Not a.Hidden).Select(Function(a) a).ToArray

            End If
            Return _moduleList
        End If
    End Function

    ''' <summary>
    ''' Searches all enabled modules, hidden ones included, so a hidden module can still be fetched
    ''' by identifier even though ListModules leaves it out by default.
    ''' </summary>
    Public Shared Function GetModule(identifier As String) As Lorvavex.Forms.Providers.ControlProviderBase
        Return ListModules(True)?.Where(Function(m) m.Identifier.Equals(identifier, StringComparison.InvariantCultureIgnoreCase)).Select(Function(m) m).FirstOrDefault()
    End Function

    ''' <summary>
    ''' Same discovery and error reporting as FormsActions, but this composer imports
    ''' ControlProviderBase exports from the folder of that type's assembly.
    ''' </summary>
    Public NotInheritable Class FormsModules
        <ImportMany()> _
        Public Property FormModules As Lorvavex.Forms.Providers.ControlProviderBase()
        Public Sub New()
            Try

                Using catalog = New AggregateCatalog()
                    Dim codeBasePath As String = System.IO.Path.GetDirectoryName(New Uri(GetType(Lorvavex.Forms.Providers.ControlProviderBase).Assembly.EscapedCodeBase).LocalPath)
                    catalog.Catalogs.Add(DrataVia.Library.MEFHelper.BinCatalog(codeBasePath))
                    Dim container = New CompositionContainer(catalog, {})
                    container.ComposeParts(Me)
                End Using

            Catch ex As ReflectionTypeLoadException
                Dim sb As New System.Text.StringBuilder()
                sb.AppendLine()
                sb.AppendLine("Error caught when loading the library information.")
                sb.AppendLine("Error details --->")
                For Each maint In ex.Types
                    If maint IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(maint.ToString) Then
                        sb.AppendLine(String.Format("Type Info : {0}", maint.ToString))
                    End If
                Next
                For Each lex In ex.LoaderExceptions
                    If lex IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(lex.Message) Then
                        sb.AppendLine(String.Format("Exception message : {0}", lex.Message))
                        sb.AppendLine(String.Format("Exception details : {0}", lex.ToString))
                    End If
                Next
                sb.AppendLine("--- End of  details ---")
                Throw New Exception(sb.ToString())
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Cache for ListHiddenModules. Like the other caches in this file, it is filled once and never
    ''' cleared, so a change to Enabled made later in the process is not reflected.
    ''' </summary>
    Private Shared _hidmoduleList As IEnumerable(Of Lorvavex.Forms.Providers.ControlProviderBase) = Nothing
    Private Shared Function ListHiddenModules() As IEnumerable(Of Lorvavex.Forms.Providers.ControlProviderBase)
        If _hidmoduleList Is Nothing Then

            If _allModules Is Nothing OrElse Not _allModules.FormModules?.Any Then Return Nothing

            ' Filters only on Enabled, so hidden modules are kept.
            _hidmoduleList = _allModules.FormModules.Where(Function(a) a.Enabled).Select(Function(a) a).ToArray

        End If
        Return _hidmoduleList
    End Function

End Class

''' <summary>
''' Lists and looks up DataSourceProvider plugins found by the nested FormsDS composer.
''' </summary>
Public Class FormsDataSources
    Private Shared _allModules As New FormsDS
    Private Shared _providerList As IEnumerable(Of Lorvavex.Forms.Providers.DataSourceProvider) = Nothing

    Public Shared Function ListProviders() As IEnumerable(Of Lorvavex.Forms.Providers.DataSourceProvider)
        If _providerList Is Nothing Then

            If _allModules Is Nothing OrElse Not _allModules.FormModules?.Any Then Return Nothing

            ' Keeps enabled providers only, in the order composition returned them, without the
            ' Title sort used for actions.
            _providerList = _allModules.FormModules.Where(Function(a) a.Enabled).Select(Function(a) a).ToArray

        End If
        Return _providerList
    End Function

    ''' <summary>
    ''' Returns Nothing when there are no providers, or when no provider's identifier matches
    ''' case-insensitively. Unlike GetModule, it checks for an empty list before searching.
    ''' </summary>
    Public Shared Function GetProvider(identifier As String) As Lorvavex.Forms.Providers.DataSourceProvider
        Dim lista = ListProviders()
        If lista?.Any Then
            Return lista.Where(Function(p) p.Identifier.Equals(identifier, StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault()
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Imports DataSourceProvider exports from the folder of that type's assembly, with the same
    ''' error reporting as the other composers.
    ''' </summary>
    Public NotInheritable Class FormsDS
        <ImportMany()> _
        Public Property FormModules As Lorvavex.Forms.Providers.DataSourceProvider()
        Public Sub New()
            Try

                Using catalog = New AggregateCatalog()
                    Dim codeBasePath As String = System.IO.Path.GetDirectoryName(New Uri(GetType(Lorvavex.Forms.Providers.DataSourceProvider).Assembly.EscapedCodeBase).LocalPath)
                    catalog.Catalogs.Add(DrataVia.Library.MEFHelper.BinCatalog(codeBasePath))
                    Dim container = New CompositionContainer(catalog, {})
                    container.ComposeParts(Me)
                End Using

            Catch ex As ReflectionTypeLoadException
                Dim sb As New System.Text.StringBuilder()
                sb.AppendLine()
                sb.AppendLine("Error caught when loading the library information.")
                sb.AppendLine("Error details --->")
                For Each maint In ex.Types
                    If maint IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(maint.ToString) Then
                        sb.AppendLine(String.Format("Type Info : {0}", maint.ToString))
                    End If
                Next
                For Each lex In ex.LoaderExceptions
                    If lex IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(lex.Message) Then
                        sb.AppendLine(String.Format("Exception message : {0}", lex.Message))
                        sb.AppendLine(String.Format("Exception details : {0}", lex.ToString))
                    End If
                Next
                sb.AppendLine("--- End of  details ---")
                Throw New Exception(sb.ToString())
            End Try
        End Sub
    End Class

End Class

''' <summary>
''' Records which form version a workflow step used for a form item, with one row for each
''' combination of alias, item, workflow item and subprocess.
''' </summary>
Public Class FormItemWorkflow

    ''' <summary>
    ''' Inserts or updates: when Find returns a row for the four keys, only its version, save time
    ''' and user are overwritten; otherwise a new row is added. For example, saving version 3 and
    ''' then version 4 for the same keys leaves one row holding version 4.
    ''' </summary>
    Public Shared Sub Save(formAlias As String, formitemId As Integer, formVersion As Integer, itemWorkflowId As Integer, subProcessId As Integer)
        Dim existe = Find(formAlias, formitemId, itemWorkflowId, subProcessId)
        If existe IsNot Nothing Then
            existe.FormVersion = formVersion
            existe.SaveDate = Now
            ' Reset to 0 first, so when CurrentUser is Nothing the row does not keep the id of
            ' whoever saved it before.
            existe.UserId = 0
            If UserBaseManager.CurrentUser IsNot Nothing Then
                existe.UserId = UserBaseManager.CurrentUser.Id
            End If
            DBContext.UpdateItem(Of FormularioItemWorkflow)(existe, Nothing)
        Else
            Dim flow As New FormularioItemWorkflow With {
                .FormAlias = formAlias,
                .FormItemId = formitemId,
                .FormVersion = formVersion,
                .ItemWorkflowId = itemWorkflowId,
                .SubProcessId = subProcessId,
                .SaveDate = Now,
                .UserId = 0
            }
            If UserBaseManager.CurrentUser IsNot Nothing Then
                flow.UserId = UserBaseManager.CurrentUser.Id
            End If
            DBContext.AddItem(Of FormularioItemWorkflow)(flow, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Matches all four keys exactly, combined with AND, and returns the first row or Nothing.
    ''' Unlike in List, zero values are matched literally here.
    ''' </summary>
    Public Shared Function Find(formAlias As String, formitemId As Integer, itemWorkflowId As Integer, subProcessId As Integer) As FormularioItemWorkflow
        Dim filterItem = Filter.CreateFilter(Expressions.CreateFilter("FormAlias", IListFilter.CompareType.Is, formAlias, True))
        filterItem.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("FormItemId", IListFilter.CompareType.Is, formitemId, True)))
        filterItem.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("ItemWorkflowId", IListFilter.CompareType.Is, itemWorkflowId, True)))
        filterItem.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("SubProcessId", IListFilter.CompareType.Is, subProcessId, True)))

        Dim items = DBContext.ListItems(Of FormularioItemWorkflow)(Nothing, filterItem, Nothing, 0, 0, Nothing, True, CacheType.Runtime)
        Return items.FirstOrDefault
    End Function

    ''' <summary>
    ''' Always filters by alias, and by each numeric key only when it is non-zero, so 0 means any
    ''' value. For example, List("a", 7) returns every row for alias a and item 7, whatever its
    ''' workflow and subprocess. Rows whose key really is 0 cannot be singled out this way.
    ''' </summary>
    Public Shared Function List(formAlias As String, Optional formitemId As Integer = 0, Optional itemWorkflowId As Integer = 0, Optional subProcessId As Integer = 0) As IEnumerable(Of FormularioItemWorkflow)
        Dim filterItem = Filter.CreateFilter(Expressions.CreateFilter("FormAlias", IListFilter.CompareType.Is, formAlias, True))
        If formitemId <> 0 Then
            filterItem.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("FormItemId", IListFilter.CompareType.Is, formitemId, True)))
        End If
        If itemWorkflowId <> 0 Then
            filterItem.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("ItemWorkflowId", IListFilter.CompareType.Is, itemWorkflowId, True)))
        End If
        If subProcessId <> 0 Then
            filterItem.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("SubProcessId", IListFilter.CompareType.Is, subProcessId, True)))
        End If

        Dim items = DBContext.ListItems(Of FormularioItemWorkflow)(Nothing, filterItem, Nothing, 0, 0, Nothing, True, CacheType.Runtime)
        Return items
    End Function

End Class
