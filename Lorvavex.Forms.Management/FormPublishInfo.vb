Imports System.ComponentModel.Composition
Imports System.ComponentModel.Composition.Hosting
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports DrataVia.AccessManagement.AdvancedManagement
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports Lorvavex.Forms
Imports Lorvavex.Forms.Objects
Imports Lorvavex.Forms.Providers

''' <summary>
''' Manager class for the workflow information (<see cref="Objects.FormWorkflow"/>)
''' </summary>
Public Class FormWorkflow

    ''' <summary>
    ''' Saves the workflow information
    ''' </summary>
    ''' <param name="activityId">The activity identifier</param>
    ''' <param name="formId">The form identifier</param>
    ''' <param name="formAlias">The form alias</param>
    ''' <param name="moduleIdentifier">The current module identifier</param>
    Public Shared Sub Save(activityId As Integer, formId As Integer, formAlias As String, moduleIdentifier As String)
        ' Each activity keeps a single link: an existing record for the activity is removed
        ' and a new one is added in its place rather than updated.
        Dim workflowInfo As Objects.FormWorkflow = GetInfo(activityId)
        If workflowInfo IsNot Nothing Then
            DBContext.DeleteItem(workflowInfo)
        End If

        workflowInfo = New Objects.FormWorkflow
        workflowInfo.ActivityId = activityId
        workflowInfo.FormAlias = formAlias
        workflowInfo.FormId = formId
        workflowInfo.ModuleIdentifier = moduleIdentifier
        DBContext.AddItem(workflowInfo)
    End Sub

    ''' <summary>
    ''' Gets the workflow for a form
    ''' </summary>
    ''' <param name="activityId">The activity identifier</param>
    Public Shared Function GetInfo(ByVal activityId As Integer) As Objects.FormWorkflow
        Return DBContext.GetItem(Of Objects.FormWorkflow)(activityId)
    End Function

    ''' <summary>
    ''' Lists the workflow for a form
    ''' </summary>
    ''' <param name="formAlias">The form alias.</param>
    Public Shared Function List(ByVal formAlias As String) As IEnumerable(Of Objects.FormWorkflow)
        ' Creating the filter to list the workflows of the form.
        Dim listFilter = Filter.CreateFilter(Expressions.CreateFilter("FormAlias", IListFilter.CompareType.Equals, formAlias))

        Return DBContext.ListItems(Of Objects.FormWorkflow)(Nothing, listFilter)
    End Function

    ''' <summary>
    ''' Lists the workflow for an activity
    ''' </summary>
    ''' <param name="activityId">The activity identifier</param>
    Public Shared Function List(ByVal activityId As Integer) As IEnumerable(Of Objects.FormWorkflow)
        ' Creating the filter to list the workflows of the activity.
        Dim listFilter = Filter.CreateFilter(Expressions.CreateFilter("ActivityId", IListFilter.CompareType.Equals, activityId))

        Return DBContext.ListItems(Of Objects.FormWorkflow)(Nothing, listFilter)
    End Function

    ''' <summary>
    ''' Deletes the workflow
    ''' </summary>
    ''' <param name="frmWorkflow">The form workflow.</param>
    Public Shared Sub Delete(ByVal frmWorkflow As Objects.FormWorkflow)
        DBContext.DeleteItem(frmWorkflow)
    End Sub
End Class

