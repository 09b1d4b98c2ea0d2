Namespace My.Resources

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "18.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Friend Class LocalGlossary

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        Friend Sub New()
        End Sub

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("DrataVia.WFWorkflow.Modules.Domain.LocalGlossary", GetType(LocalGlossary).Assembly)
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

        Friend Shared ReadOnly Property _error() As String
            Get
                Return ResourceManager.GetString("_error", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property access() As String
            Get
                Return ResourceManager.GetString("access", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property activitynamerequired() As String
            Get
                Return ResourceManager.GetString("activitynamerequired", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property add() As String
            Get
                Return ResourceManager.GetString("add", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property addattachment() As String
            Get
                Return ResourceManager.GetString("addattachment", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property addcondition() As String
            Get
                Return ResourceManager.GetString("addcondition", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property addelse() As String
            Get
                Return ResourceManager.GetString("addelse", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property addexec() As String
            Get
                Return ResourceManager.GetString("addexec", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property addnew() As String
            Get
                Return ResourceManager.GetString("addnew", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property addparam() As String
            Get
                Return ResourceManager.GetString("addparam", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property addprocparam() As String
            Get
                Return ResourceManager.GetString("addprocparam", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property allowappend() As String
            Get
                Return ResourceManager.GetString("allowappend", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property allowcontentedit() As String
            Get
                Return ResourceManager.GetString("allowcontentedit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property allowempty() As String
            Get
                Return ResourceManager.GetString("allowempty", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property allsteps() As String
            Get
                Return ResourceManager.GetString("allsteps", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property alterarnivelxml() As String
            Get
                Return ResourceManager.GetString("alterarnivelxml", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property attachment() As String
            Get
                Return ResourceManager.GetString("attachment", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property attachments() As String
            Get
                Return ResourceManager.GetString("attachments", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property attalias() As String
            Get
                Return ResourceManager.GetString("attalias", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property attctt() As String
            Get
                Return ResourceManager.GetString("attctt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property attprop() As String
            Get
                Return ResourceManager.GetString("attprop", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property atttype() As String
            Get
                Return ResourceManager.GetString("atttype", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property base64filename() As String
            Get
                Return ResourceManager.GetString("base64filename", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property base64format() As String
            Get
                Return ResourceManager.GetString("base64format", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property basicauthentication() As String
            Get
                Return ResourceManager.GetString("basicauthentication", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cancel() As String
            Get
                Return ResourceManager.GetString("cancel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cancelall() As String
            Get
                Return ResourceManager.GetString("cancelall", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cancelallsp() As String
            Get
                Return ResourceManager.GetString("cancelallsp", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cancelcond() As String
            Get
                Return ResourceManager.GetString("cancelcond", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cancelled() As String
            Get
                Return ResourceManager.GetString("cancelled", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cancelsome() As String
            Get
                Return ResourceManager.GetString("cancelsome", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cancelstep() As String
            Get
                Return ResourceManager.GetString("cancelstep", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property certificate() As String
            Get
                Return ResourceManager.GetString("certificate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cfgpdffile() As String
            Get
                Return ResourceManager.GetString("cfgpdffile", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property checkurl() As String
            Get
                Return ResourceManager.GetString("checkurl", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property clearwsdl() As String
            Get
                Return ResourceManager.GetString("clearwsdl", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property codeCompile() As String
            Get
                Return ResourceManager.GetString("codeCompile", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property codeLanguage() As String
            Get
                Return ResourceManager.GetString("codeLanguage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property codeReturn() As String
            Get
                Return ResourceManager.GetString("codeReturn", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property codeSaveClose() As String
            Get
                Return ResourceManager.GetString("codeSaveClose", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property codeTest() As String
            Get
                Return ResourceManager.GetString("codeTest", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property columnconfig() As String
            Get
                Return ResourceManager.GetString("columnconfig", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property columncountinconsistency() As String
            Get
                Return ResourceManager.GetString("columncountinconsistency", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property columnnumbernotfound() As String
            Get
                Return ResourceManager.GetString("columnnumbernotfound", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property columnnumberstoimport() As String
            Get
                Return ResourceManager.GetString("columnnumberstoimport", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property comment() As String
            Get
                Return ResourceManager.GetString("comment", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property condand() As String
            Get
                Return ResourceManager.GetString("condand", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property conddiff() As String
            Get
                Return ResourceManager.GetString("conddiff", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property condequal() As String
            Get
                Return ResourceManager.GetString("condequal", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property conderr() As String
            Get
                Return ResourceManager.GetString("conderr", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property condexec() As String
            Get
                Return ResourceManager.GetString("condexec", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property condextnm() As String
            Get
                Return ResourceManager.GetString("condextnm", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property condfrom() As String
            Get
                Return ResourceManager.GetString("condfrom", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property condgrt() As String
            Get
                Return ResourceManager.GetString("condgrt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property condgrteq() As String
            Get
                Return ResourceManager.GetString("condgrteq", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property condif() As String
            Get
                Return ResourceManager.GetString("condif", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property condinvpart() As String
            Get
                Return ResourceManager.GetString("condinvpart", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property condis() As String
            Get
                Return ResourceManager.GetString("condis", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property condition() As String
            Get
                Return ResourceManager.GetString("condition", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property conditions() As String
            Get
                Return ResourceManager.GetString("conditions", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property condlss() As String
            Get
                Return ResourceManager.GetString("condlss", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property condlsseq() As String
            Get
                Return ResourceManager.GetString("condlsseq", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property condmissdf() As String
            Get
                Return ResourceManager.GetString("condmissdf", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property condneeded() As String
            Get
                Return ResourceManager.GetString("condneeded", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property condnexec() As String
            Get
                Return ResourceManager.GetString("condnexec", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property condnprov() As String
            Get
                Return ResourceManager.GetString("condnprov", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property condor() As String
            Get
                Return ResourceManager.GetString("condor", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property condprov() As String
            Get
                Return ResourceManager.GetString("condprov", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property condthen() As String
            Get
                Return ResourceManager.GetString("condthen", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property condto() As String
            Get
                Return ResourceManager.GetString("condto", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property condvalue() As String
            Get
                Return ResourceManager.GetString("condvalue", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property configprop() As String
            Get
                Return ResourceManager.GetString("configprop", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property configuraruseragent() As String
            Get
                Return ResourceManager.GetString("configuraruseragent", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property configurations() As String
            Get
                Return ResourceManager.GetString("configurations", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property confirmRemoveFileUpload() As String
            Get
                Return ResourceManager.GetString("confirmRemoveFileUpload", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property confirmReplaceFileUpload() As String
            Get
                Return ResourceManager.GetString("confirmReplaceFileUpload", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property connection() As String
            Get
                Return ResourceManager.GetString("connection", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property contactpm() As String
            Get
                Return ResourceManager.GetString("contactpm", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property content() As String
            Get
                Return ResourceManager.GetString("content", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property createattached() As String
            Get
                Return ResourceManager.GetString("createattached", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property createattignore() As String
            Get
                Return ResourceManager.GetString("createattignore", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property createitem() As String
            Get
                Return ResourceManager.GetString("createitem", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property custom() As String
            Get
                Return ResourceManager.GetString("custom", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property customheader() As String
            Get
                Return ResourceManager.GetString("customheader", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dataacquired() As String
            Get
                Return ResourceManager.GetString("dataacquired", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property deadline() As String
            Get
                Return ResourceManager.GetString("deadline", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property deadlinecreated() As String
            Get
                Return ResourceManager.GetString("deadlinecreated", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property deadlinenreq() As String
            Get
                Return ResourceManager.GetString("deadlinenreq", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property deadlinereq() As String
            Get
                Return ResourceManager.GetString("deadlinereq", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property defaultValue() As String
            Get
                Return ResourceManager.GetString("defaultValue", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property deletecond() As String
            Get
                Return ResourceManager.GetString("deletecond", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property depextdata() As String
            Get
                Return ResourceManager.GetString("depextdata", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property depextproc() As String
            Get
                Return ResourceManager.GetString("depextproc", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property deppdfgen() As String
            Get
                Return ResourceManager.GetString("deppdfgen", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property depproc() As String
            Get
                Return ResourceManager.GetString("depproc", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property deprest() As String
            Get
                Return ResourceManager.GetString("deprest", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property depsoap() As String
            Get
                Return ResourceManager.GetString("depsoap", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property description() As String
            Get
                Return ResourceManager.GetString("description", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property duphier() As String
            Get
                Return ResourceManager.GetString("duphier", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dynamic() As String
            Get
                Return ResourceManager.GetString("dynamic", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dynamicload() As String
            Get
                Return ResourceManager.GetString("dynamicload", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dynfilter() As String
            Get
                Return ResourceManager.GetString("dynfilter", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property editcond() As String
            Get
                Return ResourceManager.GetString("editcond", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property emailmeetingsent() As String
            Get
                Return ResourceManager.GetString("emailmeetingsent", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property emailsent() As String
            Get
                Return ResourceManager.GetString("emailsent", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ending() As String
            Get
                Return ResourceManager.GetString("ending", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property erralias() As String
            Get
                Return ResourceManager.GetString("erralias", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property erranswer() As String
            Get
                Return ResourceManager.GetString("erranswer", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errconnection() As String
            Get
                Return ResourceManager.GetString("errconnection", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errdeadelinedate() As String
            Get
                Return ResourceManager.GetString("errdeadelinedate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errenddate() As String
            Get
                Return ResourceManager.GetString("errenddate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errextention() As String
            Get
                Return ResourceManager.GetString("errextention", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errextinactive() As String
            Get
                Return ResourceManager.GetString("errextinactive", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errextnotfound() As String
            Get
                Return ResourceManager.GetString("errextnotfound", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errhier() As String
            Get
                Return ResourceManager.GetString("errhier", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errnoentry() As String
            Get
                Return ResourceManager.GetString("errnoentry", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errparammissing() As String
            Get
                Return ResourceManager.GetString("errparammissing", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errprocload() As String
            Get
                Return ResourceManager.GetString("errprocload", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errstartdate() As String
            Get
                Return ResourceManager.GetString("errstartdate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errtextmissing() As String
            Get
                Return ResourceManager.GetString("errtextmissing", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errurlincorrectformat() As String
            Get
                Return ResourceManager.GetString("errurlincorrectformat", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errvaluemissing() As String
            Get
                Return ResourceManager.GetString("errvaluemissing", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errwebserviceformatexception() As String
            Get
                Return ResourceManager.GetString("errwebserviceformatexception", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property etapaslist() As String
            Get
                Return ResourceManager.GetString("etapaslist", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property excelimporter() As String
            Get
                Return ResourceManager.GetString("excelimporter", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property exec() As String
            Get
                Return ResourceManager.GetString("exec", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property execafter() As String
            Get
                Return ResourceManager.GetString("execafter", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property execbefore() As String
            Get
                Return ResourceManager.GetString("execbefore", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property execextdata() As String
            Get
                Return ResourceManager.GetString("execextdata", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property execextproc() As String
            Get
                Return ResourceManager.GetString("execextproc", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property execpdfgen() As String
            Get
                Return ResourceManager.GetString("execpdfgen", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property execproc() As String
            Get
                Return ResourceManager.GetString("execproc", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property execrest() As String
            Get
                Return ResourceManager.GetString("execrest", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property execsoap() As String
            Get
                Return ResourceManager.GetString("execsoap", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property existingitem() As String
            Get
                Return ResourceManager.GetString("existingitem", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property exitas() As String
            Get
                Return ResourceManager.GetString("exitas", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property expectedret() As String
            Get
                Return ResourceManager.GetString("expectedret", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property expression() As String
            Get
                Return ResourceManager.GetString("expression", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property extdata() As String
            Get
                Return ResourceManager.GetString("extdata", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property extention() As String
            Get
                Return ResourceManager.GetString("extention", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property externalcalled() As String
            Get
                Return ResourceManager.GetString("externalcalled", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property externalflow() As String
            Get
                Return ResourceManager.GetString("externalflow", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property externalloopcancelled() As String
            Get
                Return ResourceManager.GetString("externalloopcancelled", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property extpdffile() As String
            Get
                Return ResourceManager.GetString("extpdffile", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property fields() As String
            Get
                Return ResourceManager.GetString("fields", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property file() As String
            Get
                Return ResourceManager.GetString("file", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property filemissing() As String
            Get
                Return ResourceManager.GetString("filemissing", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property filespath() As String
            Get
                Return ResourceManager.GetString("filespath", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property filestext() As String
            Get
                Return ResourceManager.GetString("filestext", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property fileuploaded() As String
            Get
                Return ResourceManager.GetString("fileuploaded", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property filter() As String
            Get
                Return ResourceManager.GetString("filter", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property filteradd() As String
            Get
                Return ResourceManager.GetString("filteradd", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property filterformat() As String
            Get
                Return ResourceManager.GetString("filterformat", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property filters() As String
            Get
                Return ResourceManager.GetString("filters", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property filterstep() As String
            Get
                Return ResourceManager.GetString("filterstep", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property filtertype() As String
            Get
                Return ResourceManager.GetString("filtertype", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property filteruse() As String
            Get
                Return ResourceManager.GetString("filteruse", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property fixed() As String
            Get
                Return ResourceManager.GetString("fixed", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property hier() As String
            Get
                Return ResourceManager.GetString("hier", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property hieradded() As String
            Get
                Return ResourceManager.GetString("hieradded", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property httpStatusInvalid() As String
            Get
                Return ResourceManager.GetString("httpStatusInvalid", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property httpStatusRangeIncorrect() As String
            Get
                Return ResourceManager.GetString("httpStatusRangeIncorrect", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ignorereturn() As String
            Get
                Return ResourceManager.GetString("ignorereturn", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property impfile() As String
            Get
                Return ResourceManager.GetString("impfile", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property importeddata() As String
            Get
                Return ResourceManager.GetString("importeddata", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property impxls() As String
            Get
                Return ResourceManager.GetString("impxls", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property includedate() As String
            Get
                Return ResourceManager.GetString("includedate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property includeelse() As String
            Get
                Return ResourceManager.GetString("includeelse", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property informdeadlines() As String
            Get
                Return ResourceManager.GetString("informdeadlines", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property invalidemail() As String
            Get
                Return ResourceManager.GetString("invalidemail", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property invalidenddate() As String
            Get
                Return ResourceManager.GetString("invalidenddate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property invalidexpr() As String
            Get
                Return ResourceManager.GetString("invalidexpr", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property invalidstartdate() As String
            Get
                Return ResourceManager.GetString("invalidstartdate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property itemcreation() As String
            Get
                Return ResourceManager.GetString("itemcreation", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property itemid() As String
            Get
                Return ResourceManager.GetString("itemid", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property itemtype() As String
            Get
                Return ResourceManager.GetString("itemtype", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property keepexec() As String
            Get
                Return ResourceManager.GetString("keepexec", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property keepsame() As String
            Get
                Return ResourceManager.GetString("keepsame", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property keepsamerestart() As String
            Get
                Return ResourceManager.GetString("keepsamerestart", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property keepsamewithsteps() As String
            Get
                Return ResourceManager.GetString("keepsamewithsteps", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property loading() As String
            Get
                Return ResourceManager.GetString("loading", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property loadpdffile() As String
            Get
                Return ResourceManager.GetString("loadpdffile", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property loadproc() As String
            Get
                Return ResourceManager.GetString("loadproc", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property loadwsdl() As String
            Get
                Return ResourceManager.GetString("loadwsdl", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property location() As String
            Get
                Return ResourceManager.GetString("location", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property locationmissing() As String
            Get
                Return ResourceManager.GetString("locationmissing", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property loopattachment() As String
            Get
                Return ResourceManager.GetString("loopattachment", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property management() As String
            Get
                Return ResourceManager.GetString("management", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property maxloopitems() As String
            Get
                Return ResourceManager.GetString("maxloopitems", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property message() As String
            Get
                Return ResourceManager.GetString("message", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property method() As String
            Get
                Return ResourceManager.GetString("method", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property missingentry() As String
            Get
                Return ResourceManager.GetString("missingentry", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property missingexectype() As String
            Get
                Return ResourceManager.GetString("missingexectype", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property missingitemcode() As String
            Get
                Return ResourceManager.GetString("missingitemcode", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property missingvalue() As String
            Get
                Return ResourceManager.GetString("missingvalue", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property movefile() As String
            Get
                Return ResourceManager.GetString("movefile", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgdata() As String
            Get
                Return ResourceManager.GetString("msgdata", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgexec() As String
            Get
                Return ResourceManager.GetString("msgexec", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgfeed() As String
            Get
                Return ResourceManager.GetString("msgfeed", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgform() As String
            Get
                Return ResourceManager.GetString("msgform", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgis() As String
            Get
                Return ResourceManager.GetString("msgis", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgitem() As String
            Get
                Return ResourceManager.GetString("msgitem", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgreq() As String
            Get
                Return ResourceManager.GetString("msgreq", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgvalue() As String
            Get
                Return ResourceManager.GetString("msgvalue", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property multiplehier() As String
            Get
                Return ResourceManager.GetString("multiplehier", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property name() As String
            Get
                Return ResourceManager.GetString("name", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property newcond() As String
            Get
                Return ResourceManager.GetString("newcond", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property newitem() As String
            Get
                Return ResourceManager.GetString("newitem", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property newparam() As String
            Get
                Return ResourceManager.GetString("newparam", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property nivelxml() As String
            Get
                Return ResourceManager.GetString("nivelxml", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property noactivityfound() As String
            Get
                Return ResourceManager.GetString("noactivityfound", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property noattachment() As String
            Get
                Return ResourceManager.GetString("noattachment", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property noauthentication() As String
            Get
                Return ResourceManager.GetString("noauthentication", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property nocond() As String
            Get
                Return ResourceManager.GetString("nocond", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property nocondsat() As String
            Get
                Return ResourceManager.GetString("nocondsat", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property noconfigurationfound() As String
            Get
                Return ResourceManager.GetString("noconfigurationfound", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property noexcelfilefound() As String
            Get
                Return ResourceManager.GetString("noexcelfilefound", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property nofiletoupload() As String
            Get
                Return ResourceManager.GetString("nofiletoupload", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property nofilters() As String
            Get
                Return ResourceManager.GetString("nofilters", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property nopdffile() As String
            Get
                Return ResourceManager.GetString("nopdffile", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property noprop() As String
            Get
                Return ResourceManager.GetString("noprop", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property notemplateselected() As String
            Get
                Return ResourceManager.GetString("notemplateselected", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property numericcolumnsindex() As String
            Get
                Return ResourceManager.GetString("numericcolumnsindex", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property numericpageindexrequired() As String
            Get
                Return ResourceManager.GetString("numericpageindexrequired", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property onlyexcelfilepermitted() As String
            Get
                Return ResourceManager.GetString("onlyexcelfilepermitted", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property origin() As String
            Get
                Return ResourceManager.GetString("origin", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property outputConfig() As String
            Get
                Return ResourceManager.GetString("outputConfig", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property outputConfigDesc() As String
            Get
                Return ResourceManager.GetString("outputConfigDesc", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property outputConfigured() As String
            Get
                Return ResourceManager.GetString("outputConfigured", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property outputDup() As String
            Get
                Return ResourceManager.GetString("outputDup", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property outputNone() As String
            Get
                Return ResourceManager.GetString("outputNone", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property pagenumbertoimport() As String
            Get
                Return ResourceManager.GetString("pagenumbertoimport", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property param() As String
            Get
                Return ResourceManager.GetString("param", resourceCulture)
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

        Friend Shared ReadOnly Property pdfconfig() As String
            Get
                Return ResourceManager.GetString("pdfconfig", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property pdfcreated() As String
            Get
                Return ResourceManager.GetString("pdfcreated", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property pdfcreator() As String
            Get
                Return ResourceManager.GetString("pdfcreator", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property pdferror() As String
            Get
                Return ResourceManager.GetString("pdferror", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property pdffile() As String
            Get
                Return ResourceManager.GetString("pdffile", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property pdfnofields() As String
            Get
                Return ResourceManager.GetString("pdfnofields", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property preprop() As String
            Get
                Return ResourceManager.GetString("preprop", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property procaddparam() As String
            Get
                Return ResourceManager.GetString("procaddparam", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property procdelparam() As String
            Get
                Return ResourceManager.GetString("procdelparam", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property procedure() As String
            Get
                Return ResourceManager.GetString("procedure", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property process() As String
            Get
                Return ResourceManager.GetString("process", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property procloadok() As String
            Get
                Return ResourceManager.GetString("procloadok", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property procname() As String
            Get
                Return ResourceManager.GetString("procname", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property refreshColumns() As String
            Get
                Return ResourceManager.GetString("refreshColumns", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property requestcontenttype() As String
            Get
                Return ResourceManager.GetString("requestcontenttype", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property resetexec() As String
            Get
                Return ResourceManager.GetString("resetexec", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property restaddparam() As String
            Get
                Return ResourceManager.GetString("restaddparam", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property restconfiginfo() As String
            Get
                Return ResourceManager.GetString("restconfiginfo", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property restrition() As String
            Get
                Return ResourceManager.GetString("restrition", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property result() As String
            Get
                Return ResourceManager.GetString("result", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property resultoutputs() As String
            Get
                Return ResourceManager.GetString("resultoutputs", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property resulttype() As String
            Get
                Return ResourceManager.GetString("resulttype", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property retfmt() As String
            Get
                Return ResourceManager.GetString("retfmt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property rfvname() As String
            Get
                Return ResourceManager.GetString("rfvname", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property rfvurl() As String
            Get
                Return ResourceManager.GetString("rfvurl", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property role() As String
            Get
                Return ResourceManager.GetString("role", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property rules() As String
            Get
                Return ResourceManager.GetString("rules", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sameitem() As String
            Get
                Return ResourceManager.GetString("sameitem", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sameselection() As String
            Get
                Return ResourceManager.GetString("sameselection", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property savecondition() As String
            Get
                Return ResourceManager.GetString("savecondition", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property savefilter() As String
            Get
                Return ResourceManager.GetString("savefilter", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property selattach() As String
            Get
                Return ResourceManager.GetString("selattach", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property selectactivity() As String
            Get
                Return ResourceManager.GetString("selectactivity", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property selectattachment() As String
            Get
                Return ResourceManager.GetString("selectattachment", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property selectdestination() As String
            Get
                Return ResourceManager.GetString("selectdestination", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property selectfile() As String
            Get
                Return ResourceManager.GetString("selectfile", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property selectmethod() As String
            Get
                Return ResourceManager.GetString("selectmethod", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property selectsteps() As String
            Get
                Return ResourceManager.GetString("selectsteps", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sender() As String
            Get
                Return ResourceManager.GetString("sender", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sendmail() As String
            Get
                Return ResourceManager.GetString("sendmail", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sendto() As String
            Get
                Return ResourceManager.GetString("sendto", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sendtobcc() As String
            Get
                Return ResourceManager.GetString("sendtobcc", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sendtocc() As String
            Get
                Return ResourceManager.GetString("sendtocc", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sheetnumbernotfound() As String
            Get
                Return ResourceManager.GetString("sheetnumbernotfound", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property showalert() As String
            Get
                Return ResourceManager.GetString("showalert", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property showparentatt() As String
            Get
                Return ResourceManager.GetString("showparentatt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property showtestres() As String
            Get
                Return ResourceManager.GetString("showtestres", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property start() As String
            Get
                Return ResourceManager.GetString("start", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property stepcancelled() As String
            Get
                Return ResourceManager.GetString("stepcancelled", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property steptitle() As String
            Get
                Return ResourceManager.GetString("steptitle", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property steptitlee() As String
            Get
                Return ResourceManager.GetString("steptitlee", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property stringwrongformat() As String
            Get
                Return ResourceManager.GetString("stringwrongformat", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property substitution() As String
            Get
                Return ResourceManager.GetString("substitution", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property success() As String
            Get
                Return ResourceManager.GetString("success", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property suredeletecond() As String
            Get
                Return ResourceManager.GetString("suredeletecond", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property svcresultmissing() As String
            Get
                Return ResourceManager.GetString("svcresultmissing", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property svcreturn() As String
            Get
                Return ResourceManager.GetString("svcreturn", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property svcskiptest() As String
            Get
                Return ResourceManager.GetString("svcskiptest", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property synchronous() As String
            Get
                Return ResourceManager.GetString("synchronous", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property test() As String
            Get
                Return ResourceManager.GetString("test", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property testmethod() As String
            Get
                Return ResourceManager.GetString("testmethod", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property testproc() As String
            Get
                Return ResourceManager.GetString("testproc", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property testservice() As String
            Get
                Return ResourceManager.GetString("testservice", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property testvalue() As String
            Get
                Return ResourceManager.GetString("testvalue", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property testwebservice() As String
            Get
                Return ResourceManager.GetString("testwebservice", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property type() As String
            Get
                Return ResourceManager.GetString("type", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property undefinedfilter() As String
            Get
                Return ResourceManager.GetString("undefinedfilter", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property updatecontents() As String
            Get
                Return ResourceManager.GetString("updatecontents", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property updatedon() As String
            Get
                Return ResourceManager.GetString("updatedon", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property uploadfallback() As String
            Get
                Return ResourceManager.GetString("uploadfallback", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property uploadfile() As String
            Get
                Return ResourceManager.GetString("uploadfile", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property usecontext() As String
            Get
                Return ResourceManager.GetString("usecontext", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property usefirstrowcolumnnames() As String
            Get
                Return ResourceManager.GetString("usefirstrowcolumnnames", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property user() As String
            Get
                Return ResourceManager.GetString("user", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property useragent() As String
            Get
                Return ResourceManager.GetString("useragent", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property userdefined() As String
            Get
                Return ResourceManager.GetString("userdefined", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property userfilter() As String
            Get
                Return ResourceManager.GetString("userfilter", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property username() As String
            Get
                Return ResourceManager.GetString("username", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property webmethodnotfound() As String
            Get
                Return ResourceManager.GetString("webmethodnotfound", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property webnottested() As String
            Get
                Return ResourceManager.GetString("webnottested", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property webparamsnotfound() As String
            Get
                Return ResourceManager.GetString("webparamsnotfound", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property webservice() As String
            Get
                Return ResourceManager.GetString("webservice", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property webtestok() As String
            Get
                Return ResourceManager.GetString("webtestok", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property windowsauthentication() As String
            Get
                Return ResourceManager.GetString("windowsauthentication", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property wsdlloaded() As String
            Get
                Return ResourceManager.GetString("wsdlloaded", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property wsseauthentication() As String
            Get
                Return ResourceManager.GetString("wsseauthentication", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property xmlattach() As String
            Get
                Return ResourceManager.GetString("xmlattach", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
