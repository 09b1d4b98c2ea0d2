' Binds form controls to configured data sources and default values, driven by two XML documents.
' objXmlConfig describes each form object: the element name is the control name, and its children
' are Procedure, Items and DSDependent. objXmlDataSources holds DATASOURCE definitions found by
' their NAME attribute. LoadDefaultValues, LoadDataSources and UpdateDependentDataSources each
' walk the Procedure nodes, find the matching control and pass it with its DATASOURCE node to
' LoadDataSourceItem, which fetches a DataSet through GetContentData and applies it with
' LoadDataSourceToControl. After bulk loads, UpdateDependentProperties reapplies visibility and
' editability, and each touched control is redrawn through IObserver.Refresh.
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Reflection
Imports System.Web
Imports System.Xml
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.Library
Imports DrataVia.Monitoring
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex
Imports DrataVia.SelbeRa.Management
Imports DrataVia.ValdaRex.PortalCore
Imports DrataVia.SelbeRa.Toolbox.Entity
Imports DrataVia.WFWorkflow
Imports System.Collections.Generic
Imports DrataVia.SelbeRa.Structs
Imports System.Web.UI.HtmlControls
Imports DrataVia.Objects
Imports DrataVia.AccessManagement
Imports System.Web.ClientServices

Partial Public Class FormsControl
	Inherits Control

#Region "Vars"

#End Region 'Vars

