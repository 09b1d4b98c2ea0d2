Imports DrataVia.ValdaRex.Controls
Imports DrataVia.ValdaRex.ValueObjects.Modules
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.ValdaRex.BaseModules.Management

Imports Telerik.Web.UI
Imports DrataVia.ValdaRex.UI

''' <summary>
''' Common base for portal module user controls. It supplies defaults for install metadata, settings
''' metadata, content export hooks and the license check.
''' </summary>
Public MustInherit Class BaseModulesFactory
    Inherits System.Web.UI.UserControl
    Implements DrataVia.ValdaRex.ValueObjects.Modules.IAutoInstall,
    DrataVia.ValdaRex.ValueObjects.Modules.IPortalModule,
    DrataVia.ValdaRex.ValueObjects.Modules.IExportable,
    DrataVia.ValdaRex.ValueObjects.Modules.ILicensedModule

    Protected Sub New()

    End Sub
    Public ReadOnly Property Category As String Implements IAutoInstall.Category
        Get
            ' Every module built on this class is installed under this one category.
            Return "Basic Modules"
        End Get
    End Property
    Public MustOverride ReadOnly Property ModuleName As String Implements IAutoInstall.ModuleName
    Public MustOverride ReadOnly Property ModuleGUID As String Implements IAutoInstall.ModuleGUID
    Public Overridable ReadOnly Property Interactive As Boolean Implements IAutoInstall.Interactive
        Get
            Return False
        End Get
    End Property
    Public Overridable ReadOnly Property LocalOnly As Boolean Implements IAutoInstall.LocalOnly
        Get
            Return False
        End Get
    End Property
    Public Overridable ReadOnly Property ModuleOwner As String Implements IAutoInstall.ModuleOwner
        Get
            ' Fixed owner id shared by all modules unless a subclass overrides it.
            Return "8ECC73F0-6953-4eba-88C2-C58672900DC8"
        End Get
    End Property
    ''' <summary>
    ''' An empty page and zero sizes mean the module has no configuration page.
    ''' </summary>
    Public Overridable ReadOnly Property ConfigPage As String Implements IPortalModule.ConfigPage
        Get
            Return String.Empty
        End Get
    End Property
    Public Overridable ReadOnly Property ConfigPageHeight As Integer Implements IPortalModule.ConfigPageHeight
        Get
            Return 0
        End Get
    End Property
    Public Overridable ReadOnly Property ConfigPageWidth As Integer Implements IPortalModule.ConfigPageWidth
        Get
            Return 0
        End Get
    End Property
    Public Overridable ReadOnly Property EditText As String Implements IPortalModule.EditText
        Get
            Return String.Empty
        End Get
    End Property

    Public Overridable Function GetText(ByVal NameKey As String) As String Implements IPortalModule.GetText
        ' When the glossary has no text for the key, the key itself is shown, so a missing entry
        ' is still visible rather than blank.
        Return IIf(Not String.IsNullOrEmpty(DrataVia.ValdaRex.BaseModules.Management.MngGlossary.GetText(NameKey)), DrataVia.ValdaRex.BaseModules.Management.MngGlossary.GetText(NameKey), NameKey)
    End Function

    Public Overridable ReadOnly Property MetadataCollection As List(Of Metadata) Implements IPortalModule.MetadataCollection
        Get
            'Implement on all inheriting classes and override this property. If not, no metadata will be editable
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property HideMetadataEditor As Boolean Implements IPortalModule.HideMetadataEditor
        Get
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Metodo para carregar propriedades/metadados (com valor default e input type select) 
    ''' </summary>
    Public Sub AddMetaData(ByRef MetaList As List(Of Metadata), ByVal Type As Metadata.InputTypes, ByVal PropertyName As String, ByVal DefaultValue As Object)
        ' The title is the raw property name and no validation is set. MetaList must already exist
        ' because the sub only adds to it.
        Dim myMetadata As New Metadata
        myMetadata.DefaultValue = DefaultValue
        myMetadata.InputType = Type
        myMetadata.PropertyName = PropertyName
        myMetadata.PropertyTitle = PropertyName
        myMetadata.Validation = ""
        MetaList.Add(myMetadata)
    End Sub

    ''' <summary>
    ''' Current values for metadata.
    ''' </summary>
    ''' <remarks>To show the current values it must be overrided</remarks>
    Public Property MetaValues As Hashtable Implements IPortalModule.MetaValues
        Get
            ' Kept in ViewState, so the table survives postbacks and must hold serializable
            ' values. It is Nothing until a value is assigned.
            Return ViewState.Item("MetaValues")
        End Get
        Set(ByVal value As Hashtable)
            ViewState.Add("MetaValues", value)
        End Set
    End Property

    Public Function GetMetaValue(ByVal PropertyID As String) As Object
        ' A missing table, a missing key or a stored Nothing all fall back to the metadata
        ' default.
        If MetaValues Is Nothing Then Return GetDefaultValue(PropertyID)
        If MetaValues.Item(PropertyID) Is Nothing Then Return GetDefaultValue(PropertyID)

        Return MetaValues.Item(PropertyID)
    End Function

    Private Function GetDefaultValue(ByVal PropertyId As String) As Object
        ' This needs MetadataCollection to be overridden with a non-Nothing list, or it throws.
        ' With duplicate names, the first match wins.
        For myCount As Int16 = 0 To (MetadataCollection.Count - 1)
            If MetadataCollection(myCount).PropertyName = PropertyId Then
                Return MetadataCollection(myCount).DefaultValue
            End If
        Next
        ' An unknown property yields Nothing.
        Return Nothing
    End Function
    ''' <summary>
    ''' Makes the control's parent container visible (only working with a few containers - Container user control, Panel web control and RadPanelBar telerik control)
    ''' </summary>
    Public Sub ShowMe()
        ' Walks up the control tree from the parent and shows the first matching ancestor. That
        ' reveals the whole container, not just this control.
        Dim myObjectInstance As Object = Parent
        Dim myEnd As Boolean = False
        Dim myCounter As Int16 = 1
        Do While Not myEnd
            ' BaseType is compared, not the type itself, so a class that derives from a container
            ' type matches. Matching the name alone accepts any base class called Container in any
            ' namespace.
            If myObjectInstance.GetType().BaseType.Name.ToLower = "container" Then
                myObjectInstance.Visible = True
                Exit Sub
            End If
            If CStr(myObjectInstance.GetType().BaseType.ToString) = "DrataVia.ValdaRex.Controls.Container" Then
                myObjectInstance.Visible = True
                Exit Sub
            End If
            If CStr(myObjectInstance.GetType().BaseType.ToString) = "DrataVia.ValdaRex.UI.PanelBar" Then
                myObjectInstance.Visible = True
                Exit Sub
            End If
            myObjectInstance = myObjectInstance.Parent
            myCounter += 1
            ' The walk stops when no ancestor is left, leaving visibility unchanged.
            If myObjectInstance Is Nothing Then myEnd = True
            If myCounter = 10 Then myEnd = True
        Loop

    End Sub
    ''' <summary>
    ''' Makes the control's parent container invisible (only working with a few containers - Container user control, Panel web control and RadPanelBar telerik control)
    ''' </summary>
    Public Sub HideMe()
        ' Mirror of ShowMe. It hides the first matching ancestor, and with it every control inside
        ' that container.
        Dim myObjectInstance As Object = Parent
        Dim myEnd As Boolean = False
        Dim myCounter As Int16 = 1
        Do While Not myEnd
            If myObjectInstance.GetType().BaseType.Name.ToLower = "container" Then
                myObjectInstance.Visible = False
                Exit Sub
            End If
            If CStr(myObjectInstance.GetType().BaseType.ToString) = "DrataVia.ValdaRex.Controls.Container" Then
                myObjectInstance.Visible = False
                Exit Sub
            End If
            If CStr(myObjectInstance.GetType().BaseType.ToString) = "DrataVia.ValdaRex.UI.PanelBar" Then
                myObjectInstance.Visible = False
                Exit Sub
            End If
            myObjectInstance = myObjectInstance.Parent
            myCounter += 1
            ' The walk stops when no ancestor is left, leaving visibility unchanged.
            If myObjectInstance Is Nothing Then myEnd = True
            If myCounter = 10 Then myEnd = True
        Loop

    End Sub
    ''' <summary>
    '''Deletes all data related to a specific ModuleId
    ''' </summary>
    ''' <param name="ContentId">ID of content to be deleted</param>
    ''' <returns>False if something goes wrong</returns>
    Public Overridable Function DeleteContent(ContentId As Integer) As Boolean Implements IPortalModule.DeleteContent
        ' By default the export hooks report success and do nothing. Modules with their own data
        ' override them.
        Return True
    End Function
    ''' <summary>
    ''' Duplicates a content
    ''' </summary>
    ''' <param name="BaseContentId">Base Content ID</param>
    ''' <param name="NewContentId">New Content Id</param>
    ''' <returns>False if something goes wrong</returns>
    Public Overridable Function DuplicateContent(BaseContentId As Integer, NewContentId As Integer) As Boolean Implements IPortalModule.DuplicateContent
        Return True
    End Function
    ''' <summary>
    ''' Exports a content to a string to be saved on Package
    ''' </summary>
    ''' <returns>String with exported content</returns>
    Public Overridable Function ExportContent(ContentId As Integer) As String Implements IExportable.ExportContent
        Return ""
    End Function
    ''' <summary>
    ''' Dependencies (files and directories) to be Copied or Deleted with the content
    ''' </summary>
    ''' <param name="ContentId">Content ID</param>
    ''' <returns>Arraylist with dependencies</returns>
    Public Overridable Function GetDependencies(ContentId As Integer) As ArrayList Implements IExportable.GetDependencies
        ' Nothing means no files or directories depend on the content.
        Return Nothing
    End Function
    ''' <summary>
    ''' Imports a content from a string saved from Package
    ''' </summary>
    ''' <param name="ContentId">New Content Id</param>
    ''' <param name="ContentConfig">String config saved on Package</param>
    ''' <returns>False if something goes wrong</returns>
    Public Overridable Function ImportContent(ContentId As Integer, ContentConfig As String) As Boolean Implements IExportable.ImportContent
        Return True
    End Function

    Public Overridable Function LicenseOK() As Boolean Implements ILicensedModule.LicenseOK

        ' A blank GUID means the module needs no license.
        If String.IsNullOrWhiteSpace(ModuleGUID) Then Return True

        ' The GUID is trimmed so surrounding spaces do not cause a failed lookup.
        Return SELVILOR.License.Manager.IsFeatureLicensed(ModuleGUID.Trim)

    End Function


End Class
