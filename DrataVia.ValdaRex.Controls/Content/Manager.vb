' Hosts the editable content area of a portal page. In edit mode it creates a Telerik docking
' manager and a modal edit window, emits the client JavaScript that the dock objects and toolbar
' buttons call, and turns the posted hidden-field values back into server actions. InitControls
' finds banner or form controls by ID, translates their captions, and shows, hides or wires each
' one for the current request action and user rights. Layout changes travel from the browser
' through the UPDATEDOCKACTION field to UpdateControls, which pushes each docked container's zone,
' order and size back to its loader. Publishing and approval embed hidden iframes whose follow-up
' requests reach LoadResult, which signals completion to a watcher script that PreRender does not
' touch. PreRender separately turns the per-date show/hide entries collected in HttpContext.Items
' into a filter dropdown script.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.Management.Settings
Imports DrataVia.ValdaRex.ValueObjects
Imports User = DrataVia.ValdaRex.PortalCore.Security.User
Imports Publish = DrataVia.ValdaRex.PortalCore.Publish
Imports WFGlossary = DrataVia.Globalization.Glossary
Imports PortalPage = DrataVia.ValdaRex.Management.PortalPage

Namespace Content

    ''' <summary>
    ''' Derives from PlaceHolder, so it renders no markup of its own. Everything it shows comes from
    ''' the child controls it adds: the docking manager, the window manager, a dynamically loaded
    ''' user control, and literal iframes and scripts.
    ''' </summary>
    Public Class Manager
        Inherits System.Web.UI.WebControls.PlaceHolder
        ''' <summary>
        ''' Created only in OnInit when Request.IsEditMode is true and otherwise left Nothing.
        ''' ZoneList, AddScripts, UpdateControls and btnInsert_Click all read it, so they depend on
        ''' edit mode having been set up during Init.
        ''' </summary>
        Private DockingManager As Telerik.WebControls.RadDockingManager


        ''' <summary>
        ''' When True, Manager_Load calls InitControls itself, and InitControls searches the whole
        ''' form instead of the control with ID WFPageBanner.
        ''' </summary>
        Public Property NoPageBanner As Boolean = False

        ''' <summary>
        ''' Virtual path of a user control, kept in ViewState so it survives postbacks.
        ''' btnPublish_Click sets it, and Manager_Load loads it again on every later request. This
        ''' keeps the control tree stable, so the control's posted values and events bind again.
        ''' </summary>
        Public Property LoadedControl() As String
            Get
                ' Returns Nothing when the path was never set, which Manager_Load checks before
                ' loading anything.
                Return ViewState("ManagerLoadedControl")
            End Get
            Set(ByVal value As String)
                ViewState.Add("ManagerLoadedControl", value)
            End Set
        End Property

        ''' <summary>
        ''' Builds a new list of zone server IDs, in DockingManager order, on every read. ConfigItem
        ''' reads it inside its loop, so each access walks the zones again.
        ''' </summary>
        Public ReadOnly Property ZoneList() As ArrayList
            Get
                Dim objReturn As New ArrayList
                For intCount As Int16 = 0 To DockingManager.DockingZones.Count - 1
                    objReturn.Add(DockingManager.DockingZones(intCount).ID)
                Next
                Return objReturn
            End Get
        End Property

        ''' <summary>
        ''' Edit-mode controls are created here so they join the control tree before view state and
        ''' posted data are loaded for this request.
        ''' </summary>
        Protected Overrides Sub OnInit(ByVal e As System.EventArgs)
            [Library].Trace.Write("ValdaRex", "Init PageManager")
            ' Three kinds of request are handled. Edit mode builds the editor. PublishEnd, Waiting
            ' and ApproveEnd are the actions carried by the hidden iframes that StartPublish and
            ' btnApprove_Click emit, so those requests load the completion result instead. Any
            ' other action adds neither.
            If Request.IsEditMode Then
                DockingManager = New Telerik.WebControls.RadDockingManager
                DockingManager.Enabled = True

                DockingManager.DockEnabled = True
                ' Both the control resources and the skins are resolved under
                ' AppSettings.Paths.Root, so these folders have to exist beneath that root.
                DockingManager.RadControlsDir = AppSettings.Paths.Root & "WFResources/Content/"
                DockingManager.SkinsPath = AppSettings.Paths.Root & "WFResources/Content/Dock/Skins/"
                ' The "Default" skin is assigned only when the freshly created manager reports no
                ' skin at all.
                If DockingManager.Skin = "" Then
                    DockingManager.Skin = "Default"
                End If
                ' The docking manager is added before the window manager, so it comes first among
                ' this placeholder's children.
                Me.Controls.Add(DockingManager)
                ' Registers ShowNewForm, which OpenModal and the SHOWNEWFORMVALUE startup script
                ' in Manager_Load both call.
                AddModalWindow()
            ElseIf Request.Action = RequestSettings.RequestAction.PublishEnd Or Request.Action = RequestSettings.RequestAction.Waiting Or Request.Action = RequestSettings.RequestAction.ApproveEnd Then
                LoadResult()
            End If
            ' The POSTBACKURL script is considered in every mode, not only in edit mode.
            LoadAjaxFix()
            ' The base call, which raises the Init event, runs only after the children above have
            ' been added.
            MyBase.OnInit(e)
            [Library].Trace.Write("ValdaRex", "End PageManager")
        End Sub

        Private Sub Manager_Load(sender As Object, e As EventArgs) Handles Me.Load
            ' The control is recreated with the same "DynLoaded" ID on every Load. Postbacks after
            ' the one that first added it in btnPublish_Click therefore find an identical tree.
            If LoadedControl IsNot Nothing AndAlso LoadedControl <> "" Then
                Dim objControl As System.Web.UI.Control = Page.LoadControl(LoadedControl)
                objControl.ID = "DynLoaded"
                Me.Controls.Add(objControl)
            End If


            [Library].Trace.Write("ValdaRex", "Init ContentManager Load")
            If Request.IsEditMode Then
                ' AddScripts registers the hidden fields that the two request reads below look for
                ' on the next postback.
                AddScripts()
                ' SHOWNEWFORMVALUE is filled by OpenModal when the layout had unsaved changes.
                ' After this postback saves the layout, the startup script reopens the requested
                ' form. For example, command "Edit.aspx" with parameter "id=5" posts
                ' "Edit.aspx?id=5" and renders ShowNewForm('Edit.aspx?id=5'). The value is
                ' JavaScript-string encoded before it goes between the quotes.
                If Not String.IsNullOrEmpty(HttpContext.Current.Request("SHOWNEWFORMVALUE")) Then
                    Page.ClientScript.RegisterStartupScript(Page.GetType(), "OpenModelScript", "ShowNewForm('" & HttpUtility.JavaScriptStringEncode(HttpContext.Current.Request("SHOWNEWFORMVALUE")) & "');", True)
                End If
                ' Any non-empty value written by PostBackPage triggers UpdateControls. Possible
                ' values are "UPDATE", "BROWSE", "PREVIEWTEST", "PUBLISHTEST" or "CONTENT"
                ' followed by a content id.
                If Not String.IsNullOrEmpty(HttpContext.Current.Request("UPDATEDOCKACTION")) Then
                    UpdateControls(HttpContext.Current.Request("UPDATEDOCKACTION"))
                End If
            End If

            'InitControls will run on page load if no banner is available, otherwise the Page banner
            'will call InitControls when it is ready.
            If NoPageBanner Then
                InitControls()
            End If

            ' Only the first Manager that reaches this point in a request is stored under
            ' WFManagerObject. Later instances leave the entry unchanged.
            If HttpContext.Current.Items("WFManagerObject") Is Nothing Then HttpContext.Current.Items.Add("WFManagerObject", Me)
            [Library].Trace.Write("ValdaRex", "End ContentManager Load")
        End Sub

        ''' <summary>
        ''' Runs only when a POSTBACKURL value has been placed in HttpContext.Items earlier in the
        ''' request. The startup script then sets both the form's action and its _initialAction to
        ''' that URL each time the client application loads, so later full and partial postbacks are
        ''' sent to it.
        ''' </summary>
        Private Sub LoadAjaxFix()
            If Not String.IsNullOrEmpty(HttpContext.Current.Items("POSTBACKURL")) Then
                Dim strAjax As String = "Sys.Application.add_load(function(){" & vbCrLf
                strAjax &= " var form = Sys.WebForms.PageRequestManager.getInstance()._form;" & vbCrLf
                strAjax &= " form._initialAction = '" & HttpContext.Current.Items("POSTBACKURL") & "';" & vbCrLf
                strAjax &= " form.action = '" & HttpContext.Current.Items("POSTBACKURL") & "';" & vbCrLf
                strAjax &= "});" & vbCrLf

                Page.ClientScript.RegisterStartupScript(Page.GetType(), "AjaxFix", strAjax, True)
            End If

        End Sub


        ''' <summary>
        ''' Defines the client side of the edit-mode contract. TagUpdate marks the layout as
        ''' changed, CloseItem queues dock ids for deletion, and OpenModal either opens the form at
        ''' once or posts back first. UpdateConfig posts back after a delay. Every postback carries
        ''' its argument in UPDATEDOCKACTION. This method reads DockingManager, so it is called only
        ''' in edit mode.
        ''' </summary>
        Private Sub AddScripts()
            ' The hidden fields are rendered empty on every response. DELETEDCONTENT and
            ' DOCKNEEDSREFRESH therefore only carry changes made since the last render.
            Page.ClientScript.RegisterHiddenField("UPDATEDOCKACTION", "")
            Page.ClientScript.RegisterHiddenField("DELETEDCONTENT", "")
            Page.ClientScript.RegisterHiddenField("DOCKNEEDSREFRESH", "")
            Page.ClientScript.RegisterHiddenField("SHOWNEWFORMVALUE", "")
            Page.ClientScript.RegisterHiddenField("NEWFORMHEIGHT", "")
            Page.ClientScript.RegisterHiddenField("NEWFORMWIDTH", "")


            Dim StrBuild As New System.Text.StringBuilder()

            'PostBackPage function
            StrBuild.AppendLine("   function PostBackPage(eventArgument) {")
            ' Takes the first form on the page and falls back to document.aspnetForm when there is
            ' none. The same lookup is repeated in each function below.
            StrBuild.AppendLine("         var myForm = document.forms[0];")
            StrBuild.AppendLine("         if (!myForm){myForm = document.aspnetForm;}")
            ' Runs the form's onsubmit handler first and cancels only if it returns false. The
            ' argument is then placed in UPDATEDOCKACTION for Manager_Load to read.
            StrBuild.AppendLine("         if (!myForm.onsubmit || (myForm.onsubmit() != false)) {")
            StrBuild.AppendLine("             myForm.UPDATEDOCKACTION.value = eventArgument;")
            StrBuild.AppendLine("             myForm.submit();}}")


            'OpenModal function
            StrBuild.AppendLine("   function OpenModal(dockableObject, command){")
            ' Each value is read from a script property first and from the lower-case HTML
            ' attribute second. A failure in one read is swallowed so the other reads still run.
            StrBuild.AppendLine("         try{var p = dockableObject.URLParam || dockableObject.attributes['urlparam'].value;}catch(error){}")
            StrBuild.AppendLine("         try{var ph = dockableObject.PageHeight || dockableObject.attributes['pageheight'].value;}catch(error){}")
            StrBuild.AppendLine("         try{var pw = dockableObject.PageWidth || dockableObject.attributes['pagewidth'].value;}catch(error){}")

            StrBuild.AppendLine("         var myForm = document.forms[0];")
            StrBuild.AppendLine("         if (!myForm){myForm = document.aspnetForm;}")
            ' When the layout has unsaved changes, the form address and size are stored in hidden
            ' fields and the page posts back, so UpdateControls saves the layout before
            ' Manager_Load reopens the form. Otherwise the form opens at once without a postback.
            StrBuild.AppendLine("         if (myForm.DOCKNEEDSREFRESH.value == 'TRUE'){")
            ' The address is the command name, "?" and the URL parameter. For example, command
            ' "Config.aspx" with urlparam "c=12" gives "Config.aspx?c=12".
            StrBuild.AppendLine("             myForm.SHOWNEWFORMVALUE.value = command.Name + '?' + p;")
            StrBuild.AppendLine("             myForm.NEWFORMHEIGHT.value = ph;")
            StrBuild.AppendLine("             myForm.NEWFORMWIDTH.value = pw;")
            StrBuild.AppendLine("             PostBackPage('UPDATE');")
            StrBuild.AppendLine("         }else{")
            StrBuild.AppendLine("             ShowNewForm(command.Name + '?' + p,ph,pw);")
            StrBuild.AppendLine("         }}")

            'TagUpdate function
            StrBuild.AppendLine("   function TagUpdate(dockableObject, command){")
            StrBuild.AppendLine("         var myForm = document.forms[0];")
            StrBuild.AppendLine("         if (!myForm){myForm = document.aspnetForm;}")
            ' Only flags the layout as changed. Nothing is saved until the next postback, which
            ' OpenModal or UpdateConfig triggers.
            StrBuild.AppendLine("         myForm.DOCKNEEDSREFRESH.value = 'TRUE';}")

            'Close function
            StrBuild.AppendLine("   function CloseItem(dockableObject, command){")
            ' The glossary text "msgsurem" is used as a format string, with the lower-cased
            ' "content" glossary text inserted as {0}. The result is written inside the single
            ' quotes of the confirm call.
            StrBuild.AppendFormat("       if (confirm('{0}'))", String.Format(WFGlossary.GetText("msgsurem", Nothing), WFGlossary.GetText("content", Nothing).ToLower()))
            StrBuild.AppendLine("{")
            StrBuild.AppendLine("       var myForm = document.forms[0];")
            StrBuild.AppendLine("       if (!myForm){myForm = document.aspnetForm;}")
            ' Appends the dock's client id and ";". Deleting two items gives, for example, "a;b;",
            ' which UpdateControls splits on ";" while dropping the blank trailing entry.
            StrBuild.AppendLine("       myForm.DELETEDCONTENT.value = myForm.DELETEDCONTENT.value + dockableObject.id + ';'")
            StrBuild.AppendLine("       myForm.DOCKNEEDSREFRESH.value = 'TRUE';")
            ' Hiding is client-side only. The content is removed on the server by UpdateControls
            ' on the next postback, because this function sets DOCKNEEDSREFRESH.
            StrBuild.AppendLine("       dockableObject.Hide();")
            StrBuild.AppendLine("         }}")

            'ExpandAll function
            StrBuild.AppendLine("    function ExpandAll(){")
            ' One call is emitted per zone that exists when the page renders. The generated
            ' function covers exactly that fixed set of zones.
            For intCounter As Int16 = 0 To DockingManager.DockingZones.Count - 1
                ' The zone's ClientID, the id it is rendered with, is what the client function
                ' receives.
                StrBuild.AppendFormat("        RadDock_GetDockingZone('{1}').ExpandAllObjects();", intCounter, DockingManager.DockingZones(intCounter).ClientID)
                StrBuild.AppendLine()
            Next
            StrBuild.AppendLine("    }")


            'CollapseAll function
            StrBuild.AppendLine("    function CollapseAll(){")
            For intCounter As Int16 = 0 To DockingManager.DockingZones.Count - 1
                StrBuild.AppendFormat("        RadDock_GetDockingZone('{1}').CollapseAllObjects();", intCounter, DockingManager.DockingZones(intCounter).ClientID)
                StrBuild.AppendLine()
            Next
            StrBuild.AppendLine("    }")

            'UpdateConfig function
            StrBuild.AppendLine("    function UpdateConfig(dockObj, eventArgs){")
            ' Waits a fixed 400 ms, then posts back with "UPDATE", which makes UpdateControls save
            ' the layout without redirecting.
            StrBuild.AppendLine("        setTimeout(""PostBackPage('UPDATE')"",400);}")


            ' ClientScriptManager ignores a second registration with the same type and
            ' "DockScripts" key, so the block is emitted once per page.
            Page.ClientScript.RegisterClientScriptBlock(Page.GetType(), "DockScripts", StrBuild.ToString(), True)

        End Sub

        ''' <summary>
        ''' Builds one window manager holding a single RadWindow named EditDialog. It starts at
        ''' 800x600 with a 640x480 minimum and auto-sizes only its width. The method then registers
        ''' ShowNewForm, which opens that window.
        ''' </summary>
        Private Sub AddModalWindow()
            Dim WindowManager As New ServerControls.WindowManager
            WindowManager.ID = "EditWindow"
            WindowManager.AutoSize = True
            WindowManager.MinWidth = 640
            WindowManager.MinHeight = 480
            WindowManager.Width = 800
            WindowManager.Height = 600
            WindowManager.AutoSizeBehaviors = Telerik.Web.UI.WindowAutoSizeBehaviors.Width
            Dim NewWindow As New Telerik.Web.UI.RadWindow
            NewWindow.ID = "EditDialog"
            WindowManager.Windows.Add(NewWindow)
            ' The manager is added to the tree before its ClientID is read below. ClientID depends
            ' on the naming container, and reading it earlier would give a different id.
            Me.Controls.Add(WindowManager)
            Dim StrBuild As New System.Text.StringBuilder

            'ShowNewForm function -Open the RadWindow object with the correct URL
            StrBuild.AppendLine("    function ShowNewForm(configAddress,pageHeight,pageWidth){")
            StrBuild.AppendLine("        try{")
            ' $find locates the client component of the window manager by its rendered ClientID.
            StrBuild.AppendFormat("            var configWM = $find('{0}');", WindowManager.ClientID)
            StrBuild.AppendLine()
            ' The window name 'EditDialog' matches the ID given to the RadWindow on the server.
            StrBuild.AppendLine("            var oWnd = configWM.open(configAddress, 'EditDialog');")
            ' The window is resized only when both size arguments are truthy. A missing or empty
            ' size keeps the manager's own size.
            StrBuild.AppendLine("            if (pageHeight&&pageWidth){oWnd.setSize(pageHeight,pageWidth);}")
            ' Any error while opening is swallowed, so a failed open leaves the page as it was
            ' with no message.
            StrBuild.AppendLine("        }catch(erro){}")
            StrBuild.AppendLine("    }")

            Page.ClientScript.RegisterClientScriptBlock(Page.GetType(), "WindowScripts", StrBuild.ToString(), True)

        End Sub

        ''' <summary>
        ''' Builds a table of wanted control IDs for the current request action, lets
        ''' Tools.GetControls fill in the matching controls, then configures each one that was
        ''' found. Handlers such as btnPublish_Click are attached here, so this has to run no later
        ''' than Load for button click events to be raised on postback.
        ''' </summary>
        Public Sub InitControls()

            Dim Controls As Hashtable
            Dim bolrecursive As Boolean = False

            ' With no action, only the login, logoff, admin and edit controls are wanted. Any
            ' other action adds the editing, publishing, approval and date controls as well.
            If Request.Action = RequestSettings.RequestAction.NONE Then
                Controls = New Hashtable
                ' CompatibilityMode chooses the ID set: mixed-case buttons plus the lnk*
                ' hyperlinks, or the lower-case buttons with "btlogoff". Hashtable keys are
                ' case-sensitive, but ConfigItem lower-cases control IDs, so both spellings reach
                ' the same case.
                If AppSettings.CompatibilityMode Then
                    Controls.Add("btnLogin", Nothing)
                    Controls.Add("btnLogoff", Nothing)
                    Controls.Add("btnAdmin", Nothing)
                    Controls.Add("btnEdit", Nothing)
                    Controls.Add("lnkadmin", Nothing)
                    Controls.Add("lnkedit", Nothing)
                    Controls.Add("lnklogin", Nothing)
                    Controls.Add("lnklogoff", Nothing)
                Else
                    Controls.Add("btnlogin", Nothing)
                    Controls.Add("btlogoff", Nothing)
                    Controls.Add("btnadmin", Nothing)
                    Controls.Add("btnedit", Nothing)
                End If
            Else
                Controls = New Hashtable
                Controls.Add("btncollapse", Nothing)
                Controls.Add("btnexpand", Nothing)
                Controls.Add("btninsert", Nothing)
                Controls.Add("lstareas", Nothing)
                Controls.Add("lblmodule", Nothing)
                Controls.Add("lblarea", Nothing)
                Controls.Add("lblcontainer", Nothing)
                Controls.Add("lbltitle", Nothing)
                Controls.Add("lbldates", Nothing)
                Controls.Add("lstmodules", Nothing)
                Controls.Add("lstcontainers", Nothing)
                Controls.Add("pnlconfig", Nothing)
                Controls.Add("pnlapprove", Nothing)
                Controls.Add("btnpublish", Nothing)
                Controls.Add("btnapprove", Nothing)
                Controls.Add("btnbrowse", Nothing)
                Controls.Add("btntest", Nothing)
                Controls.Add("btnreport", Nothing)
                Controls.Add("lstdates", Nothing)
                If AppSettings.CompatibilityMode Then
                    Controls.Add("btnLogin", Nothing)
                    Controls.Add("btnLogoff", Nothing)
                    Controls.Add("btnAdmin", Nothing)
                    Controls.Add("btnEdit", Nothing)
                    Controls.Add("lnkadmin", Nothing)
                    Controls.Add("lnkedit", Nothing)
                    Controls.Add("lnklogin", Nothing)
                    Controls.Add("lnklogoff", Nothing)
                Else
                    Controls.Add("btnlogin", Nothing)
                    Controls.Add("btlogoff", Nothing)
                    Controls.Add("btnadmin", Nothing)
                    Controls.Add("btnedit", Nothing)
                End If
            End If

            ' Both branches above add keys, so the count is non-zero and this block runs.
            If Controls.Count Then
                Dim objBanner As PageBanner
                ' When NoPageBanner is True, objBanner keeps its default Nothing and the search
                ' falls through to the whole form.
                If Not NoPageBanner Then
                    objBanner = Page.Form.FindControl("WFPageBanner")
                End If
                If objBanner IsNot Nothing Then
                    ' Tools.GetControls is given the table of wanted IDs. Found controls are read
                    ' back from the table's values, and bolrecursive stays False.
                    Tools.GetControls(objBanner, Controls, bolrecursive)
                Else
                    Tools.GetControls(Page.Form, Controls, bolrecursive)

                End If
                Dim popula As String
                ' Hashtable enumeration order is unspecified. Each control is configured on its
                ' own, and keys still holding Nothing (not found) are skipped.
                For Each popula In Controls.Keys
                    If Controls(popula) IsNot Nothing Then
                        ConfigItem(Controls(popula))
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' FoundControl is typed Object, so every member access is late-bound. Type checks compare
        ''' full type-name strings, so subclasses of Button, Label and the rest do not match.
        ''' Captions are translated first through the "namekey" attribute, and then each control is
        ''' handled by its lower-cased ID.
        ''' </summary>
        Private Sub ConfigItem(ByVal FoundControl As Object)

            ' For an input button the caption is its Value, so the key and the current Value go to
            ' Tools.Translate.
            If FoundControl.GetType().ToString() = "System.Web.UI.HtmlControls.HtmlInputButton" Then
                If Not String.IsNullOrEmpty(FoundControl.Attributes("namekey")) Then
                    FoundControl.Value = Tools.Translate(FoundControl.Attributes("namekey"), FoundControl.Value)
                End If
            End If
            If FoundControl.GetType().ToString() = "System.Web.UI.WebControls.Button" Then
                If Not String.IsNullOrEmpty(FoundControl.Attributes("namekey")) Then
                    ' The translated text is passed through String.Format with an empty {0} and
                    ' then trimmed. A translation like "Publish {0}" therefore becomes "Publish".
                    ' HyperLink text below skips this formatting step.
                    FoundControl.Text = String.Format(Tools.Translate(FoundControl.Attributes("namekey"), FoundControl.Text), "").Trim
                End If
            End If
            If FoundControl.GetType().ToString() = "System.Web.UI.WebControls.Label" Then
                If Not String.IsNullOrEmpty(FoundControl.Attributes("namekey")) Then
                    FoundControl.Text = String.Format(Tools.Translate(FoundControl.Attributes("namekey"), FoundControl.Text), "").Trim
                End If
            End If

            If FoundControl.GetType().ToString() = "System.Web.UI.WebControls.HyperLink" Then
                If Not String.IsNullOrEmpty(FoundControl.Attributes("namekey")) Then
                    FoundControl.Text = Tools.Translate(FoundControl.Attributes("namekey"), FoundControl.Text)
                End If
            End If

            ' The ID is lower-cased before matching, so "btnLogin" and "btnlogin" are handled by
            ' the same case.
            Select Case FoundControl.Id.ToString.ToLower()
                Case "btncollapse"
                    If FoundControl.GetType().ToString() = "System.Web.UI.HtmlControls.HtmlInputButton" Then
                        If Not Request.IsEditMode Then
                            'Not in edit mode so hide button
                            FoundControl.Visible = False
                        Else
                            FoundControl.Visible = True
                            FoundControl.Attributes.Add("onClick", "javascript:CollapseAll();")
                        End If
                    End If
                Case "btnexpand"
                    If FoundControl.GetType().ToString() = "System.Web.UI.HtmlControls.HtmlInputButton" Then
                        If Not Request.IsEditMode Then
                            'Not in edit mode so hide button
                            FoundControl.Visible = False
                        Else
                            FoundControl.Visible = True
                            FoundControl.Attributes.Add("onClick", "javascript:ExpandAll();")
                        End If
                    End If
                ' Shown only in edit mode. It is enabled, and its Click wired to btnPublish_Click,
                ' only when User.IsPagePublisher is true.
                Case "btnpublish", "btnpublica"
                    If FoundControl.GetType().ToString() = "System.Web.UI.WebControls.Button" Then
                        If Not Request.IsEditMode Then
                            'Not in edit mode so hide button
                            FoundControl.Visible = False
                        Else
                            FoundControl.Visible = True
                            If User.IsPagePublisher Then
                                'If user has Publishing Credentials, enable publish button and add Publish event handler
                                FoundControl.Enabled = True
                                'Add publish handler
                                AddHandler CType(FoundControl, Button).Click, AddressOf btnPublish_Click
                            Else
                                FoundControl.Enabled = False
                            End If
                        End If
                    End If
                ' Approval depends only on the Review action, not on edit mode. The handler is
                ' attached only while the button is visible.
                Case "btnapprove", "btnaprova"
                    If FoundControl.GetType().ToString() = "System.Web.UI.WebControls.Button" Then

                        If Request.Action = RequestSettings.RequestAction.Review Then
                            FoundControl.Visible = True
                            'Add approval handler
                            AddHandler CType(FoundControl, Button).Click, AddressOf btnApprove_Click
                        Else
                            FoundControl.Visible = False
                        End If

                    End If
                Case "btnlogoff", "btlogoff"
                    ' Hidden under Windows authentication or when no user is signed in (ID 0).
                    ' During the three editing actions it is hidden or disabled. Otherwise a
                    ' server Button posts back to btnlogoff_Click, and an input button navigates
                    ' to logoff.aspx under the root path.
                    If Request.IsWindowsAuthentication OrElse CurrentUser Is Nothing OrElse CurrentUser.ID = 0 Then
                        'Windows authentication or not a user - hide control
                        FoundControl.Visible = False
                    ElseIf Request.Action = RequestSettings.RequestAction.DisplayAdminEdit OrElse Request.Action = RequestSettings.RequestAction.DisplayPageEditor OrElse Request.Action = RequestSettings.RequestAction.DisplayInsertModuleControl Then
                        ' An HtmlInputButton has no Enabled property, so this type is hidden
                        ' instead of disabled.
                        If FoundControl.GetType().ToString() = "System.Web.UI.HtmlControls.HtmlInputButton" Then
                            FoundControl.Visible = False
                        Else
                            'Editing a page -- disable control
                            FoundControl.Enabled = False
                        End If


                    ElseIf FoundControl.GetType().ToString() = "System.Web.UI.WebControls.Button" Then

                        'Add Handler for logoff
                        FoundControl.Visible = True
                        AddHandler CType(FoundControl, Button).Click, AddressOf btnlogoff_Click

                    ElseIf FoundControl.GetType().ToString() = "System.Web.UI.HtmlControls.HtmlInputButton" Then
                        FoundControl.Visible = True
                        FoundControl.Attributes.Add("onClick", "javascript:window.location='" & AppSettings.Paths.Root & "logoff.aspx';")
                    End If

                Case "lnklogoff"
                    If FoundControl.GetType().ToString() = "System.Web.UI.WebControls.HyperLink" Then
                        If Request.IsWindowsAuthentication OrElse CurrentUser Is Nothing OrElse CurrentUser.ID = 0 Then
                            'Windows authentication or not a user - hide control
                            FoundControl.Visible = False
                        ElseIf Request.Action = RequestSettings.RequestAction.DisplayAdminEdit OrElse Request.Action = RequestSettings.RequestAction.DisplayPageEditor OrElse Request.Action = RequestSettings.RequestAction.DisplayInsertModuleControl Then
                            'Editing a page -- hide control
                            FoundControl.Visible = False
                        Else
                            FoundControl.Visible = True
                            FoundControl.NavigateUrl = AppSettings.Paths.Root & "logoff.aspx"
                        End If


                    End If
                Case "btnlogin"
                    If FoundControl.GetType().ToString() = "System.Web.UI.HtmlControls.HtmlInputButton" Then
                        ' Hidden under Windows authentication or when a user with a positive ID is
                        ' already signed in.
                        If Request.IsWindowsAuthentication OrElse (CurrentUser IsNot Nothing AndAlso CurrentUser.ID > 0) Then
                            'Windows authentication - hide control
                            FoundControl.Visible = False
                        Else
                            'Forms authentication - show control with correct Url address
                            FoundControl.Visible = True

                            If Request.CurrentPage IsNot Nothing Then
                                ' ReturnUrl is set to the current page's URL from
                                ' PortalPage.GetURL so that login returns here. Without a current
                                ' page the plain login address is used.
                                FoundControl.Attributes.Add("onClick", "javascript:window.location='" & AppSettings.Paths.Root & "login.aspx?ReturnUrl=" & PortalPage.GetURL(Request.CurrentPage.Id) & "';")
                            Else
                                FoundControl.Attributes.Add("onClick", "javascript:window.location='" & AppSettings.Paths.Root & "login.aspx';")
                            End If
                        End If
                    End If
                Case "lnklogin"
                    If FoundControl.GetType().ToString() = "System.Web.UI.WebControls.HyperLink" Then
                        If Request.IsWindowsAuthentication OrElse (CurrentUser IsNot Nothing AndAlso CurrentUser.ID > 0) Then
                            'Windows authentication - hide control
                            FoundControl.Visible = False
                        Else
                            'Forms authentication - show control with correct Url address
                            FoundControl.Visible = True
                            If Request.CurrentPage IsNot Nothing Then
                                FoundControl.NavigateUrl = AppSettings.Paths.Root & "login.aspx?ReturnUrl=" & PortalPage.GetURL(Request.CurrentPage.Id)
                            Else
                                FoundControl.NavigateUrl = AppSettings.Paths.Root & "login.aspx"
                            End If
                        End If
                    End If

                Case "btnadmin"
                    If FoundControl.GetType().ToString() = "System.Web.UI.HtmlControls.HtmlInputButton" Then
                        If User.HasAdminAccess Then
                            FoundControl.Visible = True
                            ' All three editing actions disable the button and leave it without a
                            ' navigation handler. Otherwise it navigates to adminpage.aspx under
                            ' the admin path.
                            If Request.Action = RequestSettings.RequestAction.DisplayAdminEdit Or Request.Action = RequestSettings.RequestAction.DisplayPageEditor OrElse Request.Action = RequestSettings.RequestAction.DisplayInsertModuleControl Then
                                'Editing a page -- disable control
                                FoundControl.Disabled = True
                            Else

                                FoundControl.Attributes.Add("onClick", "javascript:window.location='" & AppSettings.Paths.Admin & "adminpage.aspx';")
                            End If
                        Else
                            'No admin access, hide section
                            FoundControl.Visible = False
                        End If
                    End If
                Case "lnkadmin"
                    If FoundControl.GetType().ToString() = "System.Web.UI.WebControls.HyperLink" Then
                        If User.HasAdminAccess Then
                            FoundControl.Visible = True
                            If Request.Action = RequestSettings.RequestAction.DisplayAdminEdit Or Request.Action = RequestSettings.RequestAction.DisplayPageEditor OrElse Request.Action = RequestSettings.RequestAction.DisplayInsertModuleControl Then
                                'Editing a page -- disable control
                                FoundControl.Enabled = False
                            Else

                                FoundControl.NavigateUrl = AppSettings.Paths.Admin & "adminpage.aspx"
                            End If
                        Else
                            'No admin access, hide section
                            FoundControl.Visible = False
                        End If
                    End If
                Case "btnedit"


                    If FoundControl.GetType().ToString() = "System.Web.UI.HtmlControls.HtmlInputButton" Then
                        ' Shown only to page editors who are not already in edit mode. From
                        ' DisplayInsertModuleControl, the preview action that PREVIEWTEST
                        ' redirects to, it goes back to DisplayAdminEdit. From anywhere else it
                        ' opens DisplayPageEditor. The action number is passed through
                        ' Encryption.EncNumber.
                        If User.IsPageEditor And Not Request.IsEditMode Then
                            FoundControl.Visible = True
                            If Request.Action = RequestSettings.RequestAction.DisplayInsertModuleControl Then
                                FoundControl.Attributes.Add("onClick", "javascript:window.location='" & PortalPage.GetURL(Request.CurrentPage.Id) & "?ACTION=" & [Library].Encryption.EncNumber(RequestSettings.RequestAction.DisplayAdminEdit) & "';")
                            Else
                                FoundControl.Attributes.Add("onClick", "javascript:window.location='" & PortalPage.GetURL(Request.CurrentPage.Id) & "?ACTION=" & [Library].Encryption.EncNumber(RequestSettings.RequestAction.DisplayPageEditor) & "';")
                            End If

                        Else
                            'Hide edit button
                            FoundControl.Visible = False
                        End If
                    End If
                Case "lnkedit"
                    If FoundControl.GetType().ToString() = "System.Web.UI.WebControls.HyperLink" Then
                        If User.IsPageEditor And Not Request.IsEditMode Then
                            FoundControl.Visible = True
                            If Request.Action = RequestSettings.RequestAction.DisplayInsertModuleControl Then
                                FoundControl.NavigateUrl = PortalPage.GetURL(Request.CurrentPage.Id) & "?ACTION=" & [Library].Encryption.EncNumber(RequestSettings.RequestAction.DisplayAdminEdit)
                            Else
                                FoundControl.NavigateUrl = PortalPage.GetURL(Request.CurrentPage.Id) & "?ACTION=" & [Library].Encryption.EncNumber(RequestSettings.RequestAction.DisplayPageEditor)
                            End If

                        Else
                            'Hide edit button
                            FoundControl.Visible = False
                        End If
                    End If
                Case "btnbrowse", "btnnavega"
                    If FoundControl.GetType().ToString() = "System.Web.UI.HtmlControls.HtmlInputButton" Then
                        ' Shown to editors in edit mode, except under DisplayAdminEdit. The click
                        ' reloads the current address with its query and hash removed, so
                        ' "/page.aspx?ACTION=x#top" becomes "/page.aspx". If that throws, it posts
                        ' back "BROWSE", and UpdateControls saves the layout and redirects to
                        ' Request.ReturnURL.
                        If User.IsPageEditor And Request.IsEditMode And Not Request.Action = RequestSettings.RequestAction.DisplayAdminEdit Then
                            FoundControl.Visible = True
                            FoundControl.Attributes.Add("onClick", "try{location.replace(location.toString().replace(/(\?|#).*$/gi, ''));}catch(err){PostBackPage('BROWSE');}")

                        Else
                            'Hide button
                            FoundControl.Visible = False
                        End If
                    End If
                Case "btntest", "btntestar"
                    If FoundControl.GetType().ToString() = "System.Web.UI.HtmlControls.HtmlInputButton" Then
                        ' Under DisplayAdminEdit it posts "PREVIEWTEST", otherwise "PUBLISHTEST".
                        ' UpdateControls saves the layout and then redirects with
                        ' DisplayInsertModuleControl or PublishApp respectively.
                        If User.IsPageEditor And Request.IsEditMode Then
                            FoundControl.Visible = True
                            If Request.Action = RequestSettings.RequestAction.DisplayAdminEdit Then
                                FoundControl.Attributes.Add("onClick", "javascript:PostBackPage('PREVIEWTEST');")
                            Else
                                FoundControl.Attributes.Add("onClick", "javascript:PostBackPage('PUBLISHTEST');")
                            End If

                        Else
                            'Hide test button
                            FoundControl.Visible = False
                        End If
                    End If
                Case "btnreport"
                    If FoundControl.GetType().ToString() = "System.Web.UI.HtmlControls.HtmlInputButton" Then
                        ' Shown only to page editors on requests with no action.
                        If User.IsPageEditor And Request.Action = RequestSettings.RequestAction.NONE Then
                            'Show report button (future)
                            FoundControl.Visible = True
                        Else
                            'Hide report button
                            FoundControl.Visible = False
                        End If
                    End If
                ' Always hidden here. PreRender makes the date list and label visible again when
                ' DateList holds entries.
                Case "lstdates", "lstdatas", "lbldates"
                    'Display list of dates -- default to hide
                    FoundControl.Visible = False
                Case "pnlconfig"
                    If FoundControl.GetType.ToString = "System.Web.UI.WebControls.Panel" Then
                        If Request.IsEditMode Then
                            FoundControl.Visible = True

                        Else
                            FoundControl.Visible = False
                        End If
                    End If
                Case "pnlapprove"
                    If FoundControl.GetType.ToString = "System.Web.UI.WebControls.Panel" Then
                        If Request.Action = RequestSettings.RequestAction.Review Then
                            FoundControl.Visible = True

                        Else
                            FoundControl.Visible = False
                        End If
                    End If
                ' Shown only in edit mode, where its click runs btnInsert_Click.
                Case "btninsert"
                    'Panel for insert module
                    If FoundControl.GetType().ToString() = "System.Web.UI.WebControls.Button" Then
                        If Not Request.IsEditMode Then
                            FoundControl.Visible = False
                        Else
                            FoundControl.Visible = True
                            AddHandler CType(FoundControl, Button).Click, AddressOf Me.btnInsert_Click

                        End If
                    End If
                Case "lstareas"
                    If FoundControl.GetType().ToString() = "System.Web.UI.WebControls.DropDownList" Then
                        If Not Request.IsEditMode Then
                            'Hide dropdown
                            FoundControl.Visible = False
                        Else
                            FoundControl.Visible = True
                            ' Items are loaded only into an empty list. A list that already holds
                            ' items, for example after a postback restores them, keeps them
                            ' together with the user's selection.
                            If FoundControl.Items.Count = 0 Then
                                'Not loaded yet, load data
                                'Add a unique entry for each available doc zone
                                For intCounter As Int16 = 0 To Me.ZoneList.Count - 1
                                    ' The text is the zone ID with "DZ" removed, and the value is
                                    ' the full ID. For example, "DZHeader" shows "Header" and
                                    ' posts "DZHeader", which btnInsert_Click uses to index
                                    ' DockingZones.
                                    FoundControl.Items.Add(New ListItem(Me.ZoneList(intCounter).ToString.Replace("DZ", ""), Me.ZoneList(intCounter).ToString))
                                Next
                            End If
                        End If
                    End If
                Case "lstmodules"
                    If FoundControl.GetType().ToString() = "System.Web.UI.WebControls.DropDownList" Then
                        If Not Request.IsEditMode Then
                            'Not active ,hide dropdown
                            FoundControl.Visible = False
                        Else
                            FoundControl.Visible = True
                            If FoundControl.Items.Count = 0 Then
                                'Data not loaded, load data. Pass in sort criteria.
                                Dim sortCriteria As New List(Of DrataVia.DataMapper.DMPAttributes.Interfaces.ISortCriteria)
                                ' Modules are listed sorted by Name. Name is shown and Id is
                                ' posted.
                                sortCriteria.Add(DrataVia.DataMapper.Sort.CreateSortCriteria("Name", True))
                                FoundControl.DataTextField = "Name"
                                FoundControl.DataValueField = "Id"
                                FoundControl.DataSource = Management.Modules.List(sortCriteria, Nothing)
                                FoundControl.DataBind()
                            End If
                        End If
                    End If
                Case "lstcontainers"
                    If FoundControl.GetType().ToString() = "System.Web.UI.WebControls.DropDownList" Then
                        If Not Request.IsEditMode Then
                            'Cannot edit, do not display dropdown
                            FoundControl.Visible = False
                        Else
                            FoundControl.Visible = True
                            If FoundControl.Items.Count = 0 Then
                                'Data not loaded, loading data. Pass in sort citeria
                                Dim sortCriteria As New List(Of DrataVia.DataMapper.DMPAttributes.Interfaces.ISortCriteria)
                                sortCriteria.Add(DrataVia.DataMapper.Sort.CreateSortCriteria("Title", True))
                                FoundControl.DataTextField = "Title"
                                FoundControl.DataValueField = "Id"
                                FoundControl.DataSource = Management.Container.List(sortCriteria, Nothing)
                                FoundControl.DataBind()
                                ' With a single container it is selected and the dropdown is
                                ' hidden. With several, AppSettings.DefaultContainer is
                                ' preselected when present. ClearSelection comes first because a
                                ' DropDownList rejects more than one selected item.
                                If FoundControl.Items.Count = 1 Then
                                    'Only one container available, put default selection and hide dropdown
                                    FoundControl.SelectedIndex = 0
                                    FoundControl.Visible = False
                                Else
                                    If FoundControl.Items.FindByValue(AppSettings.DefaultContainer) IsNot Nothing Then
                                        FoundControl.ClearSelection()
                                        FoundControl.Items.FindByValue(AppSettings.DefaultContainer).Selected = True
                                    End If
                                End If
                            End If
                        End If
                    End If

            End Select
        End Sub

        ''' <summary>
        ''' Walks every zone, each dockable object in it, and the first container control inside
        ''' that object. Objects listed in DELETEDCONTENT are removed. All others have their zone,
        ''' index and size pushed to the container. When the argument is "CONTENT" followed by an
        ''' id, that content's own configured size is also copied onto its dock. Navigation
        ''' arguments redirect after saving.
        ''' </summary>
        Private Sub UpdateControls(ByVal Argument As String)
            Dim intContentId As Int32 = 0
            If Argument.StartsWith("CONTENT") Then
                ' "CONTENT42" becomes "42" and converts to 42. Any other argument leaves the id at
                ' 0, so only content whose ContentId is 0 is treated as targeted.
                intContentId = Argument.Replace("CONTENT", "")
            End If

            Dim objLoader As Container
            Dim strWidth As String

            'Logic for 308- Work around to remove a content that was deleted from the page
            Dim lstDeletedContent As New ArrayList
            If Not String.IsNullOrEmpty(HttpContext.Current.Request("DELETEDCONTENT")) Then
                ' "RadDock1;RadDock3;" splits into "RadDock1", "RadDock3" and an empty entry, and
                ' the blank entry is dropped.
                Dim lstIds As String() = HttpContext.Current.Request("DELETEDCONTENT").Split(";")
                For intCounter As Int16 = 0 To UBound(lstIds)
                    If lstIds(intCounter).Trim <> "" Then
                        lstDeletedContent.Add(lstIds(intCounter))
                    End If
                Next
            End If

            For intCounterZone As Int16 = 0 To DockingManager.DockingZones.Count - 1
                For intCounterObject As Int16 = 0 To DockingManager.DockingZones(intCounterZone).DockableObjects.Count - 1
                    For intCounterControl As Int16 = 0 To DockingManager.DockingZones(intCounterZone).DockableObjects(intCounterObject).Container.Controls.Count - 1
                        ' The container is the first child whose type name contains "container",
                        ' in any case. Once it is found, the inner loop exits.
                        If DockingManager.DockingZones(intCounterZone).DockableObjects(intCounterObject).Container.Controls.Item(intCounterControl).GetType.ToString.ToLower.IndexOf("container") <> -1 Then
                            objLoader = DockingManager.DockingZones(intCounterZone).DockableObjects(intCounterObject).Container.Controls.Item(intCounterControl)
                            Exit For
                        End If
                    Next
                    ' Compared against the dock's ClientID, which matches the id that CloseItem
                    ' wrote on the client.
                    If lstDeletedContent.Contains(DockingManager.DockingZones(intCounterZone).DockableObjects(intCounterObject).ClientID) Then
                        'This was marked is deleted remove it from the page.
                        objLoader.RemoveContent()
                    Else
                        'NOT deleted.
                        strWidth = DockingManager.DockingZones(intCounterZone).DockableObjects(intCounterObject).Width.ToString
                        ' Docks in vertical zones always get "100%". Horizontal zones keep the
                        ' dock's own width.
                        If Not DockingManager.DockingZones(intCounterZone).IsHorizontal Then
                            strWidth = "100%"
                        End If
                        ' Passes the zone ID, the dock's index within its zone as its order, the
                        ' width, the height, and whether this is the content named by the
                        ' argument.
                        objLoader.UpdateContent(DockingManager.DockingZones(intCounterZone).ID, intCounterObject, strWidth, DockingManager.DockingZones(intCounterZone).DockableObjects(intCounterObject).Height.ToString, objLoader.ContentConfig.ContentId = intContentId)

                        ' For the targeted content the dock takes the computed width. It also
                        ' takes the configured height unless that height is "auto".
                        If objLoader.ContentConfig.ContentId = intContentId Then
                            DockingManager.DockingZones(intCounterZone).DockableObjects(intCounterObject).Width = Tools.GetSize(strWidth)
                            If objLoader.ContentConfig.Height.ToLower <> "auto" Then
                                DockingManager.DockingZones(intCounterZone).DockableObjects(intCounterObject).Height = Tools.GetSize(objLoader.ContentConfig.Height)
                            End If
                        End If
                    End If
                Next
            Next


            ' Response.Redirect ends the response, so navigation arguments act only after every
            ' container has been updated.
            If Argument = "BROWSE" Then
                HttpContext.Current.Response.Redirect(Request.ReturnURL)
            ElseIf Argument = "PREVIEWTEST" Then
                HttpContext.Current.Response.Redirect(Request.ReturnURL & "?ACTION=" & [Library].Encryption.EncNumber(RequestSettings.RequestAction.DisplayInsertModuleControl))
            ElseIf Argument = "PUBLISHTEST" Then
                HttpContext.Current.Response.Redirect(Request.ReturnURL & "?ACTION=" & [Library].Encryption.EncNumber(RequestSettings.RequestAction.PublishApp))
            End If
        End Sub

        ''' <summary>
        ''' Saves the current layout first, then looks up the insert form controls anywhere on the
        ''' page. It loads the selected container's user control from the containers path and asks
        ''' it to add the selected module to the selected zone. On success it wraps the container in
        ''' a Loader dock and adds that to the zone. If any of the three lists is missing, nothing
        ''' is inserted.
        ''' </summary>
        Private Sub btnInsert_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
            UpdateControls("UPDATE")
            'Insert Module
            Dim objControls As New Hashtable
            Dim bolRecursive As Boolean = False
            objControls.Add("lstareas", Nothing)
            objControls.Add("lstmodules", Nothing)
            objControls.Add("lstcontainers", Nothing)
            objControls.Add("txttitle", Nothing)

            Tools.GetControls(Page, objControls, bolRecursive)

            If objControls("lstcontainers") IsNot Nothing AndAlso objControls("lstareas") IsNot Nothing AndAlso objControls("lstmodules") IsNot Nothing Then
                Dim lstContainers As System.Web.UI.WebControls.ListControl = objControls("lstcontainers")
                Dim lstAreas As System.Web.UI.WebControls.ListControl = objControls("lstareas")
                Dim lstModules As System.Web.UI.WebControls.ListControl = objControls("lstmodules")
                Dim objContainer As ValueObjects.Container = Management.Container.GetInfo(lstContainers.SelectedValue)
                Dim objLoader As Container
                objLoader = Page.LoadControl(AppSettings.Paths.Containers & objContainer.Filename)
                objLoader.ContainerInfo = objContainer

                Dim strTitle As String = ""
                If objControls("txttitle") IsNot Nothing Then
                    strTitle = objControls("txttitle").Text
                End If
                ' The position passed is the zone's current child count, so new content is placed
                ' after the existing items.
                If objLoader.AddContent(Request.CurrentPage.Id, lstModules.SelectedValue, DockingManager.DockingZones(lstAreas.SelectedValue).Controls.Count, lstAreas.SelectedValue, strTitle) Then
                    'Create Content Manager User Control

                    Dim objPageLoader As New Loader(objLoader)
                    ' The loader's ID is built from the new content id, for example "LOADER_57".
                    objPageLoader.ID = "LOADER_" & objLoader.ContentConfig.ContentId
                    If objLoader.ContentConfig.Height.ToLower <> "auto" Then
                        objPageLoader.Height = Tools.GetSize(objLoader.ContentConfig.Height)
                    Else
                        ' An "auto" height leaves the loader's height unset.
                        objPageLoader.Height = Nothing
                    End If
                    ' An "auto" width is rewritten to "100%" on the content's configuration before
                    ' it is converted to a size.
                    If objLoader.ContentConfig.Width.ToLower = "auto" Then
                        objLoader.ContentConfig.Width = "100%"
                    End If

                    objPageLoader.Width = Tools.GetSize(objLoader.ContentConfig.Width)
                    ' Percentage widths are capped, so "150%" becomes 100%. Pixel widths are not
                    ' capped.
                    If objLoader.ContentConfig.Width.EndsWith("%") AndAlso objPageLoader.Width.Value > 100 Then
                        objPageLoader.Width = Unit.Percentage(100)
                    End If
                    If objLoader.ContentConfig.Title <> "" Then
                        objPageLoader.Text = objLoader.ContentConfig.Title
                    Else
                        ' Content without a title gets the dock caption "NOTITLE".
                        objPageLoader.Text = "NOTITLE"
                    End If
                    DockingManager.DockingZones(lstAreas.SelectedValue).Controls.Add(objPageLoader)
                End If
            End If




        End Sub
        ''' <summary>
        ''' Clears the authentication white list, the session and the forms authentication ticket.
        ''' It then redirects to the "ValdaRex.LogoffRedirect" setting, or to "/login.aspx" when
        ''' that setting is blank. Any other failure also ends at "/login.aspx".
        ''' </summary>
        Private Sub btnlogoff_Click(ByVal sender As Object, ByVal e As EventArgs)
            Try
                PortalCore.Security.Authentication.ClearWhiteList()
                HttpContext.Current.Session.Clear()
                HttpContext.Current.Session.Abandon()
                System.Web.Security.FormsAuthentication.SignOut()
                Dim redirectURL As String = [Library].Settings.GetSetting(Of String)("ValdaRex.LogoffRedirect", String.Empty)

                If Not String.IsNullOrWhiteSpace(redirectURL) Then
                    HttpContext.Current.Response.Redirect(redirectURL)
                Else
                    HttpContext.Current.Response.Redirect("/login.aspx")
                End If

            Catch ex As System.Threading.ThreadAbortException
                ' Response.Redirect ends the request by raising ThreadAbortException. Rethrowing
                ' it keeps the general handler below from treating a normal redirect as an error
                ' and redirecting a second time.
                Throw
            Catch ex As Exception
                HttpContext.Current.Response.Redirect("/login.aspx")
            End Try


        End Sub

        ''' <summary>
        ''' Stored in HttpContext.Items, so it lasts one request and is shared by all code in that
        ''' request. When nothing is stored, the getter returns a new empty dictionary without
        ''' saving it, so changes are kept only if they are written back through the setter. Keys
        ''' are sorted as strings, not as dates.
        ''' </summary>
        Private Property DateList() As Generic.SortedDictionary(Of String, Collections.ArrayList)
            Get
                If HttpContext.Current.Items("DateList") Is Nothing Then
                    Return New Generic.SortedDictionary(Of String, Collections.ArrayList)
                Else
                    Return HttpContext.Current.Items("DateList")
                End If
            End Get
            Set(ByVal value As Generic.SortedDictionary(Of String, Collections.ArrayList))
                If HttpContext.Current.Items("DateList") Is Nothing Then
                    HttpContext.Current.Items.Add("DateList", value)
                Else
                    HttpContext.Current.Items("DateList") = value
                End If
            End Set
        End Property


        ''' <summary>
        ''' Records one loader under a date key as "HIDE" or "SHOW" followed by the loader id. For
        ''' example, Hide True with LoaderId "LOADER_5" adds "HIDELOADER_5". Entries under the same
        ''' key keep the order in which they were added.
        ''' </summary>
        Public Sub AddDateListItem(ByVal DateTime As String, ByVal LoaderId As String, ByVal Hide As Boolean)
            Dim lstDates As Generic.SortedDictionary(Of String, Collections.ArrayList) = DateList
            Dim lstLoaders As ArrayList
            If lstDates.ContainsKey(DateTime) Then
                lstLoaders = lstDates.Item(DateTime)
            Else
                lstLoaders = New ArrayList
                lstDates.Add(DateTime, lstLoaders)
            End If
            If Hide Then
                lstLoaders.Add("HIDE" & LoaderId)
            Else
                lstLoaders.Add("SHOW" & LoaderId)
            End If
            lstDates.Item(DateTime) = lstLoaders
            ' Writing back through the setter stores a dictionary that the getter has just
            ' created.
            DateList = lstDates
        End Sub
        ''' <summary>
        ''' Fills the dates dropdown and builds ShowHideControls. Item 0 shows all modules, item 1
        ''' is the current time, and each date key takes index 2 and up. A HIDE entry at index k
        ''' hides its dock when selectedIndex &gt;= k. A SHOW entry hides it when selectedIndex is
        ''' neither 0 nor &gt;= k. Example: with A at 2 showing L1 and B at 3 hiding L1, choosing 1
        ''' or 3 hides L1, while 0 or 2 shows it.
        ''' </summary>
        Private Sub Manager_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
            If DateList.Count >= 1 Then
                Dim ClientScript As String = "function ShowHideControls(dropdown){" & vbCrLf
                ' In compatibility mode the dropdown is looked up as "lstdatas".
                Dim strComp As String = IIf(AppSettings.CompatibilityMode, "lstdatas", "lstdates")

                Dim objControls As New Hashtable
                Dim bolRecursive As Boolean = False
                objControls.Add(strComp, Nothing)
                objControls.Add("lbldates", Nothing)

                Tools.GetControls(Page, objControls, bolRecursive)

                If objControls(strComp) IsNot Nothing Then
                    If objControls("lbldates") IsNot Nothing Then
                        objControls("lbldates").Visible = True
                    End If
                    Dim lstDates As System.Web.UI.WebControls.DropDownList = objControls(strComp)
                    lstDates.Items.Clear()
                    ' Starts at 2 because the two fixed items are inserted at indices 0 and 1
                    ' after this loop.
                    Dim intCounter As Int16 = 2
                    Dim DockableObjects As New Generic.Dictionary(Of String, String)
                    For Each strKey As String In DateList.Keys
                        lstDates.Items.Add(New ListItem(strKey))
                        For i As Int16 = 0 To DateList.Item(strKey).Count - 1
                            ' Removes the prefix to get the loader id that
                            ' RadDock_GetDockableObject receives.
                            Dim strLoader As String = DateList.Item(strKey)(i).ToString.Replace("HIDE", "").Replace("SHOW", "")
                            Dim objDock As String
                            If DockableObjects.ContainsKey(strLoader) Then
                                objDock = DockableObjects.Item(strLoader)
                            Else
                                ' Each distinct loader gets one variable (rdo1, rdo2 and so on),
                                ' declared and shown once before its first condition. Every call
                                ' of the function therefore shows all tracked docks and then hides
                                ' some according to the rules.
                                objDock = "rdo" & DockableObjects.Keys.Count + 1
                                DockableObjects.Add(strLoader, objDock)
                                ClientScript &= "  var " & objDock & "= RadDock_GetDockableObject('" & strLoader & "');" & vbCrLf
                                ClientScript &= "  " & objDock & ".Show();" & vbCrLf
                            End If
                            If DateList.Item(strKey)(i).ToString.StartsWith("HIDE") Then
                                ClientScript &= "  if(dropdown.selectedIndex>=" & intCounter & "){" & objDock & ".Hide();}" & vbCrLf
                            Else
                                ClientScript &= "  if(dropdown.selectedIndex!=0&&dropdown.selectedIndex<" & intCounter & "){" & objDock & ".Hide();}"
                                ClientScript &= vbCrLf
                            End If
                        Next
                        intCounter += 1
                    Next
                    ClientScript &= "}"
                    lstDates.Attributes.Add("onchange", "ShowHideControls(this);")
                    ' Inserting after the loop shifts the date items to index 2 and up, matching
                    ' the intCounter values used in the script.
                    lstDates.Items.Insert(0, MngGlossary.GetText("allmodules"))
                    ' The second item is the current server date and time in short format.
                    lstDates.Items.Insert(1, Now.ToShortDateString & " " & Now.ToShortTimeString)
                    lstDates.Visible = True
                    Page.ClientScript.RegisterClientScriptBlock(Page.GetType(), "DateChange", ClientScript, True)
                End If


            End If
        End Sub

        ''' <summary>
        ''' Saves the layout first. If either publisher-comment setting is on and the feature
        ''' identifier is licensed, the ApprovalComment.ascx control is loaded instead of
        ''' publishing. Otherwise StartPublish runs immediately.
        ''' </summary>
        Private Sub btnPublish_Click(ByVal sender As Object, ByVal e As EventArgs)

            UpdateControls("UPDATE")
            ' Or evaluates both settings. The license check runs only when at least one of them is
            ' true.
            If ([Library].Settings.GetSetting(Of Boolean)("ValdaRex.RequestPublisherComment", False) Or [Library].Settings.GetSetting(Of Boolean)("ValdaRex.RequirePublisherComment", False)) AndAlso SELVILOR.License.Manager.IsFeatureLicensed("A7642549-6E88-46ae-9C3E-F23A955A3161") Then

                ' Storing the path in LoadedControl means Manager_Load recreates the same
                ' "DynLoaded" control on later postbacks.
                LoadedControl = AppSettings.Paths.Modules & "ApprovalComment.ascx"
                Dim objControl As System.Web.UI.Control = Page.LoadControl(LoadedControl)
                objControl.ID = "DynLoaded"

                Me.Controls.Add(objControl)
            Else
                StartPublish()
            End If
        End Sub

        ''' <summary>
        ''' Chooses the route from VerifyPublishMode. AuditAndPublish publishes directly. Any other
        ''' mode starts an approval, which either completes at once (Approve) or waits. Each route
        ''' adds the watch script and a hidden 1x1 iframe that requests ReturnURL with the encrypted
        ''' result action. That iframe request runs through OnInit into LoadResult, which calls
        ''' SetPublished on this page.
        ''' </summary>
        Public Sub StartPublish()
            If Publish.VerifyPublishMode(Request.CurrentPage.Id) = Publish.PublishMode.AuditAndPublish Then
                Publish.StartPublish(Request.CurrentPage.Id)
                AddWatchScript()
                ' The iframe loads in the browser after this response, so its request is a
                ' separate page load.
                Me.Controls.Add(New LiteralControl("<iframe height=""1"" style=""visibility:hidden;"" width=""1"" scrolling=""no"" src=""" & Request.ReturnURL & "?ACTION=" & [Library].Encryption.EncNumber(RequestSettings.RequestAction.PublishEnd) & """></iframe>"))
            Else
                If Publish.StartApproval(Request.CurrentPage.Id) = Publish.ApprovalStatus.Approve Then
                    Publish.EndApproval(Request.CurrentPage.Id)
                    AddWatchScript()
                    Me.Controls.Add(New LiteralControl("<iframe height=""1"" style=""visibility:hidden;"" width=""1"" scrolling=""no"" src=""" & Request.ReturnURL & "?ACTION=" & [Library].Encryption.EncNumber(RequestSettings.RequestAction.ApproveEnd) & """></iframe>"))
                Else
                    AddWatchScript()
                    Me.Controls.Add(New LiteralControl("<iframe height=""1"" style=""visibility:hidden;"" width=""1"" scrolling=""no"" src=""" & Request.ReturnURL & "?ACTION=" & [Library].Encryption.EncNumber(RequestSettings.RequestAction.Waiting) & """></iframe>"))
                End If
            End If
        End Sub

        ''' <summary>
        ''' When UpdateApproval reports Approve, the approval is ended and a hidden iframe requests
        ''' the ApproveEnd action. Otherwise an alert shows the "approved" glossary text. No watch
        ''' script is added on this path.
        ''' </summary>
        Private Sub btnApprove_Click(ByVal sender As Object, ByVal e As EventArgs)


            If Publish.UpdateApproval(Request.CurrentPage.Id) = Publish.ApprovalStatus.Approve Then
                Publish.EndApproval(Request.CurrentPage.Id)
                Me.Controls.Add(New LiteralControl("<iframe height=""1"" style=""visibility:hidden;"" width=""1"" scrolling=""no"" src=""" & Request.ReturnURL & "?ACTION=" & [Library].Encryption.EncNumber(RequestSettings.RequestAction.ApproveEnd) & """></iframe>"))
            Else
                Me.Controls.Add(New LiteralControl("<script language=""javascript"">alert('" & MngGlossary.GetText("approved") & "');</script>"))

            End If


        End Sub

        ''' <summary>
        ''' Reads the timeout in seconds from "ValdaRex.PublishTimeout", default "10", and converts
        ''' it to milliseconds, so 10 becomes 10000. The inline script sets PagePublished when
        ''' SetPublished is called. After the timeout, it alerts the "publisherror" text unless the
        ''' flag was set.
        ''' </summary>
        Private Sub AddWatchScript()
            Dim MaxWaitTime As Int32 = [Library].Settings.GetSetting("ValdaRex.PublishTimeout", "10")

            MaxWaitTime *= 1000
            'Adds the script to monitor if the page is published or if a error happened.
            Dim script As New Text.StringBuilder
            script.AppendLine("<script type=""text/javascript"">")
            script.AppendLine("var PagePublished = false;")
            script.AppendLine(" function SetPublished(){PagePublished = true;}")
            script.Append(" function ErrorMessage(){if (PagePublished!=true){alert('")
            script.Append(MngGlossary.GetText("publisherror"))
            script.AppendLine("');}}")
            script.Append(" function StartWatch(){setTimeout(""ErrorMessage()"",")
            script.Append(MaxWaitTime)
            script.AppendLine(");}")
            script.AppendLine(" StartWatch();")
            script.AppendLine("</script>")
            Me.Controls.Add(New LiteralControl(script.ToString))
        End Sub
        ''' <summary>
        ''' Registered on the page inside the hidden iframe. parent refers to the page that holds
        ''' the watch script, and setting its flag suppresses the error alert.
        ''' </summary>
        Private Sub AddStopWatchScript()
            Dim script As String = "parent.SetPublished();" & vbCrLf
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "StopWatch", script, True)
        End Sub

        ''' <summary>
        ''' Runs on the PublishEnd, Waiting and ApproveEnd iframe requests. It registers the
        ''' stop-watch call and embeds a further hidden iframe pointing at Publish.aspx under the
        ''' templates path.
        ''' </summary>
        Private Sub LoadResult()
            AddStopWatchScript()
            Me.Controls.Add(New LiteralControl("<iframe height=""1"" style=""visibility:hidden;"" width=""1"" scrolling=""no"" src=""" & AppSettings.Paths.Templates & "Publish.aspx""></iframe>"))


        End Sub
    End Class

End Namespace
