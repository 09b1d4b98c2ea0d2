' A panel that joins the observer protocol but takes no data: both Update overloads and Refresh do
' nothing, and GetControlValue returns Nothing. Its work happens on the first, non-postback load.
' It finds the form's XML configuration, first from the per-request HttpContext.Items cache and
' then from a FormsControl named "FormsControl1" in the enclosing form, storing the latter back in
' the cache. It hides itself through a style when configured to. It then lets ControlPermission
' disable or hide it, and setting Enabled pushes the same value down to its direct child
' observers.
Option Strict On
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI
Imports System.Xml
Imports DrataVia.Library.Objects

<ToolboxData("<{0}:div runat=""server""></{0}:div>"),
DefaultProperty("Text")>
Public Class DIV
    Inherits System.Web.UI.WebControls.Panel
    Implements IObserver

#Region "-- Attributes Declaration --"

    Private strDataSourceProperty As String
    Private strPermission As String
    ''' <summary>
    ''' Stays Nothing until the load handler finds a configuration; if neither source supplies one,
    ''' the visibility check is skipped.
    ''' </summary>
    Private _objXmlConfig As XmlDocument

#End Region

#Region "-- Properties --"

    <Category("Permission"),
    NotifyParentProperty(True),
    Bindable(True)>
    Public Property Permission() As String
        Get
            Return strPermission
        End Get
        Set(ByVal Value As String)
            strPermission = Value
        End Set
    End Property

    Public Property DataSourceProperty() As String Implements IObserver.DataSourceProperty
        Get
            Return Me.strDataSourceProperty
        End Get
        Set(ByVal Value As String)
            Me.strDataSourceProperty = Value
        End Set
    End Property

    Private Property objXmlConfig As XmlDocument
        Get
            Return _objXmlConfig
        End Get
        Set(ByVal value As XmlDocument)
            _objXmlConfig = value
        End Set
    End Property

#End Region

#Region "-- Public methods --"

    Public Sub Update(ByVal Value As Object) _
        Implements IObserver.Update

        'Do Nothing

    End Sub

    Public Sub Update(ByVal Value As Object, ByVal isValueFromDB As Boolean) _
        Implements IObserver.Update

        ' Ignores the database flag and forwards to the single-argument overload, so both
        ' overloads leave the panel unchanged.
        Update(Value)

    End Sub

    Public Function GetControlValue() As Object _
        Implements IObserver.GetControlValue

        Return Nothing

    End Function

    Public Property IsLinkableRefresh As Boolean Implements IObserver.IsLinkableRefresh

    Public Sub Refresh(Optional ByVal dependenciesOnly As Boolean = False) Implements IObserver.Refresh

        'Do Nothing

    End Sub

#End Region

#Region "-- Private methods --"

    Public Overrides Property Enabled() As Boolean _
        Implements IObserver.Enabled
        Get
            Return MyBase.Enabled
        End Get
        Set(ByVal value As Boolean)
            MyBase.Enabled = value
            ' Only direct children are visited, but a nested DIV is itself an IObserver and its
            ' own setter carries the value one level further.
            For Each objeto As Control In Controls
                If TypeOf objeto Is IObserver Then
                    DirectCast(objeto, IObserver).Enabled = value
                End If
            Next
        End Set
    End Property

    Private Sub DIV_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' Runs only on the first request; on postbacks the style attribute, Enabled and Visible
        ' are not recomputed here.
        If Not Page.IsPostBack Then

            Dim sConfig As String = String.Empty
            If objXmlConfig Is Nothing Then
                ' Reuses a configuration that an earlier control already stored for this request,
                ' which avoids searching the control tree again.
                sConfig = CType(HttpContext.Current.Items("AlvitixXmlConfig"), String)
                If Not String.IsNullOrWhiteSpace(sConfig) Then
                    objXmlConfig = New XmlDocument
                    objXmlConfig.LoadXml(sConfig)
                End If
            End If
            If objXmlConfig Is Nothing Then
                Dim oForms As FormsControl = FindChildObject(Of FormsControl)(FindParentObject(Of HtmlControls.HtmlForm)(Me, String.Empty), "FormsControl1")
                If oForms IsNot Nothing Then
                    objXmlConfig = New XmlDocument
                    objXmlConfig.LoadXml(oForms.XmlConfig)
                    ' Caches the raw XML so later DIVs in the same request take the cheaper
                    ' lookup.
                    HttpContext.Current.Items.Add("AlvitixXmlConfig", oForms.XmlConfig)
                End If
            End If

            Dim xVisible As XmlNode = Nothing
            If objXmlConfig IsNot Nothing Then
                ' For a panel with ID "divA" the query is "//Objetos/divA/DefaultVisibility",
                ' which matches that node at any depth.
                xVisible = objXmlConfig.SelectSingleNode("//Objetos/" & Me.ID & "/DefaultVisibility")
            End If
            If xVisible IsNot Nothing Then
                ' The comparison ignores case, so "false" or "False" both hide the panel. It is
                ' hidden with CSS, so it still renders, unlike setting Visible.
                If xVisible.InnerXml.ToUpper = "FALSE" Then
                    Attributes.Add("style", "display:none")
                End If
            End If

            If Me.Enabled Then
                Dim boHabilita As Boolean = ControlPermission.EnableVerify(Me)
                If Not boHabilita Then
                    ' Permission can only turn the panel off, and the Enabled setter then disables
                    ' its child observers too.
                    Me.Enabled = boHabilita
                End If
            End If

            If Me.Visible Then
                ' Checked only while visible, so permission never shows a panel that is already
                ' hidden.
                Me.Visible = ControlPermission.AccessVerify(Me)
            End If

        End If

    End Sub

#End Region

End Class
