' Lets an admin create or edit an area that belongs to a portal. On first load it decrypts the
' portal and area ids from the query string into view state. Setting the area id fills the form
' from the stored area straight away. The menu and template lists are filled only while empty, so
' an earlier fill during restore is kept. On OK, an area id of zero creates an area; any other id
' reloads, changes and updates that area, and a startup script reports the result.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.ValdaRex.PortalCore
Imports DrataVia.Monitoring
Imports DrataVia
Imports DrataVia.Globalization


Public Class AreaEdit
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Kept in view state so it survives postbacks; reads 0 when never set. Setting it also makes
    ''' the portal the owner for grpadmin and shows the portal name.
    ''' </summary>
    Private Property PortalID() As Integer
        Get
            If ViewState("PortalID") Is Nothing Then
                Return 0
            Else
                Return CInt(ViewState("PortalID"))
            End If
        End Get
        Set(ByVal Value As Integer)
            ViewState.Add("PortalID", Value)
            Me.grpadmin.Owner = Value
            ' Me.PortalID reads back the value just stored in view state.
            Dim vPortal As ValueObjects.Portal = Management.Portal.GetInfo(Me.PortalID)
            lblportal.Text = vPortal.Name
        End Set
    End Property
    ''' <summary>
    ''' Zero means a new area, and btnok_Click branches on it. Assigning a value reloads the form
    ''' through RestoreValues.
    ''' </summary>
    Private Property AreaId() As Integer
        Get
            If ViewState("AreaId") Is Nothing Then
                Return 0
            Else
                Return CInt(ViewState("AreaId"))
            End If
        End Get
        Set(ByVal Value As Integer)
            ViewState.Add("AreaId", Value)
            Call Me.RestoreValues()
        End Set
    End Property

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Runs on every request, postbacks included, before anything else.
        PortalCore.Security.User.CheckAdminItemAccess("/WFAdmin/Registration/Areas.aspx")
        If Not IsPostBack Then
            If Not String.IsNullOrEmpty(Request("portalid")) Then Me.PortalID = Library.Encryption.DecNumber(Request("portalid"))
            ' This must come after the portal id. RestoreValues fills the menu list filtered by
            ' PortalID, and LoadCombo never refills a non-empty list, so menus bound while the
            ' portal is still 0 would stay.
            If Not String.IsNullOrEmpty(Request("id")) Then Me.AreaId = Library.Encryption.DecNumber(Request("id"))
            TrataRegionalization()
            LoadCombo()
            LoadPageTemplates()
        End If
        ' Page.Title is not kept across postbacks, so it is set on every request.
        Page.Title = String.Format(Glossary.GetText("edition"), Glossary.GetText("area").ToLower())
    End Sub

    Private Sub LoadPageTemplates()
        ' It may already have been filled by RestoreValues before Page_Load calls it, so the count
        ' check stops a second fill.
        If Me.lstpagetemplates IsNot Nothing AndAlso Me.lstpagetemplates.Items.Count <= 0 Then
            For Each pageTemplate As String In Management.Settings.ListPageTemplates()
                lstpagetemplates.Items.Add(pageTemplate)
            Next
            ' The empty value stands for no template; RestoreValues maps a Nothing TemplateFile to
            ' it.
            lstpagetemplates.Items.Insert(0, New ListItem("-Default-", String.Empty))
        End If
    End Sub

    Private Sub RestoreValues()
        LoadCombo()
        Dim obj As ValueObjects.Area = Management.Area.GetInfo(Me.AreaId)
        If obj IsNot Nothing Then
            txtname.Text = obj.Name
            txtfolder.Text = obj.Folder
            If grpadmin.Items.FindByValue(obj.AdminId) IsNot Nothing Then
                grpadmin.ClearSelection()
                grpadmin.Items.FindByValue(obj.AdminId).Selected = True
            End If
            listaacesso.SelectedValues = obj.Readers
            Call LoadPageTemplates()
            ' A stored template that is not among the listed files is appended, so the selection
            ' below finds it. A Nothing template matches the empty default entry and adds nothing.
            If Me.lstpagetemplates.Items.FindByValue(If(obj.TemplateFile, String.Empty)) Is Nothing Then Me.lstpagetemplates.Items.Add(obj.TemplateFile)
            Me.lstpagetemplates.SelectedValue = If(obj.TemplateFile, String.Empty)
            If lstmenu.Items.FindByValue(obj.MenuId) IsNot Nothing Then
                lstmenu.ClearSelection()
                lstmenu.Items.FindByValue(obj.MenuId).Selected = True
            End If
            ' Disables the editable fields, but lstmenu stays enabled.
            If obj.SystemArea Then
                DesabilitaTela()
            End If
        End If
    End Sub
    Private Sub LoadCombo()
        ' Binds only once per page lifetime, even though both RestoreValues and Page_Load call it.
        If lstmenu.Items.Count <= 0 Then
            lstmenu.DataTextField = "MenuAlias"
            lstmenu.DataValueField = "Id"
            ' Lists menus whose Owner equals the current PortalID, sorted by MenuAlias.
            lstmenu.DataSource = DrataVia.Menu.Management.MenuConfig.List(DataMapper.Sort.CreateSortList("MenuAlias", True), DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("Owner", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.equals, Me.PortalID, True)), 0, 0, Nothing)
            lstmenu.DataBind()
            ' Inserted after DataBind so the prompt with value 0 sits above the bound menus.
            lstmenu.Items.Insert(0, New ListItem(Glossary.GetText("msgselect"), 0))
        End If
    End Sub

    Private Sub DesabilitaTela()
        Me.txtname.Enabled = False
        Me.txtfolder.Enabled = False
        Me.grpadmin.Enabled = False
        Me.listaacesso.Enabled = False
        Me.lstpagetemplates.Enabled = False
    End Sub

    Private Sub TrataRegionalization()

        lblmenu.Text = MngGlossary.GetText("menu")
        lblname.Text = Glossary.GetText("name")
        lblfolder.Text = Glossary.GetText("folder")
        lbladmin.Text = Glossary.GetText("administrator")
        lblreaders.Text = Glossary.GetText("groupsaccess")
        lblportaltitle.Text = Glossary.GetText("subportal")
        btnok.Text = Glossary.GetText("ok")
        btncancel.Value = Glossary.GetText("cancel")
        ' Cancel is handled in the browser by the page's CancelEdit script, without a postback.
        btncancel.Attributes.Add("onclick", "CancelEdit();")
        reqname.ErrorMessage = Glossary.GetText("required")
        Me.lbltemplate.Text = Glossary.GetText("template")
        valfolder.ErrorMessage = MngGlossary.GetText("errfolderformat")
    End Sub

    Protected Sub btnok_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnok.Click
        Dim obj As ValueObjects.Area
        Dim dup As Boolean = False
        If AreaId = 0 Then
            obj = New ValueObjects.Area()

            Dim p As ValueObjects.Portal = DrataVia.ValdaRex.Management.Portal.GetInfo(PortalID)

            With obj
                .AdminId = CInt(CType(Me.grpadmin.SelectedValue, Integer))
                .Folder = txtfolder.Text
                .Name = txtname.Text
                ' The alias is derived from the name just assigned, so Name must be set first.
                .Alias = DrataVia.Library.Text.ClearString(obj.Name)
                .Readers = listaacesso.SelectedValues
                .SystemArea = False
                .TemplateFile = Me.lstpagetemplates.SelectedValue
                .Portal = p
                .MenuId = CInt(lstmenu.SelectedValue)

            End With


            ' A nonzero result counts as success. dup is passed by reference, so on failure it
            ' tells a duplicate apart from other errors.
            If Management.Area.Create(obj, dup) <> 0 Then
                Page.ClientScript.RegisterStartupScript(Page.GetType(), "Close", "CloseAndRebind();", True)
            Else
                If dup Then
                    Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & MngGlossary.GetText("errduparea") & "');", True)
                Else
                    Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & String.Format(Glossary.GetText("errinsertm"), Glossary.GetText("area")) & "');", True)
                End If
            End If
        Else
            obj = Management.Area.GetInfo(AreaId)

            ' A different menu clears the page map cache and the page cache before the area is
            ' saved.
            If (obj.MenuId <> lstmenu.SelectedValue) Then
                Library.CacheManagement.ClearAllCache("PAGEMAP")
                Management.PortalPage.ClearPageCache()
            End If

            With obj

                .AdminId = CInt(CType(Me.grpadmin.SelectedValue, Integer))
                .Folder = txtfolder.Text
                .Name = txtname.Text
                .Readers = listaacesso.SelectedValues
                .TemplateFile = Me.lstpagetemplates.SelectedValue
                .MenuId = CInt(lstmenu.SelectedValue)
            End With


            ' Update returns a Boolean; on False, dup picks the duplicate message over the generic
            ' one.
            If Management.Area.Update(obj, dup) Then
                Page.ClientScript.RegisterStartupScript(Page.GetType(), "Close", "CloseAndRebind();", True)
            Else
                If dup Then
                    Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & MngGlossary.GetText("errduparea") & "');", True)
                Else
                    Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & String.Format(Glossary.GetText("errupdatem"), Glossary.GetText("area")) & "');", True)
                End If
            End If
        End If
    End Sub
End Class
