' Builds the client-side behaviour and validation of a dynamically generated form from two XML
' strings held by this control. Setting XmlSource parses a list of data sources, loads each
' XML-typed data source file into a hashtable kept on the parent control, and then resolves
' data-source dependencies. Setting XmlConfig loads the per-field configuration that
' LoadAttributes and LoadValidators read. Both of those methods walk every element under Objetos
' and find the parent's control whose name matches the element name. They then decorate that
' control with FieldName attributes, key masks, tooltips, length limits and a ControlValidation
' handed to the control builder. Parent is used late-bound, so it must expose XmlDataSources and
' GetXmlDirectory, and the XML setters must run before the two Load methods.
Imports DrataVia.SelbeRa.Management
Imports DrataVia.Provider
Imports DrataVia.WFName
Imports DrataVia.WFProcess
Imports DrataVia.WFSecurity
Imports DrataVia.WFObjects
Imports DrataVia.Monitoring
Imports DrataVia.Library
Imports DrataVia.ValdaRex
Imports DrataVia.ValdaRex.Objects
Imports DrataVia.WFUtils
Imports DrataVia.WFWorkflow.Objects
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Xml
Imports DrataVia.SelbeRa.Toolbox.Entity
Imports Telerik.Web.UI
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.SelbeRa.Structs
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Newtonsoft.Json
Imports DrataVia.SelbeRa.Toolbox.Buttons
Imports DrataVia.AccessManagement
Imports System.Web

''' <summary>
'''     Permite a criação de formulários dinamicamente.
''' </summary>
<ToolboxData("<{0}:FormsControl runat=""server""></{0}:FormsControl>")>
Partial Public Class FormsControl
    Inherits Control

#Region "Class Members"
    ''' <summary>
    ''' Raw text passed to XmlSource; it is stored even when parsing it later fails.
    ''' </summary>
    Private strXmlSource As String
    ''' <summary>
    ''' Raw text passed to XmlConfig; it is stored even when parsing it fails.
    ''' </summary>
    Private strXmlConfig As String
    ''' <summary>
    ''' Turns each ControlValidation into validator output for a control; the constructor sets it to
    ''' a ControlBuilderDirector, and ControlBuilder can replace it before LoadValidators runs.
    ''' </summary>
    Private objControlBuilder As IControlBuilder
    ''' <summary>
    ''' Parsed field configuration that LoadAttributes and LoadValidators query; assigning an empty
    ''' XmlConfig leaves the document loaded earlier in place.
    ''' </summary>
    Private objXmlConfig As New XmlDocument
    ''' <summary>
    ''' Parsed data-source list from XmlSource, replaced on every non-empty assignment.
    ''' </summary>
    Private objXmlDataSources As New XmlDocument
#End Region