''' <summary>
''' Manager class for the published form information <see cref="Objects.PublishedForm"/> info.
''' </summary>
Public Class PublishedForm

#Region "  Shared Members  "

    ' Object used for synchronization of the versioning management.
    Private Shared SyncObject As New Object()

#End Region

#Region "  Shared Methods  "

    ''' <summary>
    ''' Gets the published form
    ''' </summary>
    ''' <param name="instanceId">The instance identifier.</param>
    Public Shared Function GetInfo(ByVal instanceId As Integer) As Objects.PublishedForm

        Return DBContext.GetItem(Of Objects.PublishedForm)(instanceId)
    End Function

    ''' <summary>
    ''' Gets the published form
    ''' </summary>
    ''' <param name="formId">The form identifier.</param>
    ''' <param name="formVersion">Version of the form.</param>
    Public Shared Function GetInfo(ByVal formId As Integer, ByVal formVersion As Integer) As Objects.PublishedForm
        ' Unlike GetPublished, this lookup ignores the publish date, so it can return a record
        ' that is still pending.
        Dim listFilter = Filter.CreateFilter(Expressions.CreateFilter("FormId", IListFilter.CompareType.Equals, formId))
        listFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Version", IListFilter.CompareType.Equals, formVersion)))

        Return DBContext.ListItems(Of Objects.PublishedForm)(Nothing, listFilter).FirstOrDefault
    End Function

    ''' <summary>
    ''' Prepares the form publication
    ''' </summary>
    ''' <param name="formConfig">The form configuration.</param>
    Public Shared Function PreparePublish(ByVal formConfig As FormularioConfig) As Objects.PublishedForm
        ' An unfinished record for the alias is reused, so preparing several times before
        ' completing does not use up version numbers.
        Dim publishInfo As Objects.PublishedForm
        SyncLock SyncObject
            publishInfo = GetPending(formConfig)

            If publishInfo Is Nothing Then
                publishInfo = Create(formConfig)
            End If
        End SyncLock

        Return publishInfo
    End Function

    ''' <summary>
    ''' Creates a publishing record for a form
    ''' </summary>
    ''' <param name="formConfig">The form configuration.</param>
    Private Shared Function Create(ByVal formConfig As FormularioConfig) As Objects.PublishedForm
        ' Creating the publish form object with the required information for publication.
        Dim publishInfo As New Objects.PublishedForm()

        publishInfo.Apelido = formConfig.Apelido
        publishInfo.Configuration = formConfig.Configuration
        publishInfo.DataSources = formConfig.DataSources
        publishInfo.FormId = formConfig.Id
        publishInfo.FormLayout = formConfig.FormLayout

        ' With no signed-in user, the publisher is left unset here.
        If UserInfoManager.CurrentUser IsNot Nothing Then
            publishInfo.Publicador = UserInfoManager.CurrentUser.Id
        End If

        ' Protecting the versioning with a lock to avoid two different versions 
        ' with the same number.
        SyncLock SyncObject
            ' Version numbers continue from the highest completed publish of the same alias.
            ' For example, completed versions 1, 2 and 3 give 4, and an alias with none
            ' completed starts at 1. The read and the insert sit inside one lock so two
            ' threads in this process cannot take the same number.
            Dim version As Integer = 1
            Dim lastPublished As Objects.PublishedForm = GetLastPublished(formConfig.Apelido)
            If lastPublished IsNot Nothing Then
                version = lastPublished.Version + 1
            End If
            publishInfo.Version = version

            DBContext.AddItem(publishInfo)
        End SyncLock

        Return publishInfo
    End Function

    ''' <summary>
    ''' Completes the publish of the form.
    ''' </summary>
    ''' <param name="formInfo">The form information.</param>
    Public Shared Sub CompletePublish(ByVal formInfo As Objects.PublishedForm)

        ' Both sources must be filled before anything is written; otherwise this throws,
        ' nothing is saved and the record stays pending.
        If String.IsNullOrWhiteSpace(formInfo.CRUDSource) OrElse String.IsNullOrWhiteSpace(formInfo.ControlUI) Then
            Throw New Exception($"The published form {formInfo.Apelido}[{formInfo.FormId}] must have content!")
        End If

        ' The publish date set below takes the record out of the pending set and makes it
        ' visible to GetLastPublished and GetPublished.
        Dim frmData As FormularioConfig = FormConfigManager.GetInfo(formInfo.FormId)

        ' Adding all of the important information to publish: 
        ' The CRUD and the UI source parts of the form.
        formInfo.DataPublicacao = Now
        formInfo.ExecConfig = frmData.ExecConfig

        ' With no signed-in user, the publisher set when the record was created is kept.
        If UserInfoManager.CurrentUser IsNot Nothing Then
            formInfo.Publicador = UserInfoManager.CurrentUser.Id
        End If

        ' Updating the form information with the defined publishing information.
        DBContext.UpdateItem(formInfo)

        ' Updating the form source status based on the publication.
        frmData.Publicador = formInfo.Publicador
        ' The form configuration gets the same publisher and date as the published record, so
        ' both show the same publication.
        frmData.DataPublicacao = formInfo.DataPublicacao
        FormConfigManager.Save(frmData)

    End Sub

    ''' <summary>
    ''' Lists the published instances of the form.
    ''' </summary>
    ''' <param name="formId">The form identifier.</param>
    Public Shared Function List(ByVal formId As Integer) As IEnumerable(Of Objects.PublishedForm)
        ' Defining the filter to list the published instances of the form
        Dim listFilter = Filter.CreateFilter(Expressions.CreateFilter("FormId", IListFilter.CompareType.Equals, formId))

        ' ToArray runs the query here, so the caller gets a fixed array rather than a deferred
        ' query.
        Return DBContext.ListItems(Of Objects.PublishedForm)(Nothing, listFilter).ToArray()
    End Function

    ''' <summary>
    ''' Deletes a published form.
    ''' </summary>
    ''' <param name="formInfo">The form information.</param>
    Public Shared Sub Delete(ByVal formInfo As Objects.PublishedForm)
        DBContext.DeleteItem(formInfo)
    End Sub

    ''' <summary>
    ''' Gets the pending publishing of the specified form.
    ''' </summary>
    ''' <param name="formConfig">The form configuration.</param>
    Private Shared Function GetPending(ByVal formConfig As FormularioConfig) As Objects.PublishedForm

        ' Defining the filter to obtain the last pending publishing
        Dim listFilter = Filter.CreateFilter(Expressions.CreateFilter("Apelido", IListFilter.CompareType.Equals, formConfig.Apelido))

        ' A record counts as pending while any of the CRUD source, the UI source or the
        ' publish date is still empty. These three are ORed together, then ANDed with the
        ' alias.
        Dim stateFilter = Filter.CreateFilter(Expressions.CreateFilter("CRUDSource", IListFilter.CompareType.IsNull, Nothing))
        stateFilter.OrFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("ControlUI", IListFilter.CompareType.IsNull, Nothing)))
        stateFilter.OrFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("DataPublicacao", IListFilter.CompareType.IsNull, Nothing)))

        listFilter.AndFilter.Add(stateFilter)

        ' No sort is applied, so when more than one pending record exists, whichever the store
        ' returns first is used.
        Return DBContext.ListItems(Of Objects.PublishedForm)(Nothing, listFilter).FirstOrDefault
    End Function

    ''' <summary>
    ''' Gets the last published form with sources.
    ''' </summary>
    ''' <param name="formAlias">The form alias.</param>
    Public Shared Function GetLastPublished(ByVal formAlias As String) As Objects.PublishedForm
        ' Defining the filter to obtain the last publishing
        Dim listFilter = Filter.CreateFilter(Expressions.CreateFilter("Apelido", IListFilter.CompareType.Equals, formAlias))
        ' Only completed publishes count here; a pending record has no publish date and is
        ' skipped.
        listFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("DataPublicacao", IListFilter.CompareType.IsNotNull, Nothing)))

        ' Sorting on Version lets the first item be the newest version. The result is Nothing
        ' when the alias has never completed a publish.
        Return DBContext.ListItems(Of Objects.PublishedForm)(
                                  Sort.CreateSortList("Version", False),
                                  listFilter).FirstOrDefault
    End Function

    ''' <summary>
    ''' Gets the published form with sources of the specified version.
    ''' </summary>
    ''' <param name="formAlias">The form alias.</param>
    ''' <param name="formVersion">The form version.</param>
    Public Shared Function GetPublished(ByVal formAlias As String, formVersion As Integer) As Objects.PublishedForm
        ' Defining the filter to obtain the publishing of the version
        Dim listFilter = Filter.CreateFilter(Expressions.CreateFilter("Apelido", IListFilter.CompareType.Equals, formAlias))
        listFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("DataPublicacao", IListFilter.CompareType.IsNotNull, Nothing)))
        listFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Version", IListFilter.CompareType.Equals, formVersion)))

        Return DBContext.ListItems(Of Objects.PublishedForm)(
                                  Nothing,
                                  listFilter).FirstOrDefault
    End Function

#End Region

End Class

''' <summary>
''' Class used for managing the publication providers.
''' </summary>
Public Class PublishProviders