#Region "Methods"

       ''' <summary>
       ''' Web controls are matched by type or subclass through IsTyped. The form's own user
       ''' controls are matched by the upper-cased full name of their compiled .ascx runtime type,
       ''' so renaming or moving those .ascx files changes the names compared here. An enum value
       ''' without a case yields False.
       ''' </summary>
       Private Function TestControlType(controlObject As Object, controlType As ControlTypes) As Boolean

           Select Case controlType

               Case ControlTypes.TextBox

                   Return controlObject.[GetType]().FullName.ToUpper() = "ASP.WFCONTROLS_SELBERA_TEXTBOX_ASCX"

               Case ControlTypes.DropDownList

                   Return IsTyped(controlObject, GetType(DropDownList))

               Case ControlTypes.RadioButtonList

                   Return IsTyped(controlObject, GetType(RadioButtonList))

               Case ControlTypes.CheckBoxList

                   Return IsTyped(controlObject, GetType(CheckBoxList))

               Case ControlTypes.FileUpload

                   Return controlObject.[GetType]().FullName.ToUpper() = "ASP.WFCONTROLS_SELBERA_FORMSFILEUPLOAD_ASCX"

               Case ControlTypes.Label

                   Return IsTyped(controlObject, GetType(Label))

               Case ControlTypes.ListaAcesso

                   Return controlObject.[GetType]().FullName.ToUpper() = "ASP.WFCONTROLS_SELBERA_FORMSACCESSLIST_ASCX"

               Case ControlTypes.HTMLControl

                   Return controlObject.[GetType]().FullName.ToUpper() = "ASP.WFCONTROLS_SELBERA_HTMLCONTROL_ASCX"

           End Select

           Return False

       End Function

       Private Function IsTyped(Instance As Object, InstanceType As Type) As Boolean

           ' True for the exact type or any class derived from it; Instance must not be Nothing,
           ' since GetType is called on it.
           Return (Instance.GetType() Is InstanceType) OrElse Instance.GetType().IsSubclassOf(InstanceType)

       End Function

       ''' <summary>
       ''' Reads the TYPE attribute case-insensitively, so TYPE="Rest" maps to RESTSERVICE and
       ''' "FORMULARIO" maps to FORM. A missing node, a missing or blank attribute, or an
       ''' unrecognized value all give NONE, which every caller treats as no usable data source.
       ''' </summary>
       Private Function GetDSType(ByVal configNode As XmlNode) As DataSourceTypes

           If configNode Is Nothing OrElse configNode.Attributes("TYPE") Is Nothing OrElse String.IsNullOrWhiteSpace(configNode.Attributes("TYPE").Value) Then Return DataSourceTypes.NONE

           Select Case configNode.Attributes("TYPE").Value.ToUpper()

               Case "XML"

                   Return DataSourceTypes.XML

               Case "PROCEDURE"

                   Return DataSourceTypes.PROCEDURE

               Case "FORMULARIO"

                   Return DataSourceTypes.FORM

               Case "WEBSERVICE"

                   Return DataSourceTypes.SOAPSERVICE

               Case "REST"

                   Return DataSourceTypes.RESTSERVICE

           End Select

           Return DataSourceTypes.NONE

       End Function

       ''' <summary>
       ''' Same as LoadDefaultValues(False): every configured default is applied, whatever the
       ''' control already holds.
       ''' </summary>
       Public Sub LoadDefaultValues()

           LoadDefaultValues(False)

       End Sub

       ''' <summary>
       ''' When a Procedure node names a NomeProcedureSel data source, its result is loaded with
       ''' isListBind False, so it lands in the selection or Text rather than rebuilding the item
       ''' list. Otherwise the object's own Text node is written straight into the control.
       ''' isListValue is True only for controls exposing a DataSource property, which steers list
       ''' controls to selection and other controls to Text.
       ''' </summary>
       Public Sub LoadDefaultValues(isObjectLoaded As Boolean)

           Try

               ' Nothing is done unless both documents exist and the data-source document has
               ' content; this also guards the SelectSingleNode calls on objXmlDataSources below.
               If objXmlConfig Is Nothing OrElse objXmlDataSources Is Nothing OrElse String.IsNullOrWhiteSpace(objXmlDataSources.InnerXml) Then

                   Return

               End If

               For Each objNodeConfig As XmlNode In objXmlConfig.SelectNodes("*/Objetos/*/Procedure")

                   Try

                       ' The control is found by the element name of the object node that owns
                       ' this Procedure node, searching from Parent.
                       Dim objControl As Control = FindControlByName(objNodeConfig.ParentNode.Name, Parent)

                       If objControl Is Nothing Then Continue For

                       ' With isObjectLoaded, controls that already carry a value keep it; see
                       ' HasLoadedValue.
                       If HasLoadedValue(isObjectLoaded, objControl) Then Continue For

                       Dim contentModified As Boolean = False, updateBind As Boolean = False

                       Dim objNodeSource As XmlNode = Nothing

                       If objNodeConfig("NomeProcedureSel") IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(objNodeConfig("NomeProcedureSel").InnerText) Then

                           ' Data sources are matched on their NAME attribute one level below the
                           ' data-source root. An unmatched name gives Nothing and therefore NONE,
                           ' and the control is then left untouched.
                           objNodeSource = objXmlDataSources.SelectSingleNode(String.Format("*/DATASOURCE[@NAME='{0}']", objNodeConfig("NomeProcedureSel").InnerText))

                           If Not GetDSType(objNodeSource) = DataSourceTypes.NONE Then

                               updateBind = LoadDataSourceItem(objControl, objNodeConfig, objNodeSource, False, False, objControl.GetType().GetProperty("DataSource") IsNot Nothing)

                               contentModified = True

                           End If

                       Else

                           objNodeSource = objNodeConfig.ParentNode.SelectSingleNode("Text")

                           If objNodeSource IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(objNodeSource.InnerText) Then

                               ' Used only when no NomeProcedureSel is configured; the text is
                               ' trimmed, and whitespace-only text is ignored.
                               UpdateValueToControl(objControl, "Text", objNodeSource.InnerText.Trim())

                               contentModified = True

                           End If

                       End If

                       ' Refresh is skipped for the file-upload control. Every other control
                       ' reaching this cast must implement IObserver; otherwise the
                       ' InvalidCastException is logged by the per-control handler and the loop
                       ' moves on to the next node.
                       If contentModified AndAlso Not TestControlType(objControl, ControlTypes.FileUpload) Then

                           CType(objControl, IObserver).Refresh(updateBind)

                       End If

                   Catch ex As Exception

                       ' Errors are caught per control, so one bad configuration entry does not
                       ' stop the remaining defaults.
                       DrataVia.Monitoring.Events.Raise(EventTypes.[Error], "FormsControl.LoadDefaultValues.Control", ex.ToString(), EventCodes.FORMSCONTROL_LOAD_VALUES_ERROR, Nothing)

                   End Try

               Next

           Catch ex As Exception

               DrataVia.Monitoring.Events.Raise(EventTypes.[Error], "FormsControl.LoadDefaultValues", ex.ToString(), EventCodes.FORMSCONTROL_LOAD_VALUES_ERROR, Nothing)

           End Try

       End Sub

       ''' <summary>
       ''' Decides whether a control keeps its current value. Without isObjectLoaded nothing counts
       ''' as loaded. For text boxes and labels the Text property decides: "abc" returns True
       ''' (skip), while "  " returns False (apply the default). Every other control type returns
       ''' True, so once an object is loaded, no other control type receives defaults.
       ''' </summary>
       Private Function HasLoadedValue(isObjectLoaded As Boolean, objControl As Control) As Boolean

           If Not isObjectLoaded Then

               Return False

           End If

           Dim controlType As ControlTypes = GetControlType(objControl)

           If controlType = ControlTypes.TextBox OrElse controlType = ControlTypes.Label Then

               Return Not String.IsNullOrWhiteSpace(CStr(objControl.GetType().GetProperty("Text").GetValue(objControl)))

           End If

           Return True

       End Function

       ''' <summary>
       ''' Works in phases: list controls are bound to their NomeProcedure data sources, dependent
       ''' properties are reapplied, static Items entries are added, and FormChild objects are
       ''' updated. With skipStatic True, LoadDataSourceItem returns True without loading data, so
       ''' matching controls are refreshed with a rebind request but get no new items. The FormChild
       ''' phase is also skipped, but the static Items phase still runs.
       ''' </summary>
       Public Sub LoadDataSources(Optional skipStatic As Boolean = False)

           Try

               If objXmlConfig Is Nothing Then

                   Return

               End If

               If objXmlDataSources IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(objXmlDataSources.InnerXml) Then

                   For Each objNodeConfig As XmlNode In objXmlConfig.SelectNodes("*/Objetos/*/Procedure")

                       Try

                           Dim objControl As Control = FindControlByName(objNodeConfig.ParentNode.Name, Parent)

                           If objControl Is Nothing Then

                               Continue For

                           End If

                           Dim contentModified As Boolean = False

                           Dim updateBind As Boolean = False

                           ' Only controls with a DataSource property and a non-blank
                           ' NomeProcedure are bound here, with isListBind True so the item list
                           ' is rebuilt.
                           If objControl.[GetType]().GetProperty("DataSource") IsNot Nothing AndAlso objNodeConfig("NomeProcedure") IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(objNodeConfig("NomeProcedure").InnerText) Then

                               Dim objNodeSource As XmlNode = objXmlDataSources.SelectSingleNode(String.Format("*/DATASOURCE[@NAME='{0}']", objNodeConfig("NomeProcedure").InnerText))

                               If Not GetDSType(objNodeSource) = DataSourceTypes.NONE Then

                                   updateBind = LoadDataSourceItem(objControl, objNodeConfig, objNodeSource, skipStatic, True, False)

                                   contentModified = True

                               End If

                           End If

                           If contentModified AndAlso Not TestControlType(objControl, ControlTypes.FileUpload) Then

                               CType(objControl, IObserver).Refresh(updateBind)

                           End If

                       Catch ex As Exception

                           DrataVia.Monitoring.Events.Raise(EventTypes.[Error], "FormsControl.LoadDataSources.Control", ex.ToString(), EventCodes.FORMSCONTROL_LOAD_VALUES_ERROR, Nothing)

                       End Try

                   Next

                   ' Runs after the data-source loop, so visibility and editability come from data
                   ' sources that were just loaded.
                   UpdateDependentProperties()

               End If

               ' Each child of an Items node supplies a Value attribute and display text. These
               ' loops have no per-control Try, so a child without a Value attribute, or a control
               ' that is not an IObserver, raises an exception that ends the whole method at the
               ' outer handler.
               For Each objNodeConfig As XmlNode In objXmlConfig.SelectNodes("*/Objetos/*/Items")

                   Dim objControl As Control = FindControlByName(objNodeConfig.ParentNode.Name, Parent)

                   If objControl Is Nothing Then

                       Continue For

                   End If

                   For index As Integer = 0 To objNodeConfig.ChildNodes.Count - 1

                       ControlAddItem(objControl, objNodeConfig.ChildNodes(index).Attributes("Value").Value, objNodeConfig.ChildNodes(index).InnerText)

                   Next

                   ' Items were added directly, so no rebind is requested.
                   CType(objControl, IObserver).Refresh(False)

               Next

               If Not skipStatic Then

                   ' FormChild objects are selected by a Tipo child equal to FormChild. Here the
                   ' object node itself carries the control name and is passed whole to
                   ' IObserver.Update.
                   For Each objNodeConfig As XmlNode In objXmlConfig.SelectNodes("*/Objetos/*[Tipo='FormChild']")

                       Dim objControl As Control = FindControlByName(objNodeConfig.Name, Parent)

                       If objControl Is Nothing Then

                           Continue For

                       End If

                       CType(objControl, IObserver).Update(objNodeConfig)

                   Next

               End If

           Catch ex As Exception

               DrataVia.Monitoring.Events.Raise(EventTypes.[Error], "FormsControl.LoadDataSources", ex.ToString(), EventCodes.FORMSCONTROL_LOAD_VALUES_ERROR, Nothing)

           End Try

       End Sub

       ''' <summary>
       ''' Reacts to a change in the control named changedControlId. The data sources returned by
       ''' ListDependentDataSources are removed with RemoveDSFromCache so that GetContentData
       ''' fetches them again. Every Procedure node that references one of them is then reloaded.
       ''' Nothing happens when that list is Nothing or empty.
       ''' </summary>
       Friend Sub UpdateDependentDataSources(changedControlId As String)

           Try

               Dim accessedDataSources As List(Of String) = ListDependentDataSources(changedControlId)

               If accessedDataSources IsNot Nothing AndAlso accessedDataSources.Any() Then

                   For Each dataSource As String In accessedDataSources

                       RemoveDSFromCache(dataSource)

                   Next

                   For Each objNodeConfig In objXmlConfig.SelectNodes("*/Objetos/*/Procedure")

                       Try

                           ' updateBind starts as False. When both datasources are affected, the
                           ' Sel pass below keeps a True set by the list pass.
                           Dim contentModified As Boolean = False, updateBind As Boolean

                           Dim objControl As Control = FindControlByName(objNodeConfig.ParentNode.Name, Parent)

                           If objControl Is Nothing Then

                               Continue For

                           End If

                           Dim dataSource As String

                           ' The list data source is rebound first, with isListBind True, so that
                           ' a selection loaded afterwards by the NomeProcedureSel pass can find
                           ' its items. Names are trimmed before being compared with the affected
                           ' list.
                           If objNodeConfig("NomeProcedure") IsNot Nothing Then

                               dataSource = objNodeConfig("NomeProcedure").InnerText.Trim()

                               If accessedDataSources.Contains(dataSource) Then

                                   Dim objNodeSource As XmlNode = objXmlDataSources.SelectSingleNode(String.Format("*/DATASOURCE[@NAME='{0}']", objNodeConfig("NomeProcedure").InnerText))

                                   If Not GetDSType(objNodeSource) = DataSourceTypes.NONE Then

                                       updateBind = LoadDataSourceItem(objControl, objNodeConfig, objNodeSource, False, True, False)

                                       contentModified = True

                                   End If

                               End If

                           End If

                           If objNodeConfig("NomeProcedureSel") IsNot Nothing Then

                               dataSource = objNodeConfig("NomeProcedureSel").InnerText.Trim()

                               If accessedDataSources.Contains(dataSource) Then

                                   Dim objNodeSource As XmlNode = objXmlDataSources.SelectSingleNode(String.Format("*/DATASOURCE[@NAME='{0}']", objNodeConfig("NomeProcedureSel").InnerText))

                                   If Not GetDSType(objNodeSource) = DataSourceTypes.NONE Then

                                       ' The call sits on the left of OrElse, so it is always
                                       ' evaluated and the selection is applied even when
                                       ' updateBind is already True.
                                       updateBind = LoadDataSourceItem(objControl, objNodeConfig, objNodeSource, False, False, True) OrElse updateBind

                                       contentModified = True

                                   End If

                               End If

                           End If

                           If contentModified Then

                               If Not TestControlType(objControl, ControlTypes.FileUpload) Then

                                   CType(objControl, IObserver).Refresh(updateBind)

                               End If

                           End If

                       Catch ex As Exception

                           DrataVia.Monitoring.Events.Raise(EventTypes.[Error], "FormsControl.UpdateDependentDataSources.Control", ex.ToString(), EventCodes.FORMSCONTROL_LOAD_VALUES_ERROR, Nothing)

                       End Try

                   Next

                   ' Dependent visibility and editability are re-evaluated only when at least one
                   ' data source was invalidated.
                   UpdateDependentProperties()

               End If

           Catch ex As Exception

               DrataVia.Monitoring.Events.Raise(EventTypes.[Error], "FormsControl.UpdateDependentDataSources", ex.ToString(), EventCodes.FORMSCONTROL_LOAD_VALUES_ERROR, Nothing)

           End Try

       End Sub

       ''' <summary>
       ''' For each object with a DSDependent node, Visible comes from the DSField_Acessa field of
       ''' the DSName_Acessa data source, and Enabled from DSField_Edita of DSName_Edita. Each pair
       ''' applies only when both of its nodes are present and the data source exists. objXmlConfig
       ''' and objXmlDataSources are dereferenced here without checks.
       ''' </summary>
       Public Sub UpdateDependentProperties()

           For Each objNodeConfig As XmlNode In objXmlConfig.SelectNodes("*/Objetos/*/DSDependent")

               Try

                   Dim objControl As Control = FindControlByName(objNodeConfig.ParentNode.Name, Parent)

                   If objControl Is Nothing Then

                       Continue For

                   End If

                   Dim selDSNode As XmlNode = objNodeConfig.SelectSingleNode("DSName_Acessa"), selFieldNode As XmlNode = objNodeConfig.SelectSingleNode("DSField_Acessa")

                   If selDSNode IsNot Nothing AndAlso selFieldNode IsNot Nothing Then

                       Dim objNodeSource As XmlNode = objXmlDataSources.SelectSingleNode(String.Format("*/DATASOURCE[@NAME='{0}']", selDSNode.InnerText))

                       If objNodeSource IsNot Nothing Then

                           ' Visible is set both ways on each call, so a control hidden by an
                           ' earlier value reappears once the field reads true.
                           objControl.Visible = GetDataSourceBoolean(objNodeSource, selFieldNode.InnerText)

                       End If

                   End If

                   Dim editDSNode As XmlNode = objNodeConfig.SelectSingleNode("DSName_Edita"), editFieldNode As XmlNode = objNodeConfig.SelectSingleNode("DSField_Edita")

                   If editDSNode IsNot Nothing AndAlso editFieldNode IsNot Nothing Then

                       Dim objNodeSource As XmlNode = objXmlDataSources.SelectSingleNode(String.Format("*/DATASOURCE[@NAME='{0}']", editDSNode.InnerText))

                       If objNodeSource IsNot Nothing Then

                           ' Enabled can only be lowered here. A control that is already disabled
                           ' is left alone, so a later true value never re-enables it.
                           If CType(objControl, IObserver).Enabled Then

                               CType(objControl, IObserver).Enabled = GetDataSourceBoolean(objNodeSource, editFieldNode.InnerText)

                           End If

                       End If

                   End If

               Catch ex As Exception

                   DrataVia.Monitoring.Events.Raise(EventTypes.[Error], "FormsControl.UpdateDependentDataSources.Control", ex.ToString(), EventCodes.FORMSCONTROL_LOAD_VALUES_ERROR, Nothing)

               End Try

           Next

       End Sub

       ''' <summary>
       ''' True when the data source's PARAMETERS attribute contains the marker for the changed
       ''' control; for example, PARAMETERS containing "##txtCode##" matches valueChangedControl
       ''' "txtCode". The test is a plain substring match. A blank control name counts as affecting
       ''' every existing data source, while a missing node or PARAMETERS attribute counts as
       ''' unaffected.
       ''' </summary>
       Private Function IsDSAffectedbyControlChange(objNodeSource As XmlNode, valueChangedControl As String) As Boolean

           If objNodeSource Is Nothing Then Return False
           If String.IsNullOrWhiteSpace(valueChangedControl) Then Return True
           If objNodeSource.Attributes("PARAMETERS") Is Nothing Then Return False

           Return objNodeSource.Attributes("PARAMETERS").Value.Contains(String.Format("##{0}##", valueChangedControl))

       End Function

       ''' <summary>
       ''' Loads one data source into one control and reports whether the control should rebind on
       ''' Refresh. With SkipStatic it returns True at once and fetches nothing. Any exception while
       ''' fetching or applying the data is logged and turns into False, so callers still mark the
       ''' control as modified and refresh it without a rebind.
       ''' </summary>
       Private Function LoadDataSourceItem(baseControl As Object, configNode As XmlNode, dataSourceNode As XmlNode, SkipStatic As Boolean, isListBind As Boolean, isListValue As Boolean) As Boolean

           If SkipStatic Then

               Return True

           End If

           Try

               Dim dsResult As DataSet = GetContentData(dataSourceNode)

               Return LoadDataSourceToControl(baseControl, configNode, isListBind, dsResult, isListValue)

           Catch ex As Exception

               ' When the context value SelbeRaWorkflowLogInformation is set, it is logged ahead
               ' of the exception text, separated by a dashed line, under a different event code.
               If String.IsNullOrWhiteSpace(DrataVia.Library.Context.GetContextValue("SelbeRaWorkflowLogInformation")) Then

                   DrataVia.Monitoring.Events.Raise(EventTypes.[Error], "FormsControl.LoadDataSourceItem", ex.ToString(), EventCodes.FORMSCONTROL_LOAD_VALUES_ERROR, Nothing)

               Else

                   Dim logData As New System.Text.StringBuilder(DrataVia.Library.Context.GetContextValue("SelbeRaWorkflowLogInformation").ToString())

                   logData.AppendLine()

                   logData.AppendLine("----------------------------------------------------------------------")

                   logData.AppendLine(ex.ToString())

                   DrataVia.Monitoring.Events.Raise(EventTypes.[Error], "FormsControl.LoadDataSourceItem", logData.ToString(), EventCodes.FORMSCONTROL_LOAD_DATASOURCE_ERROR_LOG, Nothing)

               End If

           End Try

           Return False

       End Function

       ''' <summary>
       ''' Returns the DataSet stored under the data source's NAME attribute. When there is none,
       ''' the loader matching GetDSType builds it and it is saved under that name, so controls
       ''' sharing the data source reuse it until RemoveDSFromCache clears it. A node without a NAME
       ''' attribute throws here.
       ''' </summary>
       Private Function GetContentData(dataSourceNode As XmlNode) As DataSet

           Dim dsContent As DataSet = GetDSFromCache(dataSourceNode.Attributes("NAME").Value)

           If dsContent Is Nothing Then

               Select Case GetDSType(dataSourceNode)

                   Case DataSourceTypes.XML

                       dsContent = LoadXMLData(dataSourceNode)

                   Case DataSourceTypes.PROCEDURE

                       dsContent = LoadProcedureData(dataSourceNode)

                   Case DataSourceTypes.FORM

                       dsContent = LoadFormData(dataSourceNode)

                   Case DataSourceTypes.SOAPSERVICE

                       dsContent = LoadSOAPData(dataSourceNode)

                   Case DataSourceTypes.RESTSERVICE

                       dsContent = LoadRESTData(dataSourceNode)

               End Select

               SaveDSToCache(dataSourceNode.Attributes("NAME").Value, dsContent)

           End If

           Return dsContent

       End Function

       ''' <summary>
       ''' Applies a DataSet in one of three ways. With isListBind it rebuilds and binds the item
       ''' list. Otherwise, with isListValue on a control that has Items, it selects items.
       ''' Otherwise it writes the first value into Text. Returns True only when a list was bound or
       ''' UpdateValueToControl reports Text written; the selection branch returns False. Access is
       ''' late-bound, so the control must expose the named properties.
       ''' </summary>
       Private Function LoadDataSourceToControl(baseControl As Object, configNode As XmlNode, isListBind As Boolean, dataItems As DataSet, isListValue As Boolean) As Boolean

           Dim result As Boolean = False

           ' The current selection is read before the list is reset, so it can be restored after
           ' rebinding.
           Dim selectedValue As Object = Nothing, selectedValueProperty As PropertyInfo = baseControl.[GetType]().GetProperty("SelectedValue")

           If selectedValueProperty IsNot Nothing Then

               selectedValue = selectedValueProperty.GetValue(baseControl)

           End If

           If isListBind Then

               ' Items are cleared even when the DataSet turns out empty, so an empty result
               ' leaves an empty list.
               ControlResetItemList(baseControl)

           End If

           If dataItems IsNot Nothing AndAlso dataItems.Tables.Count > 0 Then

               If isListBind Then

                   Dim valueField As String = Nothing, textField As String = Nothing

                   If configNode("ParametroSaidaValue") IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(configNode("ParametroSaidaValue").InnerText) Then

                       valueField = configNode("ParametroSaidaValue").InnerText.Trim()

                   End If

                   If configNode("ParametroSaidaText") IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(configNode("ParametroSaidaText").InnerText) Then

                       textField = configNode("ParametroSaidaText").InnerText.Trim()

                   End If

                   ' Value and text field names fall back to each other: ParametroSaidaValue "ID"
                   ' with no ParametroSaidaText binds both value and text to ID.
                   If String.IsNullOrWhiteSpace(textField) Then

                       textField = valueField

                   End If

                   If String.IsNullOrWhiteSpace(valueField) Then

                       valueField = textField

                   End If

                   ' GetDataTable picks the table using valueField, and CheckColumnName resolves
                   ' each name against that table. The mutual fallback is then applied again to
                   ' the resolved names. When both end up blank, nothing is bound and the result
                   ' stays False.
                   Dim dtDataItems As DataTable = GetDataTable(dataItems, valueField)

                   valueField = CheckColumnName(dtDataItems, valueField)

                   textField = CheckColumnName(dtDataItems, textField)

                   If String.IsNullOrWhiteSpace(textField) Then

                       textField = valueField

                   End If

                   If String.IsNullOrWhiteSpace(valueField) Then

                       valueField = textField

                   End If

                   If Not String.IsNullOrWhiteSpace(valueField) Then

                       baseControl.[GetType]().GetProperty("DataValueField").SetValue(baseControl, valueField, Nothing)

                       baseControl.[GetType]().GetProperty("DataTextField").SetValue(baseControl, textField, Nothing)

                       baseControl.[GetType]().GetProperty("DataSource").SetValue(baseControl, dtDataItems, Nothing)

                       baseControl.DataBind()

                       Dim distinctValue As Boolean = False

                       ' The distinct flags are strings converted implicitly to Boolean, so "True"
                       ' and "False" work. Any other non-blank text throws, which
                       ' LoadDataSourceItem logs as a failed load.
                       If configNode("ItemsValueDistinct") IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(configNode("ItemsValueDistinct").InnerText) Then

                           distinctValue = configNode("ItemsValueDistinct").InnerText

                       End If

                       Dim distinctText As Boolean = False

                       If configNode("ItemsTextDistinct") IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(configNode("ItemsTextDistinct").InnerText) Then

                           distinctText = configNode("ItemsTextDistinct").InnerText

                       End If

                       ValidateItemCollection(baseControl.Items, distinctValue, distinctText)

                       ' A successful bind asks the caller to rebind the control on Refresh.
                       result = True

                       If TestControlType(baseControl, ControlTypes.DropDownList) Then

                           Dim listControl As DropDownList = DirectCast(baseControl, DropDownList)

                           ' The T103 placeholder goes at index 0 only when it is missing, so
                           ' repeated binds do not stack it. Selecting index 0 is overridden
                           ' below when an earlier selection is still listed.
                           If listControl.Items.Count = 0 OrElse Not listControl.Items(0).Text = SelbeRa.Management.MngGlossary.GetText("T103") Then

                               baseControl.Items.Insert(0, New ListItem(SelbeRa.Management.MngGlossary.GetText("T103"), String.Empty))

                           End If

                           listControl.SelectedIndex = 0

                       End If

                       ' The earlier selection is restored only when it is still among the new
                       ' items. The check compares the exact type name, so CheckBoxList itself is
                       ' excluded but a class derived from it is not.
                       If Not String.IsNullOrWhiteSpace(selectedValue) AndAlso Not baseControl.[GetType]().Name = "CheckBoxList" AndAlso baseControl.Items.FindByValue(CStr(selectedValue)) IsNot Nothing Then

                           baseControl.[GetType]().GetProperty("SelectedValue").SetValue(baseControl, selectedValue)

                       End If

                   End If

               ElseIf isListValue AndAlso baseControl.[GetType]().GetProperty("Items") IsNot Nothing Then

                   ' GetValueFromTable supplies the values to select.
                   Dim selectedItems As IEnumerable(Of String) = GetValueFromTable(configNode, dataItems)

                   If selectedItems IsNot Nothing AndAlso selectedItems.Any() Then

                       Dim objectItems As ListItemCollection = CType(baseControl.[GetType]().GetProperty("Items").GetValue(baseControl), ListItemCollection)

                       If baseControl.[GetType]().GetProperty("SelectedValues") IsNot Nothing Then

                           ' For multi-select controls, a single returned value is replaced by
                           ' what Tools.GetArrayElements yields for it; several returned values
                           ' are used as they are.
                           If selectedItems.Count() = 1 Then selectedItems = Tools.GetArrayElements(selectedItems.First())

                       ElseIf baseControl.[GetType]().GetProperty("SelectedValue") IsNot Nothing Then

                           ' Single-select controls keep only the first value, e.g. {"3","5"}
                           ' becomes {"3"}.
                           If selectedItems.Count() > 1 Then selectedItems = New List(Of String) From {selectedItems.First()}

                       Else

                           DrataVia.Monitoring.Events.Raise(EventTypes.Warning, "FormsControl.LoadDataSourceToControl", String.Format("The control {0} cannot be binded to datasources!", baseControl.[GetType]().FullName), EventCodes.NOT_FOUND, Nothing)

                           ' A control with Items but neither selection property is reported and
                           ' left unchanged.
                           Return False

                       End If

                       ' GetSelectedValues maps the wanted values onto the control's items and
                       ' configuration. For single select only its first element is written; First
                       ' throws on an empty list, which LoadDataSourceItem logs.
                       Dim selectedValues As List(Of String) = GetSelectedValues(objectItems, baseControl, configNode, selectedItems)

                       If baseControl.[GetType]().GetProperty("SelectedValues") IsNot Nothing Then

                           UpdateValuesToControl(baseControl, selectedValues)

                       ElseIf baseControl.[GetType]().GetProperty("SelectedValue") IsNot Nothing Then

                           UpdateValueToControl(baseControl, "SelectedValue", selectedValues.First())

                       End If

                   End If

               ElseIf baseControl.[GetType]().GetProperty("Text") IsNot Nothing Then

                   ' Only the first value found is written to Text.
                   Dim values As IEnumerable(Of String) = GetValueFromTable(configNode, dataItems)

                   If values IsNot Nothing AndAlso values.Any() Then

                       result = UpdateValueToControl(baseControl, "Text", values.First())

                   End If

               Else

                   ' Controls that fit none of the branches are reported as a warning, and the
                   ' result stays False.
                   DrataVia.Monitoring.Events.Raise(EventTypes.Warning, "FormsControl.LoadDataSourceToControl", String.Format("The control {0} cannot be binded to datasources!", baseControl.[GetType]().FullName), EventCodes.NOT_FOUND, Nothing)

               End If

           End If

           Return result

       End Function

       ''' <summary>
       ''' Tries GetControlValue on the whole DataSet first, then on each table in index order, and
       ''' returns the first non-empty result, or Nothing when none yields a value. dataItems must
       ''' not be Nothing; the caller checks it before calling.
       ''' </summary>
       Private Function GetValueFromTable(configNode As XmlNode, dataItems As DataSet) As IEnumerable(Of String)

           Dim firsTable As IEnumerable(Of String) = GetControlValue(configNode, dataItems)

           If firsTable IsNot Nothing AndAlso firsTable.Any() Then

               Return firsTable

           End If

           For index As Integer = 0 To dataItems.Tables.Count - 1

               Dim otherTable As IEnumerable(Of String) = GetControlValue(configNode, dataItems.Tables(index))

               If otherTable IsNot Nothing AndAlso otherTable.Any() Then

                   Return otherTable

               End If

           Next

           Return Nothing

       End Function

#End Region 'Methods

   End Class