#Region "Caching Members"
    Private _objFormControl As IFormsModel

    Public Property IsEmpty As Boolean

    ''' <summary>
    ''' Casts Parent to IFormsModel on first read and caches the result; when Parent does not
    ''' implement the interface, TryCast yields Nothing, which is not cached, so the cast is retried
    ''' on every read.
    ''' </summary>
    Private ReadOnly Property ObjFormControl As IFormsModel
        Get
            If (_objFormControl Is Nothing) Then
                _objFormControl = TryCast(Parent, IFormsModel)
            End If

            Return _objFormControl
        End Get
    End Property

#End Region

    Private objSubjectAdapter As ISubjectAdapter
    Private strSubjectAdapter As String = "SubjectAdapter1"

    ''' <summary>
    ''' Indicates the datasources available for the form
    ''' </summary>
    Public Property XmlDataSources As Hashtable
        Get
            ' Late-bound through CObj, so the hashtable lives on the parent control and is shared
            ' with anything else that reads it there; a parent without this member fails at run
            ' time.
            Return CObj(Parent).XmlDataSources
        End Get
        Set
            CObj(Parent).XmlDataSources = Value
        End Set
    End Property

    Public Property ControlBuilder As IControlBuilder
        Set
            objControlBuilder = Value
        End Set
        Get
            Return objControlBuilder
        End Get
    End Property

    Private Property WebParams As String
        Get
            ' Falls back to -1 when nothing is stored, which this String property returns as "-1",
            ' so "never set" differs from an empty string.
            If ViewState("webparams") Is Nothing Then
                Return -1
            Else
                Return ViewState("webparams")
            End If
        End Get
        Set(ByVal Value As String)
            ' Kept in ViewState so the value survives postbacks of the same page.
            ViewState.Add("webparams", Value)
        End Set
    End Property

    Public Property XmlSource As String
        Set
            Try
                strXmlSource = value
                ' An empty string skips parsing, so data sources registered by an earlier
                ' assignment stay in the hashtable.
                If (XmlSource <> "") Then

                    objXmlDataSources.LoadXml(XmlSource)
                    If XmlDataSources Is Nothing Then XmlDataSources = New Hashtable
                    ' Only DATASOURCE elements one level under the root with TYPE='XML' are read
                    ' from disk; the path is the parent's XML directory and the NAME attribute
                    ' joined with no separator added.
                    For Each xmlNode As System.Xml.XmlNode In objXmlDataSources.SelectNodes("*/DATASOURCE[@TYPE='XML']")
                        Dim xmlDS As New System.Xml.XmlDocument
                        xmlDS.Load(CObj(Parent).GetXmlDirectory & xmlNode.Attributes("NAME").Value)
                        ' The first document registered under a name wins; a later element with
                        ' the same NAME is still read from disk but then discarded.
                        If Not XmlDataSources.ContainsKey(xmlNode.Attributes("NAME").Value) Then
                            XmlDataSources.Add(xmlNode.Attributes("NAME").Value, xmlDS)
                        End If
                    Next

                    ' Dependencies are resolved only after every XML data source in the list has
                    ' been added to the hashtable.
                    LoadDSDependencies()
                End If
            Catch ex As Exception
                ' Any failure, such as a missing file or NAME attribute, is logged and swallowed,
                ' so the setter never throws and the data sources after the failing one are not
                ' loaded.
                DrataVia.Monitoring.Events.Raise(EventTypes.Err, "SelbeRa.Toolbox.Web.UI.FormsControl.XmlSource", ex.ToString, EventCodes.SelbeRa_Toolbox, Nothing)
            End Try
        End Set
        Get
            Return strXmlSource
        End Get

    End Property

    ''' <summary>
    ''' Expõe o xml de configuração de FormsControl
    ''' </summary>
    ''' <value>The XML config.</value>
    ''' <remarks>Um xml como abaixo:
    '''    <!-- Sections Configuration --> 
    '''	
    '''&lt;ControlConfig&gt;
    '''  &lt;Objetos&gt;	    	
    '''    &lt;DescricaoStatus&gt;
    '''      &lt;Visivel&gt;True&lt;/Visivel&gt;
    '''      &lt;Obrigatorio&gt;False&lt;/Obrigatorio&gt;
    '''      &lt;TipoCampo&gt;TextBox&lt;/TipoCampo&gt;
    '''      &lt;TextBoxWidth&gt;100&lt;/TextBoxWidth&gt;
    '''    &lt;/DescricaoStatus&gt;
    '''    &lt;Observacao&gt;
    '''      &lt;Visivel&gt;True&lt;/Visivel&gt;
    '''      &lt;Obrigatorio&gt;False&lt;/Obrigatorio&gt;
    '''      &lt;TipoCampo&gt;WYSIWYG&lt;/TipoCampo&gt;
    '''      &lt;TextBoxWidth&gt;400&lt;/TextBoxWidth&gt;
    '''      &lt;TextBoxHeight&gt;&lt;/TextBoxHeight&gt;
    '''    &lt;/Observacao&gt;
    '''   &lt;/Objetos&gt;	    					
    '''&lt;/ControlConfig&gt;
    '''</remarks>
    Public Property XmlConfig As String
        Set
            Try
                strXmlConfig = value
                If (XmlConfig <> "") Then
                    ' LoadXml replaces the previous document as a whole; a parse error is logged
                    ' below and not rethrown.
                    objXmlConfig.LoadXml(XmlConfig)
                End If
            Catch ex As Exception
                DrataVia.Monitoring.Events.Raise(EventTypes.Err, "SelbeRa.Toolbox.Web.UI.FormsControl.XmlConfig", ex.ToString, EventCodes.SelbeRa_Toolbox, Nothing)
            End Try
        End Set
        Get
            Return strXmlConfig
        End Get
    End Property

    Private _HasWorkflowCheckedXmlSource As Boolean

    Public Property HasWorkflowCheckedXmlSource() As Boolean
        Get
            Return _HasWorkflowCheckedXmlSource
        End Get
        Set(ByVal Value As Boolean)
            _HasWorkflowCheckedXmlSource = Value
        End Set
    End Property

    ''' <summary>
    ''' Shared, so every FormsControl in the application domain sees one value instead of one per
    ''' instance.
    ''' </summary>
    Private Shared _MethodAlreadyStarted As Boolean
    Private ExecDependencies As New Dictionary(Of String, List(Of String))
#Region "Constantes"
    Private Const FORM_URLENCODED_CONTENTTYPE As String = "application/x-www-form-urlencoded"
#End Region
    Private anexoArrays As New Dictionary(Of String, RestApiAdditionalAttachements)

#Region "Contructor"

    Sub New()
        ' Gives LoadValidators a builder even when no ControlBuilder is ever assigned.
        objControlBuilder = New ControlBuilderDirector
    End Sub

#End Region

#Region "PageEvents"

    Private Sub FormsControl_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyClass.Load
        ' The measurement opened here is closed in PreRender, so both events must fire for it to
        ' pair up; change events are wired during Load.
        StartPerformanceMonitoring()
        Me.MakeChangeEvents()
    End Sub

    Private Sub FormsControl_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyClass.PreRender
        ClosePerformanceMonitoring()
    End Sub

#End Region

    ''' <summary>
    ''' For each configured field with a non-blank Apelido, this tags the rendered element with a
    ''' FieldName attribute. The compiled type name of a user control ends in its file name plus
    ''' _ASCX, so the suffix picks which inner child receives the attribute. For example, an
    ''' Observacao element with Apelido Notes, bound to the TextBox user control, adds
    ''' FieldName="Notes" to its inner txtBox. Controls that match no branch are left unchanged.
    ''' </summary>
    Public Sub LoadAttributes()

        Dim objControl As System.Web.UI.Control
        ' Element names must equal the names FindControlByName searches for under Parent; an
        ' element with no matching control is skipped.
        For Each objNode In objXmlConfig.SelectNodes("*/Objetos/*")
            objControl = Me.FindControlByName(objNode.Name, Me.Parent)
            If Not objControl Is Nothing Then
                Dim strAlias As String = String.Empty
                If objNode("Apelido") IsNot Nothing Then
                    strAlias = objNode("Apelido").InnerText
                End If

                If Not String.IsNullOrWhiteSpace(strAlias) Then
                    ' Upper-casing makes the suffix and prefix tests below independent of the type
                    ' name's casing.
                    Dim strTypeName As String = objControl.GetType.FullName.ToUpper
                    If strTypeName.EndsWith("TEXTBOX_ASCX") Then
                        Dim controlTxtBox As Control = CType(objControl, UserControl).FindControl("txtBox")
                        If Not controlTxtBox Is Nothing Then
                            CType(controlTxtBox, System.Web.UI.WebControls.TextBox).Attributes.Add("FieldName", strAlias)
                        End If
                    ElseIf strTypeName.EndsWith("FORMSFILEUPLOAD_ASCX") Then
                        ' The upload control receives the attribute on both its pnlUpload and
                        ' pnlFile panels, each one only if it is found.
                        Dim controlPanelUploader As Control = CType(objControl, UserControl).FindControl("pnlUpload")
                        If Not controlPanelUploader Is Nothing Then
                            CType(controlPanelUploader, System.Web.UI.WebControls.Panel).Attributes.Add("FieldName", strAlias)
                        End If
                        Dim controlPanelFile As Control = CType(objControl, UserControl).FindControl("pnlFile")
                        If Not controlPanelFile Is Nothing Then
                            CType(controlPanelFile, System.Web.UI.WebControls.Panel).Attributes.Add("FieldName", strAlias)
                        End If
                    ElseIf strTypeName.EndsWith("FORMSACCESSLIST_ASCX") Then
                        Dim controlDiv As Control = CType(objControl, UserControl).FindControl("divControl")
                        If Not controlDiv Is Nothing Then
                            CType(controlDiv, HtmlControls.HtmlGenericControl).Attributes.Add("FieldName", strAlias)
                        End If
                    ElseIf strTypeName.EndsWith("HTMLCONTROL_ASCX") Then
                        Dim controlDiv As Control = CType(objControl, UserControl).FindControl("divControl")
                        If Not controlDiv Is Nothing Then
                            CType(controlDiv, HtmlControls.HtmlGenericControl).Attributes.Add("FieldName", strAlias)
                        End If
                    ElseIf strTypeName.StartsWith("DRATAVIA.SELBERA.TOOLBOX") Then
                        CType(objControl, System.Web.UI.WebControls.WebControl).Attributes.Add("FieldName", strAlias)
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' This method only affects fields bound to a control that implements IObserver. For each such
    ''' field it applies the length limit, then client key masks chosen by TipoCampo and
    ''' ValidacaoCustomizada. For enabled controls and Decimal fields it also builds a
    ''' ControlValidation with required, regex, custom and range rules, and passes it to the control
    ''' builder. It reads objXmlConfig, so XmlConfig must already be set.
    ''' </summary>
    Public Sub LoadValidators()
        ' Every failure inside the loop lands in the single Catch below. A missing TipoCampo
        ' element or a control that is not a TextBox stops the loop, so later nodes get no
        ' masks or validators.
        Try

            Dim objValidation As ControlValidation
            Dim strRequiredMsg As String
            Dim strRegExMsg As String
            Dim ctrl As Control
            Dim strPrecisao As String
            Dim boolValidationCustomized As Boolean
            Dim strToolTip As String
            Dim boolIsObrigatory As Boolean
            For Each objNode As System.Xml.XmlNode In objXmlConfig.SelectNodes("*/Objetos/*")
                ' Precision resets to 2 for each node; a numeric Precisao is normalised through
                ' Integer, so "2.0" becomes "2". The result feeds both the currency mask and the
                ' Currency/Double choice below.
                strPrecisao = "2"
                If objNode("Precisao") IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(objNode("Precisao").InnerText) AndAlso IsNumeric(objNode("Precisao").InnerText) Then
                    strPrecisao = CType(objNode("Precisao").InnerText, Integer).ToString
                End If
                ctrl = Me.FindControlByName(objNode.Name, Me.Parent)
                ' Controls whose type does not implement an interface named IObserver get no
                ' masks, limits or validator.
                If Not ctrl Is Nothing AndAlso Not ctrl.GetType.GetInterface("IObserver") Is Nothing Then
                    ' The length limit goes to the inner txtBox of the TextBox user control, or to
                    ' the control itself when it is a plain TextBox; the same step is repeated in
                    ' the validated branch below.
                    If Not objNode("MaxLenght") Is Nothing AndAlso ctrl.GetType.FullName.ToUpper = "ASP.WFCONTROLS_SELBERA_TEXTBOX_ASCX" Then CType(ctrl.FindControl("txtBox"), System.Web.UI.WebControls.TextBox).MaxLength = CType(objNode("MaxLenght").InnerText, Integer)
                    If Not objNode("MaxLenght") Is Nothing AndAlso Me.IsTyped(ctrl, GetType(TextBox)) Then CType(ctrl, TextBox).MaxLength = CType(objNode("MaxLenght").InnerText, Integer)
                    If Not objNode("ValidacaoCustomizada") Is Nothing Then
                        ' With no inner txtBox, the control itself is treated as a TextBox. CPF
                        ' sets MaxLength 14, CNPJ sets 18 and upper-cases the value on blur, and
                        ' any other value adds no mask here.
                        If ctrl.FindControl("txtBox") Is Nothing Then
                            If objNode("ValidacaoCustomizada").InnerText.Equals("CPF", StringComparison.InvariantCultureIgnoreCase) Then
                                CType(ctrl, TextBox).Attributes.Add("onKeyPress", "return MaskCPF(this, GetKeyCode(event));")
                                CType(ctrl, TextBox).MaxLength = 14
                            ElseIf objNode("ValidacaoCustomizada").InnerText.Equals("CNPJ", StringComparison.InvariantCultureIgnoreCase) Then
                                CType(ctrl, TextBox).Attributes.Add("onKeyPress", "return MaskCNPJ(this, GetKeyCode(event));")
                                CType(ctrl, TextBox).Attributes.Add("onblur", "this.value = this.value.toUpperCase();")
                                CType(ctrl, TextBox).MaxLength = 18
                            End If
                        Else
                            If objNode("ValidacaoCustomizada").InnerText.Equals("CPF", StringComparison.InvariantCultureIgnoreCase) Then
                                CType(ctrl.FindControl("txtBox"), System.Web.UI.WebControls.TextBox).Attributes.Add("onKeyPress", "return MaskCPF(this, GetKeyCode(event));")
                                CType(ctrl.FindControl("txtBox"), System.Web.UI.WebControls.TextBox).MaxLength = 14
                            ElseIf objNode("ValidacaoCustomizada").InnerText.Equals("CNPJ", StringComparison.InvariantCultureIgnoreCase) Then
                                CType(ctrl.FindControl("txtBox"), System.Web.UI.WebControls.TextBox).Attributes.Add("onKeyPress", "return MaskCNPJ(this, GetKeyCode(event));")
                                CType(ctrl.FindControl("txtBox"), System.Web.UI.WebControls.TextBox).Attributes.Add("onblur", "this.value = this.value.toUpperCase();")
                                CType(ctrl.FindControl("txtBox"), System.Web.UI.WebControls.TextBox).MaxLength = 18
                            End If
                        End If
                    End If
                    ' LCase makes TipoCampo matching case-insensitive, so "Int" and "INT" both
                    ' reach "int"; a type that matches no case gets no mask.
                    Select Case LCase(objNode("TipoCampo").InnerText)
                        Case "int"
                            If ctrl.FindControl("txtBox") Is Nothing Then
                                CType(ctrl, TextBox).Attributes.Add("onKeyPress", "return MaskNumber(this, GetKeyCode(event));")
                            Else
                                CType(ctrl.FindControl("txtBox"), System.Web.UI.WebControls.TextBox).Attributes.Add("onKeyPress", "return MaskNumber(this, GetKeyCode(event));")
                            End If
                        Case "datetime"
                            ' Date masks apply only to controls without an inner txtBox.
                            ' TipoCampoDescr exactly "DATETIME" selects the date-time mask with
                            ' MaxLength 16; anything else selects the date mask with MaxLength 10.
                            If ctrl.FindControl("txtBox") Is Nothing Then
                                If objNode("TipoCampoDescr") IsNot Nothing AndAlso objNode("TipoCampoDescr").InnerText.Equals("DATETIME") Then
                                    CType(ctrl, TextBox).Attributes.Add("onKeyPress", "return MaskDateTime(this, GetKeyCode(event));")
                                    CType(ctrl, TextBox).MaxLength = 16
                                Else
                                    CType(ctrl, TextBox).Attributes.Add("onKeyPress", "return MaskDate(this, GetKeyCode(event));")
                                    CType(ctrl, TextBox).MaxLength = 10
                                End If
                            End If
                        Case "decimal"

                            ' The culture prefix chooses the mask function, and precision is
                            ' passed as its third argument. For example, precision 4 under a
                            ' non-EN culture yields "return MaskCurrency(this, event,4);".
                            If Library.Settings.CurrentCulture.ToUpper.StartsWith("EN") Then
                                If ctrl.FindControl("txtBox") Is Nothing Then
                                    CType(ctrl, TextBox).Attributes.Add("onKeyPress", String.Format("return MaskCurrencyEN(this, event,{0});", strPrecisao))
                                Else
                                    CType(ctrl.FindControl("txtBox"), System.Web.UI.WebControls.TextBox).Attributes.Add("onKeyPress", String.Format("return MaskCurrencyEN(this, event,{0});", strPrecisao))
                                End If
                            Else
                                If ctrl.FindControl("txtBox") Is Nothing Then
                                    CType(ctrl, TextBox).Attributes.Add("onKeyPress", String.Format("return MaskCurrency(this, event,{0});", strPrecisao))
                                Else
                                    CType(ctrl.FindControl("txtBox"), System.Web.UI.WebControls.TextBox).Attributes.Add("onKeyPress", String.Format("return MaskCurrency(this, event,{0});", strPrecisao))
                                End If
                            End If

                    End Select

                    ' AndAlso binds tighter than OrElse, so this reads IsEnabled(ctrl) OrElse a
                    ' Decimal TipoCampo. Disabled fields therefore still get validators when
                    ' TipoCampo is exactly "Decimal". This lookup uses ctrl.ID rather than the
                    ' node name, and its comparison is case-sensitive.
                    If Me.IsEnabled(ctrl) OrElse Not Me.objXmlConfig.SelectSingleNode("*/Objetos/" & ctrl.ID & "/TipoCampo") Is Nothing AndAlso Me.objXmlConfig.SelectSingleNode("*/Objetos/" & ctrl.ID & "/TipoCampo").InnerText = "Decimal" Then
                        ' Required message precedence: ObrigatorioMsg first, then ToolTip when the
                        ' control has a ToolTip property, then a glossary text followed by Apelido
                        ' when Obrigatorio reads TRUE in any casing.
                        If Not objNode("ObrigatorioMsg") Is Nothing AndAlso objNode("ObrigatorioMsg").InnerText.Trim() <> "" Then
                            strRequiredMsg = objNode("ObrigatorioMsg").InnerText
                        ElseIf Not objNode("ToolTip") Is Nothing AndAlso Not ctrl.GetType.GetProperty("ToolTip") Is Nothing Then
                            strRequiredMsg = objNode("ToolTip").InnerText
                        ElseIf Not objNode("Obrigatorio") Is Nothing AndAlso objNode("Obrigatorio").InnerText.ToUpper = "TRUE" Then
                            strRequiredMsg = SelbeRa.Management.MngGlossary.GetText("T98") & " " & objNode("Apelido").InnerText
                        End If

                        ' This flag is true only when ValidacaoMsg is given; it later makes the
                        ' range message reuse strRegExMsg instead of the tooltip-based text.
                        boolValidationCustomized = False
                        If Not objNode("ValidacaoMsg") Is Nothing AndAlso objNode("ValidacaoMsg").InnerText.Trim() <> "" Then
                            strRegExMsg = objNode("ValidacaoMsg").InnerText
                            boolValidationCustomized = True
                        ElseIf Not objNode("ToolTip") Is Nothing AndAlso Not ctrl.GetType.GetProperty("ToolTip") Is Nothing Then
                            strRegExMsg = objNode("ToolTip").InnerText & " " & SelbeRa.Management.MngGlossary.GetText("E19")
                        Else
                            ' Without ValidacaoMsg or a usable ToolTip, the message is built from
                            ' Apelido whenever a regex or a custom validation is configured.
                            If Not objNode("ExpressaoRegular") Is Nothing AndAlso objNode("ExpressaoRegular").InnerText <> "" Then
                                strRegExMsg = objNode("Apelido").InnerText & " " & SelbeRa.Management.MngGlossary.GetText("E19")
                            End If
                            If Not objNode("ValidacaoCustomizada") Is Nothing AndAlso objNode("ValidacaoCustomizada").InnerText <> "" Then
                                strRegExMsg = objNode("Apelido").InnerText & " " & SelbeRa.Management.MngGlossary.GetText("E19")
                            End If
                        End If

                        ' The tooltip goes to the inner element for the TextBox and HtmlControl
                        ' user controls, and to the control itself through reflection otherwise;
                        ' strToolTip falls back to Apelido for the range messages below.
                        If Not objNode("ToolTip") Is Nothing AndAlso Not ctrl.GetType.GetProperty("ToolTip") Is Nothing Then
                            If ctrl.GetType.FullName.ToUpper = "ASP.WFCONTROLS_SELBERA_TEXTBOX_ASCX" Then
                                CType(ctrl.FindControl("txtBox"), System.Web.UI.WebControls.TextBox).ToolTip = objNode("ToolTip").InnerText
                            ElseIf ctrl.GetType.FullName.ToUpper = "ASP.WFCONTROLS_SELBERA_HTMLCONTROL_ASCX" Then
                                CObj(ctrl.FindControl("HTMLContent")).ToolTip = objNode("ToolTip").InnerText
                            Else
                                ctrl.GetType.GetProperty("ToolTip").SetValue(ctrl, objNode("ToolTip").InnerText, Nothing)
                            End If
                            strToolTip = objNode("ToolTip").InnerText
                        Else
                            strToolTip = objNode("Apelido").InnerText
                        End If

                        ' The length limit is reapplied here for the validated controls, with the
                        ' same rules as above.
                        If Not objNode("MaxLenght") Is Nothing AndAlso ctrl.GetType.FullName.ToUpper = "ASP.WFCONTROLS_SELBERA_TEXTBOX_ASCX" Then CType(ctrl.FindControl("txtBox"), System.Web.UI.WebControls.TextBox).MaxLength = CType(objNode("MaxLenght").InnerText, Integer)
                        If Not objNode("MaxLenght") Is Nothing AndAlso Me.IsTyped(ctrl, GetType(TextBox)) Then CType(ctrl, TextBox).MaxLength = CType(objNode("MaxLenght").InnerText, Integer)

                        ' Only the exact text "True" marks the field as required here, whereas the
                        ' message selection above accepts any casing.
                        boolIsObrigatory = Not objNode("Obrigatorio") Is Nothing AndAlso objNode("Obrigatorio").InnerText = "True"

                        objValidation = New ControlValidation
                        ' Derived from the control ID; the same string is written to the control's
                        ' Validator property below so the control and its validator refer to each
                        ' other.
                        objValidation.ID = "objValidation" & ctrl.ID
                        objValidation.Required = boolIsObrigatory

                        If Not objNode("ExpressaoRegular") Is Nothing AndAlso objNode("ExpressaoRegular").InnerText <> "" Then
                            objValidation.RegEx = objNode("ExpressaoRegular").InnerText
                            objValidation.RegExMessage = strRegExMsg
                        End If

                        If Not objNode("ValidacaoCustomizada") Is Nothing AndAlso objNode("ValidacaoCustomizada").InnerText <> "" Then
                            objValidation.CustomValidator = objNode("ValidacaoCustomizada").InnerText
                            objValidation.CustomValidatorMessage = strRegExMsg
                        End If

                        If objValidation.Required Then objValidation.RequiredMessage = strRequiredMsg

                        ' File upload controls always use the UPLOAD custom validator with a
                        ' glossary message, overriding any ValidacaoCustomizada; a non-blank
                        ' FileName is assigned late-bound.
                        If ctrl.GetType.FullName.ToUpper = "ASP.WFCONTROLS_SELBERA_FORMSFILEUPLOAD_ASCX" Then
                            objValidation.CustomValidator = "UPLOAD"
                            objValidation.CustomValidatorMessage = SelbeRa.Management.MngGlossary.GetText("errfileformat")
                            If Not objNode("FileName") Is Nothing AndAlso Not String.IsNullOrWhiteSpace(objNode("FileName").InnerText) Then
                                CObj(ctrl).FileName = objNode("FileName").InnerText
                            End If
                        End If

                        ' Range is "min;max". Each part is taken only if it parses as a date
                        ' or is %%TODAY%%, which becomes the time the page is built. Any other
                        ' part, numbers included, leaves the bound empty, so the per-type
                        ' defaults below apply. Text without ';' gives only the minimum.
                        If Not objNode("Range") Is Nothing AndAlso objNode("Range").InnerText <> "" Then
                            If Not objNode("Range").InnerText.Split(";"c)(0) Is Nothing Then
                                If IsDate(objNode("Range").InnerText.Split(";"c)(0)) Then
                                    objValidation.RangeMinimum = objNode("Range").InnerText.Split(";"c)(0)
                                ElseIf objNode("Range").InnerText.Split(";"c)(0) = "%%TODAY%%" Then
                                    objValidation.RangeMinimum = Date.Now()
                                End If
                            End If
                            If objNode("Range").InnerText.Split(";"c).Length > 1 Then
                                If IsDate(objNode("Range").InnerText.Split(";"c)(1)) Then
                                    objValidation.RangeMaximum = objNode("Range").InnerText.Split(";"c)(1)
                                ElseIf objNode("Range").InnerText.Split(";"c)(1) = "%%TODAY%%" Then
                                    objValidation.RangeMaximum = Date.Now()
                                End If
                            End If
                        End If

                        ' Per-type defaults fill any bound that Range left empty. For example, int
                        ' with Range ";" yields Integer.MinValue to Integer.MaxValue, and datetime
                        ' defaults to "1500/1/1 00:00" through Date.MaxValue.
                        Select Case LCase(objNode("TipoCampo").InnerText)
                            Case "int"
                                'Esta mensagem deve ser tratada no cerne do validator
                                objValidation.RangeMessage = IIf(boolValidationCustomized, strRegExMsg, strToolTip & ": " & SelbeRa.Management.MngGlossary.GetText("E17"))
                                objValidation.Type = ValidationDataType.Integer
                                If objValidation.RangeMinimum = "" Then objValidation.RangeMinimum = Integer.MinValue
                                If objValidation.RangeMaximum = "" Then objValidation.RangeMaximum = Integer.MaxValue
                            Case "datetime"
                                'Esta mensagem deve ser tratada no cerne do validator
                                objValidation.RangeMessage = IIf(boolValidationCustomized, strRegExMsg, strToolTip & ": " & SelbeRa.Management.MngGlossary.GetText("E18"))
                                If (objValidation.RangeMinimum = "") Then objValidation.RangeMinimum = "1500/1/1 00:00"
                                If (objValidation.RangeMaximum = "") Then objValidation.RangeMaximum = Date.MaxValue
                                objValidation.Type = ValidationDataType.Date
                            Case "decimal"
                                objValidation.RangeMessage = IIf(boolValidationCustomized, strRegExMsg, strToolTip & ": " & SelbeRa.Management.MngGlossary.GetText("E19"))
                                If (objValidation.RangeMinimum = "") Then objValidation.RangeMinimum = -179769313486540
                                If (objValidation.RangeMaximum = "") Then objValidation.RangeMaximum = 179769313486540
                                ' Precision below 3 validates as Currency and 3 or more as Double;
                                ' for example, the default "2" gives Currency and "4" gives
                                ' Double.
                                If CDbl(strPrecisao) < 3 Then
                                    objValidation.Type = ValidationDataType.Currency
                                Else
                                    objValidation.Type = ValidationDataType.Double
                                End If
                        End Select

                        ' Registration happens only for controls that expose a Validator property.
                        ' The validator is added to the control's parent, and the builder then
                        ' wires it to the inner element holding the value for each known user
                        ' control.
                        If Not ctrl.GetType.GetProperty("Validator") Is Nothing Then
                            ctrl.GetType.GetProperty("Validator").SetValue(ctrl, objValidation.ID, Nothing)
                            ControValidationBuilder.AddControl(ctrl.Parent, objValidation)
                            If ctrl.GetType.FullName.ToUpper = "ASP.WFCONTROLS_SELBERA_TEXTBOX_ASCX" Then
                                Me.objControlBuilder.BuildControl(ctrl, ctrl.FindControl("txtBox"))
                                Me.objControlBuilder.BuildPage(ctrl)
                            ElseIf ctrl.GetType.FullName.ToUpper = "ASP.WFCONTROLS_SELBERA_FORMSFILEUPLOAD_ASCX" Then
                                Me.objControlBuilder.BuildControl(ctrl, ctrl.FindControl("hidFileName"))
                                Me.objControlBuilder.BuildPage(ctrl)
                            ElseIf ctrl.GetType.FullName.ToUpper = "ASP.WFCONTROLS_SELBERA_FORMSACCESSLIST_ASCX" Then
                                Me.objControlBuilder.BuildControl(ctrl, ctrl.FindControl("lbxAceitosHidden"))
                                Me.objControlBuilder.BuildPage(ctrl)
                            ElseIf ctrl.GetType.FullName.ToUpper = "ASP.WFCONTROLS_SELBERA_HTMLCONTROL_ASCX" Then
                                Me.objControlBuilder.BuildControl(ctrl, ctrl.FindControl("HTMLContent"))
                                Me.objControlBuilder.BuildPage(ctrl)
                            ElseIf ctrl.GetType.FullName.ToUpper = "ASP.WFCONTROLS_SELBERA_FORMSCHILD_ASCX" Then
                                Me.objControlBuilder.BuildControl(ctrl, ctrl.FindControl("txtValidatorField"))
                                Me.objControlBuilder.BuildPage(ctrl)

                            Else
                                ' Other controls are built against their parent, and the
                                ' page-level build also runs on that parent.
                                Me.objControlBuilder.BuildControl(ctrl.Parent, ctrl)
                                Me.objControlBuilder.BuildPage(ctrl.Parent)

                            End If
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.Err, "SelbeRa.Toolbox.Web.UI.FormsControl.LoadValidators", ex.ToString, EventCodes.SelbeRa_Toolbox, Nothing)
        End Try
    End Sub

End Class

'END CLASS DEFINITION FormsControl