#Region "  Shared Members  "

    ''' <summary>
    ''' Composition runs once, when the class is first used. If the constructor throws, the
    ''' shared initializer fails, and later uses of this class raise TypeInitializationException
    ''' for the rest of the application domain.
    ''' </summary>
    Private Shared allProviders As AttPublishProviders = New AttPublishProviders

#End Region

#Region "  Shared Methods  "

    ''' <summary>
    ''' Gets the publish providers.
    ''' </summary>
    Public Shared Function GetProviders() As FormPublishProvider()
        ' Callers get Nothing, not an empty array, when no provider was found.
        If allProviders IsNot Nothing AndAlso allProviders.Providers IsNot Nothing AndAlso allProviders.Providers.Any() Then
            Return allProviders.Providers
        Else
            Return Nothing
        End If
    End Function

#End Region

#Region "  Internal Classes  "

    ''' <summary>
    ''' Class used to manage the publish providers using the MEF libraries
    ''' </summary>
    Public NotInheritable Class AttPublishProviders

#Region "  Private Members  "

        ''' <summary>
        ''' The available publish providers.
        ''' </summary>
        Private _Providers() As FormPublishProvider

#End Region

#Region "  Properties  "

        ''' <summary>
        ''' Gets the available form publish providers.
        ''' </summary>
        ''' <value>
        ''' The providers.
        ''' </value>
        <ImportMany()>
        Public Property Providers() As FormPublishProvider()
            Get
                Return _Providers
            End Get
            Set(ByVal value() As FormPublishProvider)

                _Providers = value
            End Set
        End Property

