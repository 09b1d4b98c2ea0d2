Option Strict Off
Option Explicit On


Namespace My.Resources

    '''<summary>
    '''  Uma classe de recurso de tipo de alta segurança, para pesquisar cadeias de caracteres localizadas etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Friend Class LocalGlossary

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        Friend Sub New()
            MyBase.New()
        End Sub

        '''<summary>
        '''  Retorna a instância de ResourceManager armazenada em cache usada por essa classe.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("DrataVia.ValdaRex.Management.LocalGlossary", GetType(LocalGlossary).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Substitui a propriedade CurrentUICulture do thread atual para todas as
        '''  pesquisas de recursos que usam essa classe de recurso de tipo de alta segurança.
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

        Friend Shared ReadOnly Property accreport() As String
            Get
                Return ResourceManager.GetString("accreport", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property addchild() As String
            Get
                Return ResourceManager.GetString("addchild", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property address() As String
            Get
                Return ResourceManager.GetString("address", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property addroot() As String
            Get
                Return ResourceManager.GetString("addroot", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property alertpublish() As String
            Get
                Return ResourceManager.GetString("alertpublish", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property alertpublished() As String
            Get
                Return ResourceManager.GetString("alertpublished", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property aliaswmk() As String
            Get
                Return ResourceManager.GetString("aliaswmk", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property allfromrole() As String
            Get
                Return ResourceManager.GetString("allfromrole", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property allmodules() As String
            Get
                Return ResourceManager.GetString("allmodules", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property allowdetails() As String
            Get
                Return ResourceManager.GetString("allowdetails", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property allupdates() As String
            Get
                Return ResourceManager.GetString("allupdates", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property alpha() As String
            Get
                Return ResourceManager.GetString("alpha", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property appr() As String
            Get
                Return ResourceManager.GetString("appr", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property approval() As String
            Get
                Return ResourceManager.GetString("approval", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property approved() As String
            Get
                Return ResourceManager.GetString("approved", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property arealogs() As String
            Get
                Return ResourceManager.GetString("arealogs", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property areaupdates() As String
            Get
                Return ResourceManager.GetString("areaupdates", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property audit() As String
            Get
                Return ResourceManager.GetString("audit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property basepath() As String
            Get
                Return ResourceManager.GetString("basepath", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property bgcolor() As String
            Get
                Return ResourceManager.GetString("bgcolor", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property bordercolor() As String
            Get
                Return ResourceManager.GetString("bordercolor", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property bypassapprove() As String
            Get
                Return ResourceManager.GetString("bypassapprove", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property caduser() As String
            Get
                Return ResourceManager.GetString("caduser", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cnpj() As String
            Get
                Return ResourceManager.GetString("cnpj", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property child() As String
            Get
                Return ResourceManager.GetString("child", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property children() As String
            Get
                Return ResourceManager.GetString("children", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property city() As String
            Get
                Return ResourceManager.GetString("city", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property clearcache() As String
            Get
                Return ResourceManager.GetString("clearcache", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property clicksort() As String
            Get
                Return ResourceManager.GetString("clicksort", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property clone() As String
            Get
                Return ResourceManager.GetString("clone", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property collapsed() As String
            Get
                Return ResourceManager.GetString("collapsed", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property commentneeded() As String
            Get
                Return ResourceManager.GetString("commentneeded", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property company() As String
            Get
                Return ResourceManager.GetString("company", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property compat() As String
            Get
                Return ResourceManager.GetString("compat", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property config() As String
            Get
                Return ResourceManager.GetString("config", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property configpage() As String
            Get
                Return ResourceManager.GetString("configpage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property contact() As String
            Get
                Return ResourceManager.GetString("contact", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property copyfrom() As String
            Get
                Return ResourceManager.GetString("copyfrom", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cpf() As String
            Get
                Return ResourceManager.GetString("cpf", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property create() As String
            Get
                Return ResourceManager.GetString("create", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property created() As String
            Get
                Return ResourceManager.GetString("created", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property createdate() As String
            Get
                Return ResourceManager.GetString("createdate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property createlocal() As String
            Get
                Return ResourceManager.GetString("createlocal", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property criticalerr() As String
            Get
                Return ResourceManager.GetString("criticalerr", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property currentdate() As String
            Get
                Return ResourceManager.GetString("currentdate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property currentdatetime() As String
            Get
                Return ResourceManager.GetString("currentdatetime", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property currentyear() As String
            Get
                Return ResourceManager.GetString("currentyear", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property daerror() As String
            Get
                Return ResourceManager.GetString("daerror", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property datetime() As String
            Get
                Return ResourceManager.GetString("datetime", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property decconfig() As String
            Get
                Return ResourceManager.GetString("decconfig", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property defcontainer() As String
            Get
                Return ResourceManager.GetString("defcontainer", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property deftemplate() As String
            Get
                Return ResourceManager.GetString("deftemplate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property demolic() As String
            Get
                Return ResourceManager.GetString("demolic", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property devlic() As String
            Get
                Return ResourceManager.GetString("devlic", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dissolve() As String
            Get
                Return ResourceManager.GetString("dissolve", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dynamicaccess() As String
            Get
                Return ResourceManager.GetString("dynamicaccess", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property effects() As String
            Get
                Return ResourceManager.GetString("effects", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property emaillogin() As String
            Get
                Return ResourceManager.GetString("emaillogin", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property enacccustom() As String
            Get
                Return ResourceManager.GetString("enacccustom", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property encconfig() As String
            Get
                Return ResourceManager.GetString("encconfig", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property encookie() As String
            Get
                Return ResourceManager.GetString("encookie", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property endynamic() As String
            Get
                Return ResourceManager.GetString("endynamic", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ensession() As String
            Get
                Return ResourceManager.GetString("ensession", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errareamissing() As String
            Get
                Return ResourceManager.GetString("errareamissing", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errascxformat() As String
            Get
                Return ResourceManager.GetString("errascxformat", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property erraspxformat() As String
            Get
                Return ResourceManager.GetString("erraspxformat", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errcgc() As String
            Get
                Return ResourceManager.GetString("errcgc", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errcpf() As String
            Get
                Return ResourceManager.GetString("errcpf", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errdateformat() As String
            Get
                Return ResourceManager.GetString("errdateformat", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errdelhome() As String
            Get
                Return ResourceManager.GetString("errdelhome", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errdellocation() As String
            Get
                Return ResourceManager.GetString("errdellocation", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errduparea() As String
            Get
                Return ResourceManager.GetString("errduparea", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errdupheader() As String
            Get
                Return ResourceManager.GetString("errdupheader", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errdupmodule() As String
            Get
                Return ResourceManager.GetString("errdupmodule", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errduppage() As String
            Get
                Return ResourceManager.GetString("errduppage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errdupportal() As String
            Get
                Return ResourceManager.GetString("errdupportal", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property erreditornotset() As String
            Get
                Return ResourceManager.GetString("erreditornotset", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property erremailduplicated() As String
            Get
                Return ResourceManager.GetString("erremailduplicated", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errequalschedulepage() As String
            Get
                Return ResourceManager.GetString("errequalschedulepage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errfiletype() As String
            Get
                Return ResourceManager.GetString("errfiletype", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errfolderformat() As String
            Get
                Return ResourceManager.GetString("errfolderformat", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errformat() As String
            Get
                Return ResourceManager.GetString("errformat", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errimgfiletype() As String
            Get
                Return ResourceManager.GetString("errimgfiletype", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property erriteminuse() As String
            Get
                Return ResourceManager.GetString("erriteminuse", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errload() As String
            Get
                Return ResourceManager.GetString("errload", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errlogdel() As String
            Get
                Return ResourceManager.GetString("errlogdel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errloginduplicated() As String
            Get
                Return ResourceManager.GetString("errloginduplicated", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errloginmissing() As String
            Get
                Return ResourceManager.GetString("errloginmissing", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errmembership() As String
            Get
                Return ResourceManager.GetString("errmembership", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errmingroup() As String
            Get
                Return ResourceManager.GetString("errmingroup", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errnoeditor() As String
            Get
                Return ResourceManager.GetString("errnoeditor", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errnolicmodule() As String
            Get
                Return ResourceManager.GetString("errnolicmodule", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errnotpublished() As String
            Get
                Return ResourceManager.GetString("errnotpublished", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property erroldpwd() As String
            Get
                Return ResourceManager.GetString("erroldpwd", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errpagselected() As String
            Get
                Return ResourceManager.GetString("errpagselected", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errpwd() As String
            Get
                Return ResourceManager.GetString("errpwd", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errpwdsec() As String
            Get
                Return ResourceManager.GetString("errpwdsec", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errstartend() As String
            Get
                Return ResourceManager.GetString("errstartend", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errusereditor() As String
            Get
                Return ResourceManager.GetString("errusereditor", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errwinlogonduplicated() As String
            Get
                Return ResourceManager.GetString("errwinlogonduplicated", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property eventcode() As String
            Get
                Return ResourceManager.GetString("eventcode", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property eventtype() As String
            Get
                Return ResourceManager.GetString("eventtype", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property expires() As String
            Get
                Return ResourceManager.GetString("expires", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property export() As String
            Get
                Return ResourceManager.GetString("export", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property extention() As String
            Get
                Return ResourceManager.GetString("extention", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property fade() As String
            Get
                Return ResourceManager.GetString("fade", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property filters() As String
            Get
                Return ResourceManager.GetString("filters", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property fntcolor() As String
            Get
                Return ResourceManager.GetString("fntcolor", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property generror() As String
            Get
                Return ResourceManager.GetString("generror", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property getusername() As String
            Get
                Return ResourceManager.GetString("getusername", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property getuserphone() As String
            Get
                Return ResourceManager.GetString("getuserphone", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property headerfooter() As String
            Get
                Return ResourceManager.GetString("headerfooter", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property hiderelated() As String
            Get
                Return ResourceManager.GetString("hiderelated", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property hits() As String
            Get
                Return ResourceManager.GetString("hits", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property hitsmsg() As String
            Get
                Return ResourceManager.GetString("hitsmsg", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property illegalfile() As String
            Get
                Return ResourceManager.GetString("illegalfile", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property illegalfiles() As String
            Get
                Return ResourceManager.GetString("illegalfiles", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property imagesonly() As String
            Get
                Return ResourceManager.GetString("imagesonly", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property import() As String
            Get
                Return ResourceManager.GetString("import", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property indexselector() As String
            Get
                Return ResourceManager.GetString("indexselector", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property inpage() As String
            Get
                Return ResourceManager.GetString("inpage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property insertcomment() As String
            Get
                Return ResourceManager.GetString("insertcomment", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property inset() As String
            Get
                Return ResourceManager.GetString("inset", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property interactive() As String
            Get
                Return ResourceManager.GetString("interactive", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property itemborder() As String
            Get
                Return ResourceManager.GetString("itemborder", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property itemguid() As String
            Get
                Return ResourceManager.GetString("itemguid", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property itemid() As String
            Get
                Return ResourceManager.GetString("itemid", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property itemimage() As String
            Get
                Return ResourceManager.GetString("itemimage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property itemname() As String
            Get
                Return ResourceManager.GetString("itemname", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property itemstyle() As String
            Get
                Return ResourceManager.GetString("itemstyle", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property keywords() As String
            Get
                Return ResourceManager.GetString("keywords", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property languages() As String
            Get
                Return ResourceManager.GetString("languages", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property lastactivity() As String
            Get
                Return ResourceManager.GetString("lastactivity", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property lastlocked() As String
            Get
                Return ResourceManager.GetString("lastlocked", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property lastlogin() As String
            Get
                Return ResourceManager.GetString("lastlogin", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property lastpublished() As String
            Get
                Return ResourceManager.GetString("lastpublished", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property lastpwd() As String
            Get
                Return ResourceManager.GetString("lastpwd", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property link() As String
            Get
                Return ResourceManager.GetString("link", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property loadcontrols() As String
            Get
                Return ResourceManager.GetString("loadcontrols", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property loading() As String
            Get
                Return ResourceManager.GetString("loading", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property loadto() As String
            Get
                Return ResourceManager.GetString("loadto", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property location() As String
            Get
                Return ResourceManager.GetString("location", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property locations() As String
            Get
                Return ResourceManager.GetString("locations", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property loginfailed() As String
            Get
                Return ResourceManager.GetString("loginfailed", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property loginmissing() As String
            Get
                Return ResourceManager.GetString("loginmissing", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property logintext() As String
            Get
                Return ResourceManager.GetString("logintext", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property logmessage() As String
            Get
                Return ResourceManager.GetString("logmessage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property logmessages() As String
            Get
                Return ResourceManager.GetString("logmessages", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property membership() As String
            Get
                Return ResourceManager.GetString("membership", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property menu() As String
            Get
                Return ResourceManager.GetString("menu", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property menuduplicated() As String
            Get
                Return ResourceManager.GetString("menuduplicated", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property menulogs() As String
            Get
                Return ResourceManager.GetString("menulogs", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property menus() As String
            Get
                Return ResourceManager.GetString("menus", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property message() As String
            Get
                Return ResourceManager.GetString("message", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property messages() As String
            Get
                Return ResourceManager.GetString("messages", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property metatags() As String
            Get
                Return ResourceManager.GetString("metatags", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property min3chars() As String
            Get
                Return ResourceManager.GetString("min3chars", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property mouseoff() As String
            Get
                Return ResourceManager.GetString("mouseoff", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property mouseon() As String
            Get
                Return ResourceManager.GetString("mouseon", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgand() As String
            Get
                Return ResourceManager.GetString("msgand", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgindex() As String
            Get
                Return ResourceManager.GetString("msgindex", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgnointerface() As String
            Get
                Return ResourceManager.GetString("msgnointerface", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgor() As String
            Get
                Return ResourceManager.GetString("msgor", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgselected() As String
            Get
                Return ResourceManager.GetString("msgselected", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgsure() As String
            Get
                Return ResourceManager.GetString("msgsure", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property namekey() As String
            Get
                Return ResourceManager.GetString("namekey", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ncriticalerr() As String
            Get
                Return ResourceManager.GetString("ncriticalerr", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property neighbour() As String
            Get
                Return ResourceManager.GetString("neighbour", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property newitem() As String
            Get
                Return ResourceManager.GetString("newitem", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property noeffect() As String
            Get
                Return ResourceManager.GetString("noeffect", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property noflow() As String
            Get
                Return ResourceManager.GetString("noflow", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property notitle() As String
            Get
                Return ResourceManager.GetString("notitle", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property notpublished() As String
            Get
                Return ResourceManager.GetString("notpublished", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property online() As String
            Get
                Return ResourceManager.GetString("online", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property openclick() As String
            Get
                Return ResourceManager.GetString("openclick", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property opentype() As String
            Get
                Return ResourceManager.GetString("opentype", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property outpage() As String
            Get
                Return ResourceManager.GetString("outpage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property padding() As String
            Get
                Return ResourceManager.GetString("padding", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property pageexport() As String
            Get
                Return ResourceManager.GetString("pageexport", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property pagelogs() As String
            Get
                Return ResourceManager.GetString("pagelogs", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property pagepublished() As String
            Get
                Return ResourceManager.GetString("pagepublished", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property pagertext() As String
            Get
                Return ResourceManager.GetString("pagertext", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property pagesize() As String
            Get
                Return ResourceManager.GetString("pagesize", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property parents() As String
            Get
                Return ResourceManager.GetString("parents", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property pattern() As String
            Get
                Return ResourceManager.GetString("pattern", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property patterns() As String
            Get
                Return ResourceManager.GetString("patterns", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property pendingpages() As String
            Get
                Return ResourceManager.GetString("pendingpages", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property performance() As String
            Get
                Return ResourceManager.GetString("performance", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property personalizationblock() As String
            Get
                Return ResourceManager.GetString("personalizationblock", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property phonehome() As String
            Get
                Return ResourceManager.GetString("phonehome", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property phonemobile() As String
            Get
                Return ResourceManager.GetString("phonemobile", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property phonewk() As String
            Get
                Return ResourceManager.GetString("phonewk", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property pixelate() As String
            Get
                Return ResourceManager.GetString("pixelate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property previewpage() As String
            Get
                Return ResourceManager.GetString("previewpage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property profile() As String
            Get
                Return ResourceManager.GetString("profile", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property publishdate() As String
            Get
                Return ResourceManager.GetString("publishdate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property published() As String
            Get
                Return ResourceManager.GetString("published", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property publishednok() As String
            Get
                Return ResourceManager.GetString("publishednok", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property publishedok() As String
            Get
                Return ResourceManager.GetString("publishedok", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property publisher() As String
            Get
                Return ResourceManager.GetString("publisher", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property publisherror() As String
            Get
                Return ResourceManager.GetString("publisherror", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property publishflow() As String
            Get
                Return ResourceManager.GetString("publishflow", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property qtde() As String
            Get
                Return ResourceManager.GetString("qtde", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property randombars() As String
            Get
                Return ResourceManager.GetString("randombars", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property records() As String
            Get
                Return ResourceManager.GetString("records", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property registered() As String
            Get
                Return ResourceManager.GetString("registered", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property registration() As String
            Get
                Return ResourceManager.GetString("registration", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property retrievepwd() As String
            Get
                Return ResourceManager.GetString("retrievepwd", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property retrievepwdok() As String
            Get
                Return ResourceManager.GetString("retrievepwdok", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property root() As String
            Get
                Return ResourceManager.GetString("root", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property rssdescr() As String
            Get
                Return ResourceManager.GetString("rssdescr", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property rsslist() As String
            Get
                Return ResourceManager.GetString("rsslist", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property rssobs() As String
            Get
                Return ResourceManager.GetString("rssobs", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property rsstitle() As String
            Get
                Return ResourceManager.GetString("rsstitle", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property schdepth() As String
            Get
                Return ResourceManager.GetString("schdepth", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property scheduler() As String
            Get
                Return ResourceManager.GetString("scheduler", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property schinteractive() As String
            Get
                Return ResourceManager.GetString("schinteractive", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property schkeywords() As String
            Get
                Return ResourceManager.GetString("schkeywords", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property schstatic() As String
            Get
                Return ResourceManager.GetString("schstatic", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property selcateg() As String
            Get
                Return ResourceManager.GetString("selcateg", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property selected() As String
            Get
                Return ResourceManager.GetString("selected", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property selectitem() As String
            Get
                Return ResourceManager.GetString("selectitem", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property selectorfile() As String
            Get
                Return ResourceManager.GetString("selectorfile", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property selfregister() As String
            Get
                Return ResourceManager.GetString("selfregister", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property selrolegroups() As String
            Get
                Return ResourceManager.GetString("selrolegroups", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property separator() As String
            Get
                Return ResourceManager.GetString("separator", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property shadow() As String
            Get
                Return ResourceManager.GetString("shadow", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property showprint() As String
            Get
                Return ResourceManager.GetString("showprint", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property showpublisher() As String
            Get
                Return ResourceManager.GetString("showpublisher", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property smtpnok() As String
            Get
                Return ResourceManager.GetString("smtpnok", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property somefromrole() As String
            Get
                Return ResourceManager.GetString("somefromrole", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property splogs() As String
            Get
                Return ResourceManager.GetString("splogs", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property state() As String
            Get
                Return ResourceManager.GetString("state", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property struct() As String
            Get
                Return ResourceManager.GetString("struct", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property style() As String
            Get
                Return ResourceManager.GetString("style", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property styles() As String
            Get
                Return ResourceManager.GetString("styles", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property subimage() As String
            Get
                Return ResourceManager.GetString("subimage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property testroleaccess() As String
            Get
                Return ResourceManager.GetString("testroleaccess", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property timezone() As String
            Get
                Return ResourceManager.GetString("timezone", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property tracking() As String
            Get
                Return ResourceManager.GetString("tracking", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property trackitem() As String
            Get
                Return ResourceManager.GetString("trackitem", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property trackuser() As String
            Get
                Return ResourceManager.GetString("trackuser", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property translation() As String
            Get
                Return ResourceManager.GetString("translation", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property translations() As String
            Get
                Return ResourceManager.GetString("translations", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property type() As String
            Get
                Return ResourceManager.GetString("type", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property url() As String
            Get
                Return ResourceManager.GetString("url", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property useraddress() As String
            Get
                Return ResourceManager.GetString("useraddress", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property userauthtype() As String
            Get
                Return ResourceManager.GetString("userauthtype", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property usernotclonable() As String
            Get
                Return ResourceManager.GetString("usernotclonable", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property users() As String
            Get
                Return ResourceManager.GetString("users", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property userupdates() As String
            Get
                Return ResourceManager.GetString("userupdates", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property warning() As String
            Get
                Return ResourceManager.GetString("warning", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property wipe() As String
            Get
                Return ResourceManager.GetString("wipe", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property zip() As String
            Get
                Return ResourceManager.GetString("zip", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
