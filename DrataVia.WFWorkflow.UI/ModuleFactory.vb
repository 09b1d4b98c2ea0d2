Imports DrataVia.ValdaRex.ValueObjects.Modules

''' <summary>
''' Common base for the workflow portal modules (work area, analytics, panels, lists). It supplies
''' the install metadata, the settings metadata, the content export hooks and the license check;
''' the texts come from the workflow glossary.
''' </summary>
Public MustInherit Class ModuleFactory
    Inherits System.Web.UI.UserControl
    Implements IAutoInstall, IPortalModule, IExportable, ILicensedModule

    Public MustOverride ReadOnly Property ModuleGUID As String Implements IAutoInstall.ModuleGUID
    Public MustOverride ReadOnly Property ModuleName As String Implements IAutoInstall.ModuleName

    Public Overridable ReadOnly Property Category As String Implements IAutoInstall.Category
        Get
            ' Every workflow module is installed under this one category.
            Return "Workflow"
        End Get
    End Property
    ''' <summary>
    ''' The workflow modules show each user's own items and post back, and outside the page view (a publication)
    ''' they show their heading only: a published page loads them live (Repository's DynamicLoader).
    ''' </summary>
    Public Overridable ReadOnly Property Interactive As Boolean Implements IAutoInstall.Interactive
        Get
            Return True
        End Get
    End Property
    Public Overridable ReadOnly Property LocalOnly As Boolean Implements IAutoInstall.LocalOnly
        Get
            Return False
        End Get
    End Property
    Public Overridable ReadOnly Property ModuleOwner As String Implements IAutoInstall.ModuleOwner
        Get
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
    Public Overridable ReadOnly Property HideMetadataEditor As Boolean Implements IPortalModule.HideMetadataEditor
        Get
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Nothing means no metadata, and every GetMetaValue default is then Nothing.
    ''' </summary>
    Public Overridable ReadOnly Property MetadataCollection As List(Of Metadata) Implements IPortalModule.MetadataCollection
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' When the workflow glossary has no text for the key, the key itself is shown.
    ''' </summary>
    Public Overridable Function GetText(ByVal NameKey As String) As String Implements IPortalModule.GetText
        Dim text As String = DrataVia.WFWorkflow.Services.MngGlossary.GetText(NameKey)
        Return If(String.IsNullOrEmpty(text), NameKey, text)
    End Function

    ''' <summary>
    ''' Adds one setting to the module's metadata list; MetaList must already exist.
    ''' </summary>
    Public Sub AddMetaData(ByRef MetaList As List(Of Metadata), ByVal Type As Metadata.InputTypes, ByVal PropertyTitle As String, ByVal PropertyName As String, ByVal DefaultValue As Object)
        Dim row As New Metadata
        row.DefaultValue = DefaultValue
        row.InputType = Type
        row.PropertyName = PropertyName
        row.PropertyTitle = PropertyTitle
        row.Validation = ""
        MetaList.Add(row)
    End Sub

    ''' <summary>
    ''' Current values for metadata, kept in ViewState.
    ''' </summary>
    Public Property MetaValues As Hashtable Implements IPortalModule.MetaValues
        Get
            Return ViewState.Item("MetaValues")
        End Get
        Set(ByVal value As Hashtable)
            ViewState.Add("MetaValues", value)
        End Set
    End Property

    ''' <summary>
    ''' A missing table, a missing key or a stored Nothing all fall back to the metadata default.
    ''' </summary>
    Public Function GetMetaValue(ByVal PropertyID As String) As Object
        If MetaValues Is Nothing OrElse MetaValues.Item(PropertyID) Is Nothing Then
            If MetadataCollection Is Nothing Then Return Nothing
            For Each meta As Metadata In MetadataCollection
                If meta.PropertyName = PropertyID Then Return meta.DefaultValue
            Next
            Return Nothing
        End If
        Return MetaValues.Item(PropertyID)
    End Function

    ''' <summary>
    ''' Black or white, whichever reads better on the given background colour.
    ''' </summary>
    Public Function GetContrastColor(htmlColor As String) As String
        Dim c As System.Drawing.Color = System.Drawing.ColorTranslator.FromHtml(htmlColor)
        Dim luminance = 1 - (0.299 * c.R + 0.587 * c.G + 0.114 * c.B) / 255
        Dim level As Integer = If(luminance < 0.5, 0, 255)
        Return System.Drawing.ColorTranslator.ToHtml(System.Drawing.Color.FromArgb(level, level, level))
    End Function

    ''' <summary>
    ''' Hides the control's parent container (only the Container user control and the PanelBar).
    ''' </summary>
    Public Sub HideMe()
        Dim container As Control = Parent
        Do While container IsNot Nothing
            Dim baseType As Type = container.GetType().BaseType
            If baseType IsNot Nothing AndAlso (baseType.Name.ToLower = "container" OrElse baseType.FullName = "DrataVia.ValdaRex.UI.PanelBar") Then
                container.Visible = False
                Exit Sub
            End If
            container = container.Parent
        Loop
    End Sub

    Public Overridable Function DeleteContent(ContentId As Integer) As Boolean Implements IPortalModule.DeleteContent
        Return True
    End Function
    Public Overridable Function DuplicateContent(BaseContentId As Integer, NewContentId As Integer) As Boolean Implements IPortalModule.DuplicateContent
        Return True
    End Function
    Public Overridable Function ExportContent(ContentId As Integer) As String Implements IExportable.ExportContent
        Return ""
    End Function
    Public Overridable Function GetDependencies(ContentId As Integer) As ArrayList Implements IExportable.GetDependencies
        Return Nothing
    End Function
    Public Overridable Function ImportContent(ContentId As Integer, ContentConfig As String) As Boolean Implements IExportable.ImportContent
        Return True
    End Function

    Public Overridable Function LicenseOK() As Boolean Implements ILicensedModule.LicenseOK
        ' A blank GUID means the module needs no license.
        If String.IsNullOrWhiteSpace(ModuleGUID) Then Return True
        Return SELVILOR.License.Manager.IsFeatureLicensed(ModuleGUID.Trim)
    End Function

End Class