#End Region

#Region "  Constructor  "

        ''' <summary>
        ''' Initializes a new instance of the <see cref="AttPublishProviders" /> class.
        ''' </summary>
        ''' <exception cref="System.Exception">Composition source error</exception>
        Public Sub New()
            Try
                ' An aggregate catalog that combines multiple catalogs.
                Using catalog As New AggregateCatalog()
                    ' Plug-ins are searched for only in the folder of the assembly that
                    ' defines FormPublishProvider. EscapedCodeBase is turned into a Uri so
                    ' that LocalPath yields a file path with escaped characters decoded.
                    Dim dirName As String = Path.GetDirectoryName(New Uri(GetType(FormPublishProvider).Assembly.EscapedCodeBase).LocalPath)
                    catalog.Catalogs.Add(DrataVia.Library.MEFHelper.BinCatalog(dirName))
                    ' The container fills the ImportMany property with every
                    ' FormPublishProvider export found in that folder.
                    Dim container As New CompositionContainer(catalog)
                    'Fill the imports of this object
                    container.ComposeParts(Me)
                End Using
            Catch ex As ReflectionTypeLoadException
                ' The failing types and the loader exceptions are gathered into one message.
                ' Exceptions other than ReflectionTypeLoadException propagate unchanged.
                Dim errorBuffer As New StringBuilder()
                errorBuffer.AppendLine()
                errorBuffer.AppendLine("Error caught when loading the library information.")
                errorBuffer.AppendLine("Error details --->")
                For Each t As Type In ex.Types
                    ' Types that failed to load appear as Nothing in ex.Types and are skipped.
                    If t IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(t.ToString) Then
                        errorBuffer.AppendLine($"Type Info : {t.ToString}")
                    End If
                Next
                For Each e As Exception In ex.LoaderExceptions
                    If e IsNot Nothing AndAlso
                       Not String.IsNullOrWhiteSpace(e.Message) Then
                        errorBuffer.AppendLine($"Exception message : {e.Message}")
                        errorBuffer.AppendLine($"Exception details : {e.ToString()}")
                    End If
                Next
                errorBuffer.AppendLine("--- End of  details ---")
                Throw New Exception(errorBuffer.ToString())
            End Try
        End Sub

#End Region

    End Class

#End Region

End Class
