' Abstract user-control base that gives default implementations of the install, portal-module and
' export contracts, so a subclass has to supply only its GUID, name and interactive flag.
' Configuration values are read through GetMetaValue. It first looks in the MetaValues table kept
' in ViewState, then falls back to the DefaultValue of the matching entry in MetadataCollection.
' AddMetaData helps a subclass build that collection. HideMe walks up the parent chain to hide the
' enclosing container or panel, and the content hooks default to doing nothing and reporting
' success or an empty result.
Imports System.Web.UI
Imports DrataVia.ValdaRex.ValueObjects.Modules

Public MustInherit Class ModulesFactory
    Inherits UserControl
    Implements IAutoInstall
    Implements IPortalModule
    Implements IExportable

#Region " Implemented Properties "

    Public MustOverride ReadOnly Property ModuleGUID As String Implements IAutoInstall.ModuleGUID

    Public MustOverride ReadOnly Property ModuleName As String Implements IAutoInstall.ModuleName

    Public MustOverride ReadOnly Property Interactive As Boolean Implements IAutoInstall.Interactive

    Public Overridable ReadOnly Property Category() As String Implements IAutoInstall.Category
        Get
            Return "Custom"
        End Get
    End Property

    Public Overridable ReadOnly Property ModuleOwner() As String Implements IAutoInstall.ModuleOwner
        Get
            Return "B2F44F3D-4BCE-47A7-BB19-845DDFFCB168"
        End Get
    End Property

    Public Overridable ReadOnly Property LocalOnly() As Boolean Implements IAutoInstall.LocalOnly
        Get
            Return False
        End Get
    End Property

    Public Overridable ReadOnly Property ConfigPage() As String Implements IPortalModule.ConfigPage
        Get
            Return String.Empty
        End Get
    End Property

    Public Overridable ReadOnly Property EditText() As String Implements IPortalModule.EditText
        Get
            Return String.Empty
        End Get
    End Property

    Public Overridable Function GetText(ByVal NameKey As String) As String Implements IPortalModule.GetText
        ' The key itself is returned, so without an override the raw key is shown as the text.
        Return NameKey
    End Function

    Public Overridable ReadOnly Property MetadataCollection() As System.Collections.Generic.List(Of ValueObjects.Modules.Metadata) Implements ValueObjects.Modules.IPortalModule.MetadataCollection
        Get
            ' With Nothing here, GetDefaultValue yields Nothing for every property until a
            ' subclass supplies its metadata list.
            Return Nothing
        End Get
    End Property

    Public Overridable ReadOnly Property HideMetadataEditor() As Boolean Implements IPortalModule.HideMetadataEditor
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Add metadata information to set
    ''' </summary>
    Public Sub AddMetaData(ByRef MetaList As List(Of Metadata), ByVal Type As Metadata.InputTypes, ByVal PropertyTitle As String, ByVal PropertyName As String, ByVal DefaultValue As Object)
        ' The caller's list must already exist, since Add on Nothing throws; each row gets an
        ' empty Validation string.
        Dim row As New Metadata
        row.DefaultValue = DefaultValue
        row.InputType = Type
        row.PropertyName = PropertyName
        row.PropertyTitle = PropertyTitle
        row.Validation = ""
        MetaList.Add(row)
    End Sub

    Public Property MetaValues() As Hashtable Implements IPortalModule.MetaValues
        Get
            ' Kept in ViewState so the table survives postbacks; it is Nothing until the setter
            ' has run.
            Return ViewState("MetaValues")
        End Get
        Set(ByVal value As Hashtable)
            ViewState.Add("MetaValues", value)
        End Set
    End Property

    Public ReadOnly Property ConfigPageHeight() As Integer Implements IPortalModule.ConfigPageHeight
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property ConfigPageWidth() As Integer Implements IPortalModule.ConfigPageWidth
        Get
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Lookup order is the stored value first, then the metadata default. Example: if MetaValues
    ''' lacks "Title", the Hashtable indexer returns Nothing and the default is used. A stored empty
    ''' string is not Nothing, so it is returned as is.
    ''' </summary>
    Public Function GetMetaValue(ByVal PropertyID As String) As Object

        If MetaValues Is Nothing Then
            Return GetDefaultValue(PropertyID)
        ElseIf MetaValues(PropertyID) Is Nothing Then
            Return GetDefaultValue(PropertyID)
        Else
            Return MetaValues(PropertyID)
        End If

    End Function

    Private Function GetDefaultValue(ByVal PropertyId As String) As Object

        ' MetadataCollection is read on every access, so an override that builds a new list per
        ' call is rebuilt each time through this loop.
        If MetadataCollection Is Nothing Then
            Return Nothing
        Else
            For i As Int16 = 0 To MetadataCollection.Count - 1
                ' A linear scan in which the first entry with a matching PropertyName wins, so a
                ' duplicate name later in the list is never reached.
                If MetadataCollection(i).PropertyName = PropertyId Then
                    Return MetadataCollection(i).DefaultValue
                End If
            Next
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' The parent chain is searched upward from the direct parent, and the first ancestor whose
    ''' base type matches one of the three names is hidden. If the top of the chain is reached,
    ''' nothing is hidden.
    ''' </summary>
    Public Sub HideMe()
        Dim Control As Object = Me.Parent
        Dim ModuleFound As Boolean = False
        Dim loopSafety As Short = 1
        While ModuleFound = False
            ' BaseType is tested rather than the ancestor's own type, so a match happens when the
            ' ancestor's class derives directly from Container or PanelBar.
            If Control.GetType.BaseType.Name.ToLower = "container" Then
                Control.Visible = False
                Exit Sub
            End If
            If Control.GetType.BaseType.ToString = "DrataVia.ValdaRex.Controls.Container" Then
                Control.Visible = False
                Exit Sub
            End If
            If Control.GetType.BaseType.ToString = "DrataVia.ValdaRex.UI.PanelBar" Then
                Control.Visible = False
                Exit Sub
            End If
            Control = Control.Parent
            If Control Is Nothing Then Exit Sub
            'Esto no debería ocurrir nunca, pero si codigo es extraño por missUse de desarrollos
            If loopSafety = 10 Then Exit Sub
        End While
    End Sub

#End Region

#Region " Methods "

    'Delete content info and settings
    Public Overridable Function DeleteContent(ByVal ContentId As Integer) As Boolean Implements IPortalModule.DeleteContent
        ' Reports success without doing anything; override when the module keeps its own data per
        ' content.
        Return True
    End Function

    'Duplicate dynamic data
    Public Overridable Function DuplicateContent(ByVal BaseContentId As Integer, ByVal NewContentId As Integer) As Boolean Implements IPortalModule.DuplicateContent
        Return True
    End Function

    'Export content. Not save in data base
    Public Overridable Function ExportContent(ByVal ContentId As Integer) As String Implements IExportable.ExportContent
        ' An empty string is the export payload for modules with nothing of their own to export.
        Return ""
    End Function

    Public Overridable Function GetDependencies(ContentId As Integer) As ArrayList Implements IExportable.GetDependencies
        ' Nothing rather than an empty list, so callers must handle a missing result.
        Return Nothing
    End Function

    'Import content. Not save in data base
    Public Overridable Function ImportContent(ByVal ContentId As Integer, ByVal ContentConfig As String) As Boolean Implements IExportable.ImportContent
        Return True
    End Function

#End Region

End Class
