Namespace My.Resources

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Friend Class Glossary

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        Friend Sub New()
            MyBase.New()
        End Sub

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("DrataVia.Globalization.Glossary", GetType(Glossary).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend Shared ReadOnly Property access() As String
            Get
                Return ResourceManager.GetString("access", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property accesscontrol() As String
            Get
                Return ResourceManager.GetString("accesscontrol", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property accessdenied() As String
            Get
                Return ResourceManager.GetString("accessdenied", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property accessgranted() As String
            Get
                Return ResourceManager.GetString("accessgranted", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property accesslist() As String
            Get
                Return ResourceManager.GetString("accesslist", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property action() As String
            Get
                Return ResourceManager.GetString("action", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property active() As String
            Get
                Return ResourceManager.GetString("active", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property add() As String
            Get
                Return ResourceManager.GetString("add", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property adminarea() As String
            Get
                Return ResourceManager.GetString("adminarea", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property administrator() As String
            Get
                Return ResourceManager.GetString("administrator", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property administrators() As String
            Get
                Return ResourceManager.GetString("administrators", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property alignment() As String
            Get
                Return ResourceManager.GetString("alignment", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property allf() As String
            Get
                Return ResourceManager.GetString("allf", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property allm() As String
            Get
                Return ResourceManager.GetString("allm", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property alter() As String
            Get
                Return ResourceManager.GetString("alter", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property anonymous() As String
            Get
                Return ResourceManager.GetString("anonymous", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property anonymoususer() As String
            Get
                Return ResourceManager.GetString("anonymoususer", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property anonymoususers() As String
            Get
                Return ResourceManager.GetString("anonymoususers", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property approval() As String
            Get
                Return ResourceManager.GetString("approval", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property approvalreport() As String
            Get
                Return ResourceManager.GetString("approvalreport", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property approve() As String
            Get
                Return ResourceManager.GetString("approve", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property approved() As String
            Get
                Return ResourceManager.GetString("approved", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property area() As String
            Get
                Return ResourceManager.GetString("area", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property areas() As String
            Get
                Return ResourceManager.GetString("areas", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property between() As String
            Get
                Return ResourceManager.GetString("between", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property birthdate() As String
            Get
                Return ResourceManager.GetString("birthdate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property blankconnection() As String
            Get
                Return ResourceManager.GetString("blankconnection", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property blocked() As String
            Get
                Return ResourceManager.GetString("blocked", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property bold() As String
            Get
                Return ResourceManager.GetString("bold", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property border() As String
            Get
                Return ResourceManager.GetString("border", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property bottom() As String
            Get
                Return ResourceManager.GetString("bottom", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property browse() As String
            Get
                Return ResourceManager.GetString("browse", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cancel() As String
            Get
                Return ResourceManager.GetString("cancel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property category() As String
            Get
                Return ResourceManager.GetString("category", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property center() As String
            Get
                Return ResourceManager.GetString("center", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property checkbox() As String
            Get
                Return ResourceManager.GetString("checkbox", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property child() As String
            Get
                Return ResourceManager.GetString("child", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property clickadd() As String
            Get
                Return ResourceManager.GetString("clickadd", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property clickaddall() As String
            Get
                Return ResourceManager.GetString("clickaddall", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property clickhere() As String
            Get
                Return ResourceManager.GetString("clickhere", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property clickremove() As String
            Get
                Return ResourceManager.GetString("clickremove", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property clickremoveall() As String
            Get
                Return ResourceManager.GetString("clickremoveall", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property close() As String
            Get
                Return ResourceManager.GetString("close", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property collapse() As String
            Get
                Return ResourceManager.GetString("collapse", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property color() As String
            Get
                Return ResourceManager.GetString("color", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property combo() As String
            Get
                Return ResourceManager.GetString("combo", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property configuration() As String
            Get
                Return ResourceManager.GetString("configuration", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property configurations() As String
            Get
                Return ResourceManager.GetString("configurations", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property configure() As String
            Get
                Return ResourceManager.GetString("configure", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property container() As String
            Get
                Return ResourceManager.GetString("container", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property content() As String
            Get
                Return ResourceManager.GetString("content", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property copy() As String
            Get
                Return ResourceManager.GetString("copy", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property create() As String
            Get
                Return ResourceManager.GetString("create", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property createmanageform() As String
            Get
                Return ResourceManager.GetString("createmanageform", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property createmanagemenu() As String
            Get
                Return ResourceManager.GetString("createmanagemenu", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property createmanagepage() As String
            Get
                Return ResourceManager.GetString("createmanagepage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property createmanageprocess() As String
            Get
                Return ResourceManager.GetString("createmanageprocess", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property creation() As String
            Get
                Return ResourceManager.GetString("creation", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property database() As String
            Get
                Return ResourceManager.GetString("database", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dateformat() As String
            Get
                Return ResourceManager.GetString("dateformat", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property datevariation() As String
            Get
                Return ResourceManager.GetString("datevariation", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property days() As String
            Get
                Return ResourceManager.GetString("days", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property delete() As String
            Get
                Return ResourceManager.GetString("delete", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property description() As String
            Get
                Return ResourceManager.GetString("description", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property details() As String
            Get
                Return ResourceManager.GetString("details", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dimentions() As String
            Get
                Return ResourceManager.GetString("dimentions", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property disable() As String
            Get
                Return ResourceManager.GetString("disable", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property disabledf() As String
            Get
                Return ResourceManager.GetString("disabledf", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property disabledm() As String
            Get
                Return ResourceManager.GetString("disabledm", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property edit() As String
            Get
                Return ResourceManager.GetString("edit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property edition() As String
            Get
                Return ResourceManager.GetString("edition", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property editlist() As String
            Get
                Return ResourceManager.GetString("editlist", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property email() As String
            Get
                Return ResourceManager.GetString("email", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property emailsent() As String
            Get
                Return ResourceManager.GetString("emailsent", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property enable() As String
            Get
                Return ResourceManager.GetString("enable", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property enabledf() As String
            Get
                Return ResourceManager.GetString("enabledf", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property enabledm() As String
            Get
                Return ResourceManager.GetString("enabledm", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property enddate() As String
            Get
                Return ResourceManager.GetString("enddate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property enter() As String
            Get
                Return ResourceManager.GetString("enter", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property enterdate() As String
            Get
                Return ResourceManager.GetString("enterdate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errconfignotfound() As String
            Get
                Return ResourceManager.GetString("errconfignotfound", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errconfirmation() As String
            Get
                Return ResourceManager.GetString("errconfirmation", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errcreatepermissionf() As String
            Get
                Return ResourceManager.GetString("errcreatepermissionf", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errcreatepermissionm() As String
            Get
                Return ResourceManager.GetString("errcreatepermissionm", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errdateformat() As String
            Get
                Return ResourceManager.GetString("errdateformat", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errdelete() As String
            Get
                Return ResourceManager.GetString("errdelete", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property erremailsend() As String
            Get
                Return ResourceManager.GetString("erremailsend", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errexists() As String
            Get
                Return ResourceManager.GetString("errexists", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errexpiredpwd() As String
            Get
                Return ResourceManager.GetString("errexpiredpwd", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errextension() As String
            Get
                Return ResourceManager.GetString("errextension", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errforbidden() As String
            Get
                Return ResourceManager.GetString("errforbidden", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errformat() As String
            Get
                Return ResourceManager.GetString("errformat", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errinsertf() As String
            Get
                Return ResourceManager.GetString("errinsertf", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errinsertm() As String
            Get
                Return ResourceManager.GetString("errinsertm", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errinsertpermissionf() As String
            Get
                Return ResourceManager.GetString("errinsertpermissionf", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errinsertpermissionm() As String
            Get
                Return ResourceManager.GetString("errinsertpermissionm", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errinvalidinfo() As String
            Get
                Return ResourceManager.GetString("errinvalidinfo", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errlistf() As String
            Get
                Return ResourceManager.GetString("errlistf", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errlistm() As String
            Get
                Return ResourceManager.GetString("errlistm", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errlogin() As String
            Get
                Return ResourceManager.GetString("errlogin", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errnotfoundf() As String
            Get
                Return ResourceManager.GetString("errnotfoundf", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errnotfoundm() As String
            Get
                Return ResourceManager.GetString("errnotfoundm", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errnumber() As String
            Get
                Return ResourceManager.GetString("errnumber", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errnumberpos() As String
            Get
                Return ResourceManager.GetString("errnumberpos", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errnumbersonly() As String
            Get
                Return ResourceManager.GetString("errnumbersonly", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errormessage() As String
            Get
                Return ResourceManager.GetString("errormessage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errortitle() As String
            Get
                Return ResourceManager.GetString("errortitle", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errpwdconf() As String
            Get
                Return ResourceManager.GetString("errpwdconf", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errread() As String
            Get
                Return ResourceManager.GetString("errread", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errreqlogin() As String
            Get
                Return ResourceManager.GetString("errreqlogin", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errreqpassword() As String
            Get
                Return ResourceManager.GetString("errreqpassword", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errselectf() As String
            Get
                Return ResourceManager.GetString("errselectf", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errselectm() As String
            Get
                Return ResourceManager.GetString("errselectm", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errupdatef() As String
            Get
                Return ResourceManager.GetString("errupdatef", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errupdatem() As String
            Get
                Return ResourceManager.GetString("errupdatem", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errusergroup() As String
            Get
                Return ResourceManager.GetString("errusergroup", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errvaliddate() As String
            Get
                Return ResourceManager.GetString("errvaliddate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errwrite() As String
            Get
                Return ResourceManager.GetString("errwrite", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property expand() As String
            Get
                Return ResourceManager.GetString("expand", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property export() As String
            Get
                Return ResourceManager.GetString("export", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property file() As String
            Get
                Return ResourceManager.GetString("file", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property files() As String
            Get
                Return ResourceManager.GetString("files", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property filetype() As String
            Get
                Return ResourceManager.GetString("filetype", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property folder() As String
            Get
                Return ResourceManager.GetString("folder", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property folders() As String
            Get
                Return ResourceManager.GetString("folders", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property font() As String
            Get
                Return ResourceManager.GetString("font", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property from() As String
            Get
                Return ResourceManager.GetString("from", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property group() As String
            Get
                Return ResourceManager.GetString("group", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property groups() As String
            Get
                Return ResourceManager.GetString("groups", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property groupsaccess() As String
            Get
                Return ResourceManager.GetString("groupsaccess", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property groupsedit() As String
            Get
                Return ResourceManager.GetString("groupsedit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property height() As String
            Get
                Return ResourceManager.GetString("height", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property hello() As String
            Get
                Return ResourceManager.GetString("hello", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property help() As String
            Get
                Return ResourceManager.GetString("help", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property homepage() As String
            Get
                Return ResourceManager.GetString("homepage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property horizontal() As String
            Get
                Return ResourceManager.GetString("horizontal", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property id() As String
            Get
                Return ResourceManager.GetString("id", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property image() As String
            Get
                Return ResourceManager.GetString("image", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property inactive() As String
            Get
                Return ResourceManager.GetString("inactive", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property information() As String
            Get
                Return ResourceManager.GetString("information", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property informations() As String
            Get
                Return ResourceManager.GetString("informations", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property insert() As String
            Get
                Return ResourceManager.GetString("insert", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property italic() As String
            Get
                Return ResourceManager.GetString("italic", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property item() As String
            Get
                Return ResourceManager.GetString("item", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property itemguid() As String
            Get
                Return ResourceManager.GetString("itemguid", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property items() As String
            Get
                Return ResourceManager.GetString("items", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property keepconnected() As String
            Get
                Return ResourceManager.GetString("keepconnected", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property layout() As String
            Get
                Return ResourceManager.GetString("layout", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property leavedate() As String
            Get
                Return ResourceManager.GetString("leavedate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property left() As String
            Get
                Return ResourceManager.GetString("left", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property list() As String
            Get
                Return ResourceManager.GetString("list", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property litMsgPaginas() As String
            Get
                Return ResourceManager.GetString("litMsgPaginas", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property loading() As String
            Get
                Return ResourceManager.GetString("loading", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property localonly() As String
            Get
                Return ResourceManager.GetString("localonly", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property lock() As String
            Get
                Return ResourceManager.GetString("lock", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property locked() As String
            Get
                Return ResourceManager.GetString("locked", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property lockedf() As String
            Get
                Return ResourceManager.GetString("lockedf", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property lockedm() As String
            Get
                Return ResourceManager.GetString("lockedm", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property login() As String
            Get
                Return ResourceManager.GetString("login", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property loginexists() As String
            Get
                Return ResourceManager.GetString("loginexists", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property logoff() As String
            Get
                Return ResourceManager.GetString("logoff", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property maximize() As String
            Get
                Return ResourceManager.GetString("maximize", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property maxitensreached() As String
            Get
                Return ResourceManager.GetString("maxitensreached", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property metadata() As String
            Get
                Return ResourceManager.GetString("metadata", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property metadatapl() As String
            Get
                Return ResourceManager.GetString("metadatapl", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property middle() As String
            Get
                Return ResourceManager.GetString("middle", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property minimize() As String
            Get
                Return ResourceManager.GetString("minimize", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property month01() As String
            Get
                Return ResourceManager.GetString("month01", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property month02() As String
            Get
                Return ResourceManager.GetString("month02", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property month03() As String
            Get
                Return ResourceManager.GetString("month03", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property month04() As String
            Get
                Return ResourceManager.GetString("month04", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property month05() As String
            Get
                Return ResourceManager.GetString("month05", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property month06() As String
            Get
                Return ResourceManager.GetString("month06", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property month07() As String
            Get
                Return ResourceManager.GetString("month07", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property month08() As String
            Get
                Return ResourceManager.GetString("month08", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property month09() As String
            Get
                Return ResourceManager.GetString("month09", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property month10() As String
            Get
                Return ResourceManager.GetString("month10", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property month11() As String
            Get
                Return ResourceManager.GetString("month11", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property month12() As String
            Get
                Return ResourceManager.GetString("month12", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property mouse() As String
            Get
                Return ResourceManager.GetString("mouse", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property movedown() As String
            Get
                Return ResourceManager.GetString("movedown", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property moveleft() As String
            Get
                Return ResourceManager.GetString("moveleft", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property moveright() As String
            Get
                Return ResourceManager.GetString("moveright", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property moveup() As String
            Get
                Return ResourceManager.GetString("moveup", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgalias() As String
            Get
                Return ResourceManager.GetString("msgalias", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgand() As String
            Get
                Return ResourceManager.GetString("msgand", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgclicktocreatef() As String
            Get
                Return ResourceManager.GetString("msgclicktocreatef", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgclicktocreatem() As String
            Get
                Return ResourceManager.GetString("msgclicktocreatem", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgconfig() As String
            Get
                Return ResourceManager.GetString("msgconfig", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgdate() As String
            Get
                Return ResourceManager.GetString("msgdate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgdates() As String
            Get
                Return ResourceManager.GetString("msgdates", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgdeletof() As String
            Get
                Return ResourceManager.GetString("msgdeletof", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgdeletokm() As String
            Get
                Return ResourceManager.GetString("msgdeletokm", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgin() As String
            Get
                Return ResourceManager.GetString("msgin", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msginsertedokf() As String
            Get
                Return ResourceManager.GetString("msginsertedokf", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msginsertedokm() As String
            Get
                Return ResourceManager.GetString("msginsertedokm", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msginvalid() As String
            Get
                Return ResourceManager.GetString("msginvalid", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msglinkforms() As String
            Get
                Return ResourceManager.GetString("msglinkforms", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msglinkmenus() As String
            Get
                Return ResourceManager.GetString("msglinkmenus", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msglinkprocess() As String
            Get
                Return ResourceManager.GetString("msglinkprocess", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msglist() As String
            Get
                Return ResourceManager.GetString("msglist", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msglogin() As String
            Get
                Return ResourceManager.GetString("msglogin", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgmodule() As String
            Get
                Return ResourceManager.GetString("msgmodule", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgmodules() As String
            Get
                Return ResourceManager.GetString("msgmodules", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgor() As String
            Get
                Return ResourceManager.GetString("msgor", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgselect() As String
            Get
                Return ResourceManager.GetString("msgselect", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgselectf() As String
            Get
                Return ResourceManager.GetString("msgselectf", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgselectm() As String
            Get
                Return ResourceManager.GetString("msgselectm", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgsepfields() As String
            Get
                Return ResourceManager.GetString("msgsepfields", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgsuredaterange() As String
            Get
                Return ResourceManager.GetString("msgsuredaterange", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgsuref() As String
            Get
                Return ResourceManager.GetString("msgsuref", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgsurefp() As String
            Get
                Return ResourceManager.GetString("msgsurefp", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgsurem() As String
            Get
                Return ResourceManager.GetString("msgsurem", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgsuremp() As String
            Get
                Return ResourceManager.GetString("msgsuremp", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgtitlef() As String
            Get
                Return ResourceManager.GetString("msgtitlef", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgtitlem() As String
            Get
                Return ResourceManager.GetString("msgtitlem", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgto() As String
            Get
                Return ResourceManager.GetString("msgto", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgupdateokf() As String
            Get
                Return ResourceManager.GetString("msgupdateokf", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgupdateokm() As String
            Get
                Return ResourceManager.GetString("msgupdateokm", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgvaluef() As String
            Get
                Return ResourceManager.GetString("msgvaluef", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgvaluem() As String
            Get
                Return ResourceManager.GetString("msgvaluem", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgwhatyouwant() As String
            Get
                Return ResourceManager.GetString("msgwhatyouwant", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgwith() As String
            Get
                Return ResourceManager.GetString("msgwith", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property name() As String
            Get
                Return ResourceManager.GetString("name", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property newf() As String
            Get
                Return ResourceManager.GetString("newf", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property newm() As String
            Get
                Return ResourceManager.GetString("newm", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property newpwd() As String
            Get
                Return ResourceManager.GetString("newpwd", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property newpwdconf() As String
            Get
                Return ResourceManager.GetString("newpwdconf", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property nextf() As String
            Get
                Return ResourceManager.GetString("nextf", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property nextm() As String
            Get
                Return ResourceManager.GetString("nextm", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property no() As String
            Get
                Return ResourceManager.GetString("no", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property noaccess() As String
            Get
                Return ResourceManager.GetString("noaccess", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property nopwdhint() As String
            Get
                Return ResourceManager.GetString("nopwdhint", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property norestriction() As String
            Get
                Return ResourceManager.GetString("norestriction", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property numeric() As String
            Get
                Return ResourceManager.GetString("numeric", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ok() As String
            Get
                Return ResourceManager.GetString("ok", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property onlineusers() As String
            Get
                Return ResourceManager.GetString("onlineusers", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property orientation() As String
            Get
                Return ResourceManager.GetString("orientation", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property origin() As String
            Get
                Return ResourceManager.GetString("origin", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property page() As String
            Get
                Return ResourceManager.GetString("page", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property pages() As String
            Get
                Return ResourceManager.GetString("pages", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property parameters() As String
            Get
                Return ResourceManager.GetString("parameters", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property password() As String
            Get
                Return ResourceManager.GetString("password", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property pendingpages() As String
            Get
                Return ResourceManager.GetString("pendingpages", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property percent() As String
            Get
                Return ResourceManager.GetString("percent", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property photo() As String
            Get
                Return ResourceManager.GetString("photo", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property pinoff() As String
            Get
                Return ResourceManager.GetString("pinoff", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property pinon() As String
            Get
                Return ResourceManager.GetString("pinon", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property points() As String
            Get
                Return ResourceManager.GetString("points", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property portal() As String
            Get
                Return ResourceManager.GetString("portal", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property portals() As String
            Get
                Return ResourceManager.GetString("portals", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property position() As String
            Get
                Return ResourceManager.GetString("position", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property positioning() As String
            Get
                Return ResourceManager.GetString("positioning", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property preview() As String
            Get
                Return ResourceManager.GetString("preview", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property previous() As String
            Get
                Return ResourceManager.GetString("previous", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property profile() As String
            Get
                Return ResourceManager.GetString("profile", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property profiles() As String
            Get
                Return ResourceManager.GetString("profiles", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property properties() As String
            Get
                Return ResourceManager.GetString("properties", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property publish() As String
            Get
                Return ResourceManager.GetString("publish", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property published() As String
            Get
                Return ResourceManager.GetString("published", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property pwdexpires() As String
            Get
                Return ResourceManager.GetString("pwdexpires", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property pwdreset() As String
            Get
                Return ResourceManager.GetString("pwdreset", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property pwdresettip() As String
            Get
                Return ResourceManager.GetString("pwdresettip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property pwdsendemail() As String
            Get
                Return ResourceManager.GetString("pwdsendemail", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property quantity() As String
            Get
                Return ResourceManager.GetString("quantity", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property radio() As String
            Get
                Return ResourceManager.GetString("radio", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property record() As String
            Get
                Return ResourceManager.GetString("record", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property records() As String
            Get
                Return ResourceManager.GetString("records", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property refresh() As String
            Get
                Return ResourceManager.GetString("refresh", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property regexp() As String
            Get
                Return ResourceManager.GetString("regexp", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property regexppl() As String
            Get
                Return ResourceManager.GetString("regexppl", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property register() As String
            Get
                Return ResourceManager.GetString("register", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property registeredusers() As String
            Get
                Return ResourceManager.GetString("registeredusers", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property regpassword() As String
            Get
                Return ResourceManager.GetString("regpassword", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property release() As String
            Get
                Return ResourceManager.GetString("release", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property reload() As String
            Get
                Return ResourceManager.GetString("reload", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property rememberpwd() As String
            Get
                Return ResourceManager.GetString("rememberpwd", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property remove() As String
            Get
                Return ResourceManager.GetString("remove", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property removeall() As String
            Get
                Return ResourceManager.GetString("removeall", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property required() As String
            Get
                Return ResourceManager.GetString("required", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property requiredpl() As String
            Get
                Return ResourceManager.GetString("requiredpl", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property reservedname() As String
            Get
                Return ResourceManager.GetString("reservedname", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property restore() As String
            Get
                Return ResourceManager.GetString("restore", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property revision() As String
            Get
                Return ResourceManager.GetString("revision", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property right() As String
            Get
                Return ResourceManager.GetString("right", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property rolegroups() As String
            Get
                Return ResourceManager.GetString("rolegroups", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property roles() As String
            Get
                Return ResourceManager.GetString("roles", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property save() As String
            Get
                Return ResourceManager.GetString("save", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property saveconfig() As String
            Get
                Return ResourceManager.GetString("saveconfig", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property search() As String
            Get
                Return ResourceManager.GetString("search", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property selfregister() As String
            Get
                Return ResourceManager.GetString("selfregister", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property server() As String
            Get
                Return ResourceManager.GetString("server", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property settings() As String
            Get
                Return ResourceManager.GetString("settings", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property site() As String
            Get
                Return ResourceManager.GetString("site", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sites() As String
            Get
                Return ResourceManager.GetString("sites", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property size() As String
            Get
                Return ResourceManager.GetString("size", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property startdate() As String
            Get
                Return ResourceManager.GetString("startdate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property status() As String
            Get
                Return ResourceManager.GetString("status", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strculture() As String
            Get
                Return ResourceManager.GetString("strculture", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property subcategory() As String
            Get
                Return ResourceManager.GetString("subcategory", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property subportal() As String
            Get
                Return ResourceManager.GetString("subportal", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property subportals() As String
            Get
                Return ResourceManager.GetString("subportals", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property superuser() As String
            Get
                Return ResourceManager.GetString("superuser", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property system() As String
            Get
                Return ResourceManager.GetString("system", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property template() As String
            Get
                Return ResourceManager.GetString("template", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property test() As String
            Get
                Return ResourceManager.GetString("test", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property text() As String
            Get
                Return ResourceManager.GetString("text", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property time() As String
            Get
                Return ResourceManager.GetString("time", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property timezone() As String
            Get
                Return ResourceManager.GetString("timezone", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property title() As String
            Get
                Return ResourceManager.GetString("title", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property top() As String
            Get
                Return ResourceManager.GetString("top", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property total() As String
            Get
                Return ResourceManager.GetString("total", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property transition() As String
            Get
                Return ResourceManager.GetString("transition", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property underconstruction() As String
            Get
                Return ResourceManager.GetString("underconstruction", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property underline() As String
            Get
                Return ResourceManager.GetString("underline", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property undo() As String
            Get
                Return ResourceManager.GetString("undo", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property unlock() As String
            Get
                Return ResourceManager.GetString("unlock", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property unlockedf() As String
            Get
                Return ResourceManager.GetString("unlockedf", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property unlockedm() As String
            Get
                Return ResourceManager.GetString("unlockedm", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property update() As String
            Get
                Return ResourceManager.GetString("update", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property usedefaultf() As String
            Get
                Return ResourceManager.GetString("usedefaultf", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property usedefaultm() As String
            Get
                Return ResourceManager.GetString("usedefaultm", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property user() As String
            Get
                Return ResourceManager.GetString("user", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property userblocked() As String
            Get
                Return ResourceManager.GetString("userblocked", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property useremailnotfound() As String
            Get
                Return ResourceManager.GetString("useremailnotfound", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property userexpires() As String
            Get
                Return ResourceManager.GetString("userexpires", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property users() As String
            Get
                Return ResourceManager.GetString("users", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property value() As String
            Get
                Return ResourceManager.GetString("value", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property values() As String
            Get
                Return ResourceManager.GetString("values", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property vertical() As String
            Get
                Return ResourceManager.GetString("vertical", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property width() As String
            Get
                Return ResourceManager.GetString("width", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property winblank() As String
            Get
                Return ResourceManager.GetString("winblank", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property winframe() As String
            Get
                Return ResourceManager.GetString("winframe", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property winlogin() As String
            Get
                Return ResourceManager.GetString("winlogin", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property winparent() As String
            Get
                Return ResourceManager.GetString("winparent", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property winpopupframe() As String
            Get
                Return ResourceManager.GetString("winpopupframe", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property winroot() As String
            Get
                Return ResourceManager.GetString("winroot", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property winself() As String
            Get
                Return ResourceManager.GetString("winself", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property writelog() As String
            Get
                Return ResourceManager.GetString("writelog", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property yes() As String
            Get
                Return ResourceManager.GetString("yes", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property yesno() As String
            Get
                Return ResourceManager.GetString("yesno", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
