Option Strict On
Option Explicit On

Imports System

Namespace My.Resources

    '''<summary>
    '''  Uma classe de recurso de tipo de alta segurança, para pesquisar cadeias de caracteres localizadas etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"), _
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
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("DrataVia.SelbeRa.Management.LocalGlossary", GetType(LocalGlossary).Assembly)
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

        Friend Shared ReadOnly Property add() As String
            Get
                Return ResourceManager.GetString("add", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property addparam() As String
            Get
                Return ResourceManager.GetString("addparam", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property alterarnivelxml() As String
            Get
                Return ResourceManager.GetString("alterarnivelxml", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property attalias() As String
            Get
                Return ResourceManager.GetString("attalias", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property attform() As String
            Get
                Return ResourceManager.GetString("attform", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property autocomplete() As String
            Get
                Return ResourceManager.GetString("autocomplete", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property B1() As String
            Get
                Return ResourceManager.GetString("B1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property B10() As String
            Get
                Return ResourceManager.GetString("B10", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property B11() As String
            Get
                Return ResourceManager.GetString("B11", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property B12() As String
            Get
                Return ResourceManager.GetString("B12", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property B13() As String
            Get
                Return ResourceManager.GetString("B13", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property B14() As String
            Get
                Return ResourceManager.GetString("B14", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property B15() As String
            Get
                Return ResourceManager.GetString("B15", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property B16() As String
            Get
                Return ResourceManager.GetString("B16", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property B17() As String
            Get
                Return ResourceManager.GetString("B17", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property B18() As String
            Get
                Return ResourceManager.GetString("B18", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property B2() As String
            Get
                Return ResourceManager.GetString("B2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property B3() As String
            Get
                Return ResourceManager.GetString("B3", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property B4() As String
            Get
                Return ResourceManager.GetString("B4", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property B5() As String
            Get
                Return ResourceManager.GetString("B5", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property B6() As String
            Get
                Return ResourceManager.GetString("B6", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property B7() As String
            Get
                Return ResourceManager.GetString("B7", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property B8() As String
            Get
                Return ResourceManager.GetString("B8", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property B9() As String
            Get
                Return ResourceManager.GetString("B9", resourceCulture)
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

        Friend Shared ReadOnly Property certificate() As String
            Get
                Return ResourceManager.GetString("certificate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property childform() As String
            Get
                Return ResourceManager.GetString("childform", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property choosexsltemplate() As String
            Get
                Return ResourceManager.GetString("choosexsltemplate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property clicksort() As String
            Get
                Return ResourceManager.GetString("clicksort", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property close() As String
            Get
                Return ResourceManager.GetString("close", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property column() As String
            Get
                Return ResourceManager.GetString("column", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property configuraruseragent() As String
            Get
                Return ResourceManager.GetString("configuraruseragent", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property content() As String
            Get
                Return ResourceManager.GetString("content", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property count() As String
            Get
                Return ResourceManager.GetString("count", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property createnew() As String
            Get
                Return ResourceManager.GetString("createnew", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property custom() As String
            Get
                Return ResourceManager.GetString("custom", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property customdate() As String
            Get
                Return ResourceManager.GetString("customdate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property customheader() As String
            Get
                Return ResourceManager.GetString("customheader", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property data() As String
            Get
                Return ResourceManager.GetString("data", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dataformat() As String
            Get
                Return ResourceManager.GetString("dataformat", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property datasources() As String
            Get
                Return ResourceManager.GetString("datasources", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property defaultcontainer() As String
            Get
                Return ResourceManager.GetString("defaultcontainer", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property defaulttemplate() As String
            Get
                Return ResourceManager.GetString("defaulttemplate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property defaultValue() As String
            Get
                Return ResourceManager.GetString("defaultValue", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property doccmp() As String
            Get
                Return ResourceManager.GetString("doccmp", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property doccmpok() As String
            Get
                Return ResourceManager.GetString("doccmpok", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property docform() As String
            Get
                Return ResourceManager.GetString("docform", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property docformfill() As String
            Get
                Return ResourceManager.GetString("docformfill", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dochis() As String
            Get
                Return ResourceManager.GetString("dochis", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dochiscreate() As String
            Get
                Return ResourceManager.GetString("dochiscreate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property docsbform() As String
            Get
                Return ResourceManager.GetString("docsbform", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property docsbformload() As String
            Get
                Return ResourceManager.GetString("docsbformload", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dsformulario() As String
            Get
                Return ResourceManager.GetString("dsformulario", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dsprocedure() As String
            Get
                Return ResourceManager.GetString("dsprocedure", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dsrest() As String
            Get
                Return ResourceManager.GetString("dsrest", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dswebservice() As String
            Get
                Return ResourceManager.GetString("dswebservice", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dsxml() As String
            Get
                Return ResourceManager.GetString("dsxml", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E1() As String
            Get
                Return ResourceManager.GetString("E1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E10() As String
            Get
                Return ResourceManager.GetString("E10", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E11() As String
            Get
                Return ResourceManager.GetString("E11", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E12() As String
            Get
                Return ResourceManager.GetString("E12", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E13() As String
            Get
                Return ResourceManager.GetString("E13", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E14() As String
            Get
                Return ResourceManager.GetString("E14", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E15() As String
            Get
                Return ResourceManager.GetString("E15", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E16() As String
            Get
                Return ResourceManager.GetString("E16", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E17() As String
            Get
                Return ResourceManager.GetString("E17", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E18() As String
            Get
                Return ResourceManager.GetString("E18", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E19() As String
            Get
                Return ResourceManager.GetString("E19", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E2() As String
            Get
                Return ResourceManager.GetString("E2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E20() As String
            Get
                Return ResourceManager.GetString("E20", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E21() As String
            Get
                Return ResourceManager.GetString("E21", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E21_1() As String
            Get
                Return ResourceManager.GetString("E21_1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E22() As String
            Get
                Return ResourceManager.GetString("E22", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E23() As String
            Get
                Return ResourceManager.GetString("E23", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E24() As String
            Get
                Return ResourceManager.GetString("E24", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E25() As String
            Get
                Return ResourceManager.GetString("E25", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E26() As String
            Get
                Return ResourceManager.GetString("E26", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E27() As String
            Get
                Return ResourceManager.GetString("E27", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E28() As String
            Get
                Return ResourceManager.GetString("E28", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E29() As String
            Get
                Return ResourceManager.GetString("E29", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E3() As String
            Get
                Return ResourceManager.GetString("E3", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E30() As String
            Get
                Return ResourceManager.GetString("E30", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E31() As String
            Get
                Return ResourceManager.GetString("E31", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E32() As String
            Get
                Return ResourceManager.GetString("E32", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E33() As String
            Get
                Return ResourceManager.GetString("E33", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E34() As String
            Get
                Return ResourceManager.GetString("E34", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E35() As String
            Get
                Return ResourceManager.GetString("E35", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E36() As String
            Get
                Return ResourceManager.GetString("E36", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E37() As String
            Get
                Return ResourceManager.GetString("E37", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E38() As String
            Get
                Return ResourceManager.GetString("E38", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E39() As String
            Get
                Return ResourceManager.GetString("E39", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E4() As String
            Get
                Return ResourceManager.GetString("E4", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E40() As String
            Get
                Return ResourceManager.GetString("E40", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E41() As String
            Get
                Return ResourceManager.GetString("E41", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E42() As String
            Get
                Return ResourceManager.GetString("E42", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E5() As String
            Get
                Return ResourceManager.GetString("E5", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E6() As String
            Get
                Return ResourceManager.GetString("E6", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E7() As String
            Get
                Return ResourceManager.GetString("E7", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E8() As String
            Get
                Return ResourceManager.GetString("E8", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E9() As String
            Get
                Return ResourceManager.GetString("E9", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property emaildest() As String
            Get
                Return ResourceManager.GetString("emaildest", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property emailfield() As String
            Get
                Return ResourceManager.GetString("emailfield", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property emailtitle() As String
            Get
                Return ResourceManager.GetString("emailtitle", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property emptyname() As String
            Get
                Return ResourceManager.GetString("emptyname", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property emptyselect() As String
            Get
                Return ResourceManager.GetString("emptyselect", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property enableformmessage() As String
            Get
                Return ResourceManager.GetString("enableformmessage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property enablewsauthentication() As String
            Get
                Return ResourceManager.GetString("enablewsauthentication", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property erraliasinuse() As String
            Get
                Return ResourceManager.GetString("erraliasinuse", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property erraliassql() As String
            Get
                Return ResourceManager.GetString("erraliassql", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errfieldmissing() As String
            Get
                Return ResourceManager.GetString("errfieldmissing", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errfileformat() As String
            Get
                Return ResourceManager.GetString("errfileformat", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errformat() As String
            Get
                Return ResourceManager.GetString("errformat", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errinvalidext() As String
            Get
                Return ResourceManager.GetString("errinvalidext", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errsaveformxml() As String
            Get
                Return ResourceManager.GetString("errsaveformxml", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errsearchformdata() As String
            Get
                Return ResourceManager.GetString("errsearchformdata", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errselfield() As String
            Get
                Return ResourceManager.GetString("errselfield", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errselform() As String
            Get
                Return ResourceManager.GetString("errselform", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property erruploadformat() As String
            Get
                Return ResourceManager.GetString("erruploadformat", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errvaluemissing() As String
            Get
                Return ResourceManager.GetString("errvaluemissing", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property expectedret() As String
            Get
                Return ResourceManager.GetString("expectedret", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property extentions() As String
            Get
                Return ResourceManager.GetString("extentions", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property fields() As String
            Get
                Return ResourceManager.GetString("fields", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property fileloaded() As String
            Get
                Return ResourceManager.GetString("fileloaded", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property fillform() As String
            Get
                Return ResourceManager.GetString("fillform", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property firsttab() As String
            Get
                Return ResourceManager.GetString("firsttab", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property form() As String
            Get
                Return ResourceManager.GetString("form", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property formconfigfilenotfound() As String
            Get
                Return ResourceManager.GetString("formconfigfilenotfound", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property formfields() As String
            Get
                Return ResourceManager.GetString("formfields", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property formfiller() As String
            Get
                Return ResourceManager.GetString("formfiller", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property forminfo() As String
            Get
                Return ResourceManager.GetString("forminfo", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property formnotgenerated() As String
            Get
                Return ResourceManager.GetString("formnotgenerated", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property formSaveCancelled() As String
            Get
                Return ResourceManager.GetString("formSaveCancelled", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property formula() As String
            Get
                Return ResourceManager.GetString("formula", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property formulas() As String
            Get
                Return ResourceManager.GetString("formulas", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property frmgridFormula() As String
            Get
                Return ResourceManager.GetString("frmgridFormula", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property frmgridFormulaDesc1() As String
            Get
                Return ResourceManager.GetString("frmgridFormulaDesc1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property frmgridFormulaDesc2() As String
            Get
                Return ResourceManager.GetString("frmgridFormulaDesc2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property frmgridFormulaDesc3() As String
            Get
                Return ResourceManager.GetString("frmgridFormulaDesc3", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property frmgridFormulaInvalid() As String
            Get
                Return ResourceManager.GetString("frmgridFormulaInvalid", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property frmnotfound() As String
            Get
                Return ResourceManager.GetString("frmnotfound", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property generate() As String
            Get
                Return ResourceManager.GetString("generate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property grid_field_not_supported() As String
            Get
                Return ResourceManager.GetString("grid_field_not_supported", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property grid_source_not_supported() As String
            Get
                Return ResourceManager.GetString("grid_source_not_supported", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property grid_source_not_supported_dep() As String
            Get
                Return ResourceManager.GetString("grid_source_not_supported_dep", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property htmlcontrolmode() As String
            Get
                Return ResourceManager.GetString("htmlcontrolmode", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ignorereturn() As String
            Get
                Return ResourceManager.GetString("ignorereturn", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property insert() As String
            Get
                Return ResourceManager.GetString("insert", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property insertdata() As String
            Get
                Return ResourceManager.GetString("insertdata", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property insertpage() As String
            Get
                Return ResourceManager.GetString("insertpage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property keepfilename() As String
            Get
                Return ResourceManager.GetString("keepfilename", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LastPublishDate() As String
            Get
                Return ResourceManager.GetString("LastPublishDate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LastPublisher() As String
            Get
                Return ResourceManager.GetString("LastPublisher", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property mask() As String
            Get
                Return ResourceManager.GetString("mask", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property mathAdd() As String
            Get
                Return ResourceManager.GetString("mathAdd", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property mathDiv() As String
            Get
                Return ResourceManager.GetString("mathDiv", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property mathGrp() As String
            Get
                Return ResourceManager.GetString("mathGrp", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property mathMod() As String
            Get
                Return ResourceManager.GetString("mathMod", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property mathMult() As String
            Get
                Return ResourceManager.GetString("mathMult", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property mathSub() As String
            Get
                Return ResourceManager.GetString("mathSub", resourceCulture)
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

        Friend Shared ReadOnly Property msgalias() As String
            Get
                Return ResourceManager.GetString("msgalias", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgboardasc() As String
            Get
                Return ResourceManager.GetString("msgboardasc", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgboarddesc() As String
            Get
                Return ResourceManager.GetString("msgboarddesc", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgvalue() As String
            Get
                Return ResourceManager.GetString("msgvalue", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property name() As String
            Get
                Return ResourceManager.GetString("name", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property newparam() As String
            Get
                Return ResourceManager.GetString("newparam", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ninkicomparator() As String
            Get
                Return ResourceManager.GetString("ninkicomparator", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property nivelxml() As String
            Get
                Return ResourceManager.GetString("nivelxml", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property noauthentication() As String
            Get
                Return ResourceManager.GetString("noauthentication", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property noformchildren() As String
            Get
                Return ResourceManager.GetString("noformchildren", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property noforms() As String
            Get
                Return ResourceManager.GetString("noforms", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property notpossiblereadformds() As String
            Get
                Return ResourceManager.GetString("notpossiblereadformds", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property order() As String
            Get
                Return ResourceManager.GetString("order", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property orderby() As String
            Get
                Return ResourceManager.GetString("orderby", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property P1() As String
            Get
                Return ResourceManager.GetString("P1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property P2() As String
            Get
                Return ResourceManager.GetString("P2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property P3() As String
            Get
                Return ResourceManager.GetString("P3", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property pagertext() As String
            Get
                Return ResourceManager.GetString("pagertext", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property parameters() As String
            Get
                Return ResourceManager.GetString("parameters", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property params() As String
            Get
                Return ResourceManager.GetString("params", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property password() As String
            Get
                Return ResourceManager.GetString("password", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property placeholder() As String
            Get
                Return ResourceManager.GetString("placeholder", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property procedure() As String
            Get
                Return ResourceManager.GetString("procedure", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Q1() As String
            Get
                Return ResourceManager.GetString("Q1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property recallexec() As String
            Get
                Return ResourceManager.GetString("recallexec", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property recordselect() As String
            Get
                Return ResourceManager.GetString("recordselect", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property requestcontenttype() As String
            Get
                Return ResourceManager.GetString("requestcontenttype", resourceCulture)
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

        Friend Shared ReadOnly Property rowid() As String
            Get
                Return ResourceManager.GetString("rowid", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property save() As String
            Get
                Return ResourceManager.GetString("save", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property saveok() As String
            Get
                Return ResourceManager.GetString("saveok", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property searchfield() As String
            Get
                Return ResourceManager.GetString("searchfield", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property selcodigoautomatico() As String
            Get
                Return ResourceManager.GetString("selcodigoautomatico", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property seldatasource() As String
            Get
                Return ResourceManager.GetString("seldatasource", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property seldisdiv() As String
            Get
                Return ResourceManager.GetString("seldisdiv", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property seldiv() As String
            Get
                Return ResourceManager.GetString("seldiv", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property selectdistinct() As String
            Get
                Return ResourceManager.GetString("selectdistinct", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property selectedfields() As String
            Get
                Return ResourceManager.GetString("selectedfields", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property selectform() As String
            Get
                Return ResourceManager.GetString("selectform", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property selectformdatasource() As String
            Get
                Return ResourceManager.GetString("selectformdatasource", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property selectformula() As String
            Get
                Return ResourceManager.GetString("selectformula", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property selectone() As String
            Get
                Return ResourceManager.GetString("selectone", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property selectrecord() As String
            Get
                Return ResourceManager.GetString("selectrecord", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property selecttextvalue() As String
            Get
                Return ResourceManager.GetString("selecttextvalue", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property selitemid() As String
            Get
                Return ResourceManager.GetString("selitemid", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sendemail() As String
            Get
                Return ResourceManager.GetString("sendemail", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sensibledata() As String
            Get
                Return ResourceManager.GetString("sensibledata", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property setitemid() As String
            Get
                Return ResourceManager.GetString("setitemid", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property show() As String
            Get
                Return ResourceManager.GetString("show", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sortorder() As String
            Get
                Return ResourceManager.GetString("sortorder", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property startscreen() As String
            Get
                Return ResourceManager.GetString("startscreen", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sum() As String
            Get
                Return ResourceManager.GetString("sum", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T1() As String
            Get
                Return ResourceManager.GetString("T1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T10() As String
            Get
                Return ResourceManager.GetString("T10", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T100() As String
            Get
                Return ResourceManager.GetString("T100", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T101() As String
            Get
                Return ResourceManager.GetString("T101", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T102() As String
            Get
                Return ResourceManager.GetString("T102", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T103() As String
            Get
                Return ResourceManager.GetString("T103", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T104() As String
            Get
                Return ResourceManager.GetString("T104", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T105() As String
            Get
                Return ResourceManager.GetString("T105", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T106() As String
            Get
                Return ResourceManager.GetString("T106", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T107() As String
            Get
                Return ResourceManager.GetString("T107", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T108() As String
            Get
                Return ResourceManager.GetString("T108", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T109() As String
            Get
                Return ResourceManager.GetString("T109", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T11() As String
            Get
                Return ResourceManager.GetString("T11", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T110() As String
            Get
                Return ResourceManager.GetString("T110", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T111() As String
            Get
                Return ResourceManager.GetString("T111", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T112() As String
            Get
                Return ResourceManager.GetString("T112", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T113() As String
            Get
                Return ResourceManager.GetString("T113", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T114() As String
            Get
                Return ResourceManager.GetString("T114", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T115() As String
            Get
                Return ResourceManager.GetString("T115", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T116() As String
            Get
                Return ResourceManager.GetString("T116", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T117() As String
            Get
                Return ResourceManager.GetString("T117", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T118() As String
            Get
                Return ResourceManager.GetString("T118", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T119() As String
            Get
                Return ResourceManager.GetString("T119", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T12() As String
            Get
                Return ResourceManager.GetString("T12", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T120() As String
            Get
                Return ResourceManager.GetString("T120", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T121() As String
            Get
                Return ResourceManager.GetString("T121", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T122() As String
            Get
                Return ResourceManager.GetString("T122", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T123() As String
            Get
                Return ResourceManager.GetString("T123", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T124() As String
            Get
                Return ResourceManager.GetString("T124", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T125() As String
            Get
                Return ResourceManager.GetString("T125", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T126() As String
            Get
                Return ResourceManager.GetString("T126", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T127() As String
            Get
                Return ResourceManager.GetString("T127", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T128() As String
            Get
                Return ResourceManager.GetString("T128", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T129() As String
            Get
                Return ResourceManager.GetString("T129", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T13() As String
            Get
                Return ResourceManager.GetString("T13", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T130() As String
            Get
                Return ResourceManager.GetString("T130", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T131() As String
            Get
                Return ResourceManager.GetString("T131", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T132() As String
            Get
                Return ResourceManager.GetString("T132", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T133() As String
            Get
                Return ResourceManager.GetString("T133", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T134() As String
            Get
                Return ResourceManager.GetString("T134", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T135() As String
            Get
                Return ResourceManager.GetString("T135", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T136() As String
            Get
                Return ResourceManager.GetString("T136", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T137() As String
            Get
                Return ResourceManager.GetString("T137", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T138() As String
            Get
                Return ResourceManager.GetString("T138", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T139() As String
            Get
                Return ResourceManager.GetString("T139", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T14() As String
            Get
                Return ResourceManager.GetString("T14", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T140() As String
            Get
                Return ResourceManager.GetString("T140", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T141() As String
            Get
                Return ResourceManager.GetString("T141", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T142() As String
            Get
                Return ResourceManager.GetString("T142", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T143() As String
            Get
                Return ResourceManager.GetString("T143", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T144() As String
            Get
                Return ResourceManager.GetString("T144", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T145() As String
            Get
                Return ResourceManager.GetString("T145", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T146() As String
            Get
                Return ResourceManager.GetString("T146", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T147() As String
            Get
                Return ResourceManager.GetString("T147", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T148() As String
            Get
                Return ResourceManager.GetString("T148", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T149() As String
            Get
                Return ResourceManager.GetString("T149", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T15() As String
            Get
                Return ResourceManager.GetString("T15", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T150() As String
            Get
                Return ResourceManager.GetString("T150", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T151() As String
            Get
                Return ResourceManager.GetString("T151", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T152() As String
            Get
                Return ResourceManager.GetString("T152", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T153() As String
            Get
                Return ResourceManager.GetString("T153", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T154() As String
            Get
                Return ResourceManager.GetString("T154", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T155() As String
            Get
                Return ResourceManager.GetString("T155", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T156() As String
            Get
                Return ResourceManager.GetString("T156", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T157() As String
            Get
                Return ResourceManager.GetString("T157", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T158() As String
            Get
                Return ResourceManager.GetString("T158", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T159() As String
            Get
                Return ResourceManager.GetString("T159", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T16() As String
            Get
                Return ResourceManager.GetString("T16", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T160() As String
            Get
                Return ResourceManager.GetString("T160", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T161() As String
            Get
                Return ResourceManager.GetString("T161", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T162() As String
            Get
                Return ResourceManager.GetString("T162", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T17() As String
            Get
                Return ResourceManager.GetString("T17", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T18() As String
            Get
                Return ResourceManager.GetString("T18", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T19() As String
            Get
                Return ResourceManager.GetString("T19", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T2() As String
            Get
                Return ResourceManager.GetString("T2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T20() As String
            Get
                Return ResourceManager.GetString("T20", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T21() As String
            Get
                Return ResourceManager.GetString("T21", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T22() As String
            Get
                Return ResourceManager.GetString("T22", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T23() As String
            Get
                Return ResourceManager.GetString("T23", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T24() As String
            Get
                Return ResourceManager.GetString("T24", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T25() As String
            Get
                Return ResourceManager.GetString("T25", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T26() As String
            Get
                Return ResourceManager.GetString("T26", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T27() As String
            Get
                Return ResourceManager.GetString("T27", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T28() As String
            Get
                Return ResourceManager.GetString("T28", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T29() As String
            Get
                Return ResourceManager.GetString("T29", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T3() As String
            Get
                Return ResourceManager.GetString("T3", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T30() As String
            Get
                Return ResourceManager.GetString("T30", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T31() As String
            Get
                Return ResourceManager.GetString("T31", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T32() As String
            Get
                Return ResourceManager.GetString("T32", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T33() As String
            Get
                Return ResourceManager.GetString("T33", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T34() As String
            Get
                Return ResourceManager.GetString("T34", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T35() As String
            Get
                Return ResourceManager.GetString("T35", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T36() As String
            Get
                Return ResourceManager.GetString("T36", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T37() As String
            Get
                Return ResourceManager.GetString("T37", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T38() As String
            Get
                Return ResourceManager.GetString("T38", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T39() As String
            Get
                Return ResourceManager.GetString("T39", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T4() As String
            Get
                Return ResourceManager.GetString("T4", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T40() As String
            Get
                Return ResourceManager.GetString("T40", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T41() As String
            Get
                Return ResourceManager.GetString("T41", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T42() As String
            Get
                Return ResourceManager.GetString("T42", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T43() As String
            Get
                Return ResourceManager.GetString("T43", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T44() As String
            Get
                Return ResourceManager.GetString("T44", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T45() As String
            Get
                Return ResourceManager.GetString("T45", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T46() As String
            Get
                Return ResourceManager.GetString("T46", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T47() As String
            Get
                Return ResourceManager.GetString("T47", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T48() As String
            Get
                Return ResourceManager.GetString("T48", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T49() As String
            Get
                Return ResourceManager.GetString("T49", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T5() As String
            Get
                Return ResourceManager.GetString("T5", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T50() As String
            Get
                Return ResourceManager.GetString("T50", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T51() As String
            Get
                Return ResourceManager.GetString("T51", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T52() As String
            Get
                Return ResourceManager.GetString("T52", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T53() As String
            Get
                Return ResourceManager.GetString("T53", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T54() As String
            Get
                Return ResourceManager.GetString("T54", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T55() As String
            Get
                Return ResourceManager.GetString("T55", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T56() As String
            Get
                Return ResourceManager.GetString("T56", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T57() As String
            Get
                Return ResourceManager.GetString("T57", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T58() As String
            Get
                Return ResourceManager.GetString("T58", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T59() As String
            Get
                Return ResourceManager.GetString("T59", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T6() As String
            Get
                Return ResourceManager.GetString("T6", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T60() As String
            Get
                Return ResourceManager.GetString("T60", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T61() As String
            Get
                Return ResourceManager.GetString("T61", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T62() As String
            Get
                Return ResourceManager.GetString("T62", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T63() As String
            Get
                Return ResourceManager.GetString("T63", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T64() As String
            Get
                Return ResourceManager.GetString("T64", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T65() As String
            Get
                Return ResourceManager.GetString("T65", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T66() As String
            Get
                Return ResourceManager.GetString("T66", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T67() As String
            Get
                Return ResourceManager.GetString("T67", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T68() As String
            Get
                Return ResourceManager.GetString("T68", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T69() As String
            Get
                Return ResourceManager.GetString("T69", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T7() As String
            Get
                Return ResourceManager.GetString("T7", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T70() As String
            Get
                Return ResourceManager.GetString("T70", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T71() As String
            Get
                Return ResourceManager.GetString("T71", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T72() As String
            Get
                Return ResourceManager.GetString("T72", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T73() As String
            Get
                Return ResourceManager.GetString("T73", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T74() As String
            Get
                Return ResourceManager.GetString("T74", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T75() As String
            Get
                Return ResourceManager.GetString("T75", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T76() As String
            Get
                Return ResourceManager.GetString("T76", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T77() As String
            Get
                Return ResourceManager.GetString("T77", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T78() As String
            Get
                Return ResourceManager.GetString("T78", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T79() As String
            Get
                Return ResourceManager.GetString("T79", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T8() As String
            Get
                Return ResourceManager.GetString("T8", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T80() As String
            Get
                Return ResourceManager.GetString("T80", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T81() As String
            Get
                Return ResourceManager.GetString("T81", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T82() As String
            Get
                Return ResourceManager.GetString("T82", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T83() As String
            Get
                Return ResourceManager.GetString("T83", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T84() As String
            Get
                Return ResourceManager.GetString("T84", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T85() As String
            Get
                Return ResourceManager.GetString("T85", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T86() As String
            Get
                Return ResourceManager.GetString("T86", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T87() As String
            Get
                Return ResourceManager.GetString("T87", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T88() As String
            Get
                Return ResourceManager.GetString("T88", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T89() As String
            Get
                Return ResourceManager.GetString("T89", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T9() As String
            Get
                Return ResourceManager.GetString("T9", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T90() As String
            Get
                Return ResourceManager.GetString("T90", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T91() As String
            Get
                Return ResourceManager.GetString("T91", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T92() As String
            Get
                Return ResourceManager.GetString("T92", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T93() As String
            Get
                Return ResourceManager.GetString("T93", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T94() As String
            Get
                Return ResourceManager.GetString("T94", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T95() As String
            Get
                Return ResourceManager.GetString("T95", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T96() As String
            Get
                Return ResourceManager.GetString("T96", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T97() As String
            Get
                Return ResourceManager.GetString("T97", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T98() As String
            Get
                Return ResourceManager.GetString("T98", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property tabtitleform() As String
            Get
                Return ResourceManager.GetString("tabtitleform", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property tabtitlemessage() As String
            Get
                Return ResourceManager.GetString("tabtitlemessage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property templatecontainer() As String
            Get
                Return ResourceManager.GetString("templatecontainer", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property templatedetails() As String
            Get
                Return ResourceManager.GetString("templatedetails", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property test() As String
            Get
                Return ResourceManager.GetString("test", resourceCulture)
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

        Friend Shared ReadOnly Property text() As String
            Get
                Return ResourceManager.GetString("text", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property today() As String
            Get
                Return ResourceManager.GetString("today", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property update() As String
            Get
                Return ResourceManager.GetString("update", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property updateroot() As String
            Get
                Return ResourceManager.GetString("updateroot", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property uploadedfile() As String
            Get
                Return ResourceManager.GetString("uploadedfile", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property usecurrent() As String
            Get
                Return ResourceManager.GetString("usecurrent", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property usedefaulttitle() As String
            Get
                Return ResourceManager.GetString("usedefaulttitle", resourceCulture)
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

        Friend Shared ReadOnly Property value() As String
            Get
                Return ResourceManager.GetString("value", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property webforms() As String
            Get
                Return ResourceManager.GetString("webforms", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property selbera() As String
            Get
                Return ResourceManager.GetString("selbera", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property windowsauthentication() As String
            Get
                Return ResourceManager.GetString("windowsauthentication", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property wsauthenticationtitle() As String
            Get
                Return ResourceManager.GetString("wsauthenticationtitle", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property wsseauthentication() As String
            Get
                Return ResourceManager.GetString("wsseauthentication", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
