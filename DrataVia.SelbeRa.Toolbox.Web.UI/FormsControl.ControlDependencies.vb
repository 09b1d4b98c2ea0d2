#Region "Imports"
Imports System.ComponentModel
Imports System.Reflection
Imports System.Security.Claims
Imports System.Text.RegularExpressions
Imports System.Web.HttpContext
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports System.Xml
Imports System.Xml.XPath
Imports DrataVia.Library
Imports DrataVia.Monitoring
Imports DrataVia.SelbeRa.Management
Imports DrataVia.SelbeRa.Structs
Imports DrataVia.SelbeRa.Toolbox.Entity
#End Region ' Imports

Partial Public Class FormsControl
    Inherits Control

#Region "Members"

#End Region ' Members

#Region "Private Methods"
    ''' <summary>
    ''' Verifies if a control is enabled considering its disabled parents, not only its own disable settings.
    ''' </summary>
    ''' <param name="Control">The control to verify</param>
    ''' <returns>True when the Control is Enabled, false otherwise.</returns>
    Private Function IsEnabled(Control As System.Web.UI.Control) As Boolean
        If Control.Parent.GetType().FullName.ToUpper() = "ASP.WFCONTROLS_SELBERA_FORMSFILEUPLOAD_ASCX" Then
            ' Inside the file upload control, only the parent's Enabled property decides; the
            ' child's own Visible and Enabled are not checked.
            Return Control.Parent.GetType.GetProperty("Enabled") IsNot Nothing AndAlso CBool(Control.Parent.GetType.GetProperty("Enabled").GetValue(Control.Parent, Nothing))
        ElseIf Control.Parent IsNot Nothing AndAlso Control.Parent.GetType.FullName = "DrataVia.SelbeRa.Toolbox.Web.UI.DIV" AndAlso Not CType(Control.Parent, DIV).Enabled() Then
            Return False
        Else
            ' A control counts as enabled only if it is visible, exposes an Enabled property that
            ' is True, and has no ReadOnly property or has one that is False. A control without an
            ' Enabled property is treated as disabled.
            Return Control.Visible() AndAlso (Control.GetType.GetProperty("Enabled") IsNot Nothing AndAlso CType(Control.GetType.GetProperty("Enabled").GetValue(Control, Nothing), Boolean)) AndAlso (Control.GetType.GetProperty("ReadOnly") Is Nothing OrElse Not Control.GetType.GetProperty("ReadOnly").GetValue(Control, Nothing))
        End If
    End Function

    ''' <summary>
    ''' Given the name of a control (strName) and a container to search on (objControl),
    ''' returns the control which ID matches or null, if it can't be found. 
    ''' </summary>
    ''' <param name="strName">The ID of the control</param>
    ''' <param name="objControl">The control container where its search will be started</param>
    ''' <returns>The requested control or null if it can't be found</returns>
    Private Function FindControlByName(ByVal strName As String, ByVal objControl As Control) As Control
        ' FindControl only searches the current naming container, so child containers are searched
        ' recursively, depth first, and the first match is returned. CheckBoxList and
        ' RadioButtonList children are never descended into.
        If objControl.FindControl(strName) Is Nothing Then
            For Each controlChild As Control In objControl.Controls
                If controlChild.HasControls AndAlso controlChild.GetType IsNot GetType(CheckBoxList) AndAlso controlChild.GetType IsNot GetType(RadioButtonList) Then
                    If Not controlChild.FindControl(strName) Is Nothing Then
                        Return controlChild.FindControl(strName)
                    End If
                    Dim ctrl As System.Web.UI.Control = FindControlByName(strName, controlChild)
                    If ctrl IsNot Nothing Then
                        Return ctrl
                    End If
                End If
            Next
        Else
            Return objControl.FindControl(strName)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Detects if the control on the client is a TextBox, DropDownList, RadioButtonList or
    ''' CheckBoxList or a SelbeRa control that inherits from these controls and changes the
    ''' AutoPostBack property to True so that the OnChange event will fire when the control
    ''' loses focus.
    ''' </summary>
    ''' <remarks>This has to be done because the compatibility layer now uses one single
    ''' client side control that works as a field that will be used to render the actual
    ''' input controls. This allows the implementation and execution of javascript to
    ''' execute and work with more cross browser and future proof approach.
    ''' </remarks>
    Private Sub MakeChangeEvents()
        Try
            ' Removes the "_[text]" suffix so that a reference written as ##ID_[text]## also
            ' matches the plain ##ID## marker tested below.
            Dim strDataSources As String = objXmlDataSources.InnerXml.Replace("_[text]##", "##")
            For Each objNode As System.Xml.XmlNode In objXmlConfig.SelectNodes("*/Objetos/*")
                Dim control As Object = FindControlByName(objNode.Name, Me.Parent)
                ' Only controls whose ID appears between ## markers in the data sources get
                ' AutoPostBack and the ControlChange handler; all other fields are left untouched.
                If control IsNot Nothing AndAlso strDataSources.IndexOf("##" & control.ID & "##") > -1 Then
                    If IsTyped(control, GetType(System.Web.UI.WebControls.TextBox)) Then
                        CType(control, System.Web.UI.WebControls.TextBox).AutoPostBack = True
                        AddHandler CType(control, System.Web.UI.WebControls.TextBox).TextChanged, AddressOf ControlChange
                    ElseIf IsTyped(control, GetType(System.Web.UI.WebControls.DropDownList)) Then
                        CType(control, System.Web.UI.WebControls.DropDownList).AutoPostBack = True
                        AddHandler CType(control, System.Web.UI.WebControls.DropDownList).SelectedIndexChanged, AddressOf ControlChange
                    ElseIf IsTyped(control, GetType(System.Web.UI.WebControls.RadioButtonList)) Then
                        CType(control, System.Web.UI.WebControls.RadioButtonList).AutoPostBack = True
                        AddHandler CType(control, System.Web.UI.WebControls.RadioButtonList).SelectedIndexChanged, AddressOf ControlChange
                    ElseIf IsTyped(control, GetType(System.Web.UI.WebControls.CheckBoxList)) Then
                        CType(control, System.Web.UI.WebControls.CheckBoxList).AutoPostBack = True
                        AddHandler CType(control, System.Web.UI.WebControls.CheckBoxList).SelectedIndexChanged, AddressOf ControlChange
                    ElseIf control.GetType.FullName.ToUpper = "ASP.WFCONTROLS_SELBERA_TEXTBOX_ASCX" Then
                        ' AutoPostBack on the inner txtBox depends on the setting, which defaults
                        ' to True, but the handler is attached either way. With the setting off,
                        ' the change is raised on the next postback caused by another control.
                        If Settings.GetSetting(Of Boolean)("Lorvavex.Forms.EnableOnChangeEvent", True) Then
                            CType(control.FindControl("txtBox"), System.Web.UI.WebControls.TextBox).AutoPostBack = True
                        End If
                        AddHandler CType(control.FindControl("txtBox"), System.Web.UI.WebControls.TextBox).TextChanged, AddressOf ControlChange
                    ElseIf control.GetType.FullName.ToUpper = "ASP.WFCONTROLS_SELBERA_FORMSACCESSLIST_ASCX" Then
                        CType(control, DrataVia.SelbeRa.Toolbox.Web.UI.IAutomation).AutoPostback = True
                        AddHandler CType(control, DrataVia.SelbeRa.Toolbox.Web.UI.IAutomation).SelectionChanged, AddressOf ControlChange
                    End If
                End If
            Next
        Catch ex As Exception
            ' Errors are logged and swallowed. Controls handled before the failure keep their
            ' handlers, and the remaining ones get none.
            DrataVia.Monitoring.Events.Raise(EventTypes.Error, "SelbeRa.Toolbox.Web.UI.FormsControl.MakeChangeEvents", ex.ToString(), EventCodes.Information, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' When a control is bound to datasources that depend on more complex triggers to update their datasource,  it is important that it's not changing
    ''' its OnChange methods, or it will disrupt its functionality. Only controls which only depend on it value to update their datasource should have
    ''' their OnChange changed, to call the "ControlChange" function that will process what is necessary so the datasource is properly updated. For
    ''' those who depend on more complex triggers, the ListDataSources method called on Init event will make sure they are properly loaded the first
    ''' time but their OnChange functions remain untouched so they work properly.
    ''' </summary>
    ''' <param name="objControl">The control to verify</param>
    ''' <returns>True, when the AutoPostBack and OnChange functions must be implemented for that control. Otherwise return false.</returns>
    Private Function MustImplementChangeEvents(objControl As System.Web.UI.Control) As Boolean
        Try

            ' Controls that do not implement IObserver, or that have a blank DataSourceProperty,
            ' never get change events from this check.
            Dim dataSource As String = (TryCast(objControl, DrataVia.SelbeRa.Toolbox.Web.UI.IObserver)?.DataSourceProperty)
            If String.IsNullOrWhiteSpace(dataSource) Then
                Return False
            End If

            Dim strDataSources As String = objXmlDataSources.InnerXml.Replace("_[text]##", "##")
            For Each objNode As System.Xml.XmlNode In objXmlConfig.SelectNodes("*/Objetos/*")
                Dim nodeName As String = objNode.SelectSingleNode("Apelido")?.InnerText
                ' Nodes are matched on the text of their Apelido child, ignoring case; nodes
                ' without Apelido are skipped.
                If Not String.IsNullOrWhiteSpace(nodeName) AndAlso dataSource.Equals(nodeName, System.StringComparison.InvariantCultureIgnoreCase) Then
                    ' A matched control that is referenced in the data sources is removed from
                    ' RefreshFields, so a later ControlChange for it is not blocked by the guard.
                    If strDataSources.IndexOf("##" & objControl.ID & "##") > -1 Then
                        If DrataVia.Library.Context.GetContextValue("SelbeRa.RefreshFields") IsNot Nothing Then
                            Dim refreshFields As List(Of String) = CType(DrataVia.Library.Context.GetContextValue("SelbeRa.RefreshFields"), List(Of String))
                            If (refreshFields.Contains(objControl.ID)) Then
                                refreshFields.Remove(objControl.ID)
                                DrataVia.Library.Context.SetContextValue("SelbeRa.RefreshFields", refreshFields)
                            End If
                        End If

                        Return True
                    End If

                    ' Only the first node whose Apelido matches is considered; if that control is
                    ' not referenced, the result is False without checking further nodes.
                    Exit For
                End If
            Next
            Return False
        Catch ex As Exception
            ' After a logged exception the function ends without an explicit return, so the result
            ' is False.
            DrataVia.Monitoring.Events.Raise(EventTypes.Error, "SelbeRa.Toolbox.Web.UI.FormsControl.MakeChangeEvents", ex.ToString(), EventCodes.Information, Nothing)
        End Try

    End Function

    ''' <summary>
    ''' When the OnChange event of a control is fired, the ChangeControl loads all the related Fields that depend on it
    ''' </summary>
    ''' <param name="sender">The control that call the ControlChange method</param>
    ''' <param name="args">Arguments sent by the control that calls the ControlChange method.</param>
    Private Sub ControlChange(ByVal sender As Object, ByVal args As System.EventArgs)
        Try
            Dim strControlName As String = sender.ID

            ' The ascx text box raises the event from its inner "txtBox", so the parent's ID is
            ' used both as the field name and as the cookie name.
            If (strControlName.ToLower() = "txtbox") Then
                If (sender?.Parent IsNot Nothing) Then
                    SaveControlIdCookies(sender.Parent.ID)
                    strControlName = sender.Parent.ID
                End If
            ElseIf (strControlName.ToLower().Contains("radio")) OrElse
                    (strControlName.ToLower().Contains("checkbox")) OrElse
                    (strControlName.ToLower().Contains("combo")) Then
                SaveControlIdCookies(sender.ID)
            End If

            ' RefreshFields in the context acts as a guard: a field already in the list is not
            ' refreshed a second time. MustImplementChangeEvents removes an ID from the list so
            ' its next change is processed again.
            Dim refreshFields As New List(Of String)
            If DrataVia.Library.Context.GetContextValue("SelbeRa.RefreshFields") IsNot Nothing Then
                refreshFields = CType(DrataVia.Library.Context.GetContextValue("SelbeRa.RefreshFields"), List(Of String))
                If refreshFields.Contains(strControlName) Then
                    'Prevent form to process again 
                    Exit Sub
                End If
            End If
            refreshFields.Add(strControlName)
            DrataVia.Library.Context.SetContextValue("SelbeRa.RefreshFields", refreshFields)
            ' The IsFormsContext returns false when called Process from WorkFlow Services
            ' To get a false in this code will assume that we processing the call from workflow service
            ' The condition don't need and probably don't to run the ControlChange. 
            If (Me.Parent IsNot Nothing AndAlso Me.Parent.Parent IsNot Nothing AndAlso Me.Parent.Parent.Parent IsNot Nothing) Then
                If (Not objXmlDataSources Is Nothing AndAlso Not objXmlDataSources.OuterXml Is Nothing) Then
                    ' In a workflow form outside a forms postback, or in a forms context, with a
                    ' positive form ID in Context.Items, the refresh is skipped when the data
                    ' source XML does not contain the field name anywhere; this is a substring
                    ' test, not a ## marker match.
                    If (((CObj(Me.Parent).IsWorkFlowForm) AndAlso Not (CObj(Me.Parent).isFormsPostBack) AndAlso Context.Items("lngFormID_" & CObj(Me.Parent).FormID) > 0) OrElse (CObj(Me.Parent).IsFormsContext AndAlso Context.Items("lngFormID_" & CObj(Me.Parent).FormID) > 0)) AndAlso Not objXmlDataSources.OuterXml.Contains(strControlName) Then Exit Sub
                End If
            End If
            Me.UpdateDependentDataSources(strControlName)

        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.Error, "SelbeRa.Toolbox.Web.UI.FormsControl.ControlChange", ex.ToString(), EventCodes.Information, Nothing)
        End Try

    End Sub

    Private Sub SaveControlIdCookies(controlId As String)
        If String.IsNullOrWhiteSpace(controlId) Then Exit Sub
        ' IDs containing "textbox" are read with an empty-string default, and the others with
        ' DBNull. Convert.ToString turns DBNull into an empty string.
        Dim strparamValue As String = Convert.ToString(If(controlId.IndexOf("textbox", StringComparison.OrdinalIgnoreCase) >= 0, Me.GetParamValue(controlId, String.Empty), Me.GetParamValue(controlId, DBNull.Value)))
        ' The cookie name and its single key are both the control ID. No expiry is set, so it
        ' lasts only for the browser session.
        Dim obj As System.Web.HttpCookie = New System.Web.HttpCookie(controlId)
        obj.Values(controlId) = strparamValue
        Current.Response.Cookies.Add(obj)
    End Sub

#Region "ApplyDependencies"

    ''' <summary>
    ''' Given Control and ControlType verify if needs treatment
    ''' </summary>
    ''' <param name="control">control to be checked</param>
    ''' <param name="controlType">Type of control</param>
    ''' <param name="objXmlConfig">config to bind</param>
    Public Shared Sub ApplyDependencies(ByVal control As System.Web.UI.Control,
                                  ByVal controlType As System.Type,
                                  ByVal objXmlConfig As XmlDocument,
                                  ByVal objNodeList As XmlNodeList)
        DrataVia.Library.Trace.Write("ApplyDependency Start", String.Format("ControlID : {0}", control.ID))

        If Not objNodeList Is Nothing AndAlso objNodeList.Count > 0 Then
            Dim objNode As XmlNode = Nothing
            Dim State As New ControlStateList
            Dim objControl As Object = Convert.ChangeType(control, controlType)

            ' Only controls implementing IDivObserver can drive DIV visibility; any other control
            ' ends the call here, so the end trace is not written.
            If Not TypeOf (objControl) Is IDivObserver Then Exit Sub

            Dim hasExtendedDependencyCheck As Boolean = False
            For i As Integer = 0 To objControl.Items.Count - 1
                ' Items with a blank value are never looked up in the configuration.
                If Not String.IsNullOrWhiteSpace(objControl.Items(i).Value) Then
                    objNode = objXmlConfig.SelectSingleNode(String.Concat("//Objetos/", control.ID, "/Items/Item[@Value=", XPathLiteral(objControl.Items(i).Value), "]"))
                    If Not objNode Is Nothing AndAlso Not objNode.Attributes("DependencyValue") Is Nothing Then
                        Dim DependentDivId As String = objNode.Attributes("DependencyValue").Value
                        ' For the Toolbox CheckBoxList, only a DependencyValue of the form
                        ' DIV<digits>p<digits> enables the check; any other control type always
                        ' enables it. Once set, the flag stays True for the remaining items.
                        If Not controlType.FullName.ToUpper.Equals("DRATAVIA.SELBERA.TOOLBOX.WEB.UI.CHECKBOXLIST") OrElse _
                            (controlType.FullName.ToUpper.Equals("DRATAVIA.SELBERA.TOOLBOX.WEB.UI.CHECKBOXLIST") AndAlso _
                            Regex.IsMatch(DependentDivId, "DIV[0-9]+p[0-9]+")) Then
                            hasExtendedDependencyCheck = True
                        End If
                        ' The DIV is looked up by ID under the enclosing HtmlForm, so it may lie
                        ' outside this control's own container.
                        Dim objDiv As DIV = DrataVia.Library.Objects.FindChildObject(Of DIV)(DrataVia.Library.Objects.FindParentObject(Of HtmlForm)(control, String.Empty), DependentDivId)
                        If Not objDiv Is Nothing Then
                            If hasExtendedDependencyCheck Then
                                If Not objControl.Items.FindByValue(objNode.Attributes("Value").Value) Is Nothing Then
                                    ' The second SaveState argument is True exactly when Selected
                                    ' equals DependencyCheck, and the third is Selected. For
                                    ' example, an unselected item with DependencyCheck False saves
                                    ' (True, False). DependencyCheck must be present and parse as
                                    ' Boolean.
                                    If objControl.Items.FindByValue(objNode.Attributes("Value").Value).Selected AndAlso CBool(objNode.Attributes("DependencyCheck").Value) Then
                                        State.SaveState(DependentDivId, True, True)
                                    ElseIf objControl.Items.FindByValue(objNode.Attributes("Value").Value).Selected AndAlso Not CBool(objNode.Attributes("DependencyCheck").Value) Then
                                        State.SaveState(DependentDivId, False, True)
                                    ElseIf Not objControl.Items.FindByValue(objNode.Attributes("Value").Value).Selected AndAlso CBool(objNode.Attributes("DependencyCheck").Value) Then
                                        State.SaveState(DependentDivId, False, False)
                                    ElseIf Not objControl.Items.FindByValue(objNode.Attributes("Value").Value).Selected AndAlso Not CBool(objNode.Attributes("DependencyCheck").Value) Then
                                        State.SaveState(DependentDivId, True, False)

                                    End If
                                    ' Forces a postback on selection change so that visibility is
                                    ' recalculated on the next request.
                                    objControl.AutoPostBack = True
                                End If

                            End If
                        End If

                        Dim objState As ControlState = Nothing

                        objState = State.GetState(DependentDivId)

                        If Not objDiv Is Nothing AndAlso Not objState Is Nothing Then
                            ' A DIV with no saved state keeps its current visibility.
                            objDiv.Visible = objState.Visible
                        End If
                    End If

                End If
            Next
        End If

        DrataVia.Library.Trace.Write("ApplyDependency End", String.Format("ControlID : {0}", control.ID))


    End Sub

    ''' <summary>
    ''' Builds an XPath string literal that matches the given value exactly.
    ''' </summary>
    Private Shared Function XPathLiteral(ByVal value As String) As String
        If Not value.Contains("'") Then Return "'" & value & "'"
        If Not value.Contains("""") Then Return """" & value & """"
        Return "concat('" & value.Replace("'", "',""'"",'") & "')"
    End Function

#End Region ' ApplyDependencies

#End Region


#Region "Public Methods"

    Public Shared Property MethodAlreadyStarted() As Boolean
        Get
            Return _MethodAlreadyStarted
        End Get
        Set(value As Boolean)
            _MethodAlreadyStarted = value
        End Set
    End Property

    Private Shared Property DivLinkControls() As List(Of System.Web.UI.Control)
        Get
            ' Outside an HTTP context the getter returns Nothing, while the setter assumes Current
            ' exists.
            If Current Is Nothing Then
                Return Nothing
            Else
                Return CType(Current.Items("DivLinkControls"), List(Of System.Web.UI.Control))
            End If
        End Get
        Set(ByVal value As List(Of System.Web.UI.Control))
            If Current.Items("DivLinkControls") Is Nothing Then
                Current.Items.Add("DivLinkControls", value)
            Else
                Current.Items("DivLinkControls") = value
            End If

        End Set
    End Property

    Public Shared Function DivLinkableControls(control As System.Web.UI.Control, addToList As Boolean) As List(Of System.Web.UI.Control)
        Try
            ' The flag is Shared, so it is set once per process, not per request. Later requests
            ' reach the Nothing check below with no list in Current.Items, and it is created there on the first add.
            If Not MethodAlreadyStarted Then
                DivLinkControls = New List(Of System.Web.UI.Control)
                MethodAlreadyStarted = True
            End If

            If addToList Then
                If (DivLinkControls Is Nothing) Then
                    DivLinkControls = New List(Of System.Web.UI.Control)
                End If
                DivLinkControls.Add(control)

            Else
                ' The list is returned only when addToList is False; adding a control always
                ' returns Nothing.
                Return DivLinkControls
            End If
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.Error, "FormsControl.ListDivLinkableControls()", ex.ToString(), EventCodes.Information, Nothing)
        End Try

        Return Nothing
    End Function


    Private Function GetControlType(controlObject As Object) As ControlTypes
        Select Case controlObject.GetType.FullName.ToUpper
            Case "ASP.WFCONTROLS_SELBERA_TEXTBOX_ASCX"
                Return ControlTypes.TextBox
            Case "ASP.WFCONTROLS_SELBERA_FORMSFILEUPLOAD_ASCX"
                Return ControlTypes.FileUpload
            Case "ASP.WFCONTROLS_SELBERA_FORMSACCESSLIST_ASCX"
                Return ControlTypes.ListaAcesso
            Case "ASP.WFCONTROLS_SELBERA_HTMLCONTROL_ASCX"
                Return ControlTypes.HTMLControl
            Case Else
                If IsTyped(controlObject, GetType(DropDownList)) Then
                    Return ControlTypes.DropDownList
                ElseIf IsTyped(controlObject, GetType(RadioButtonList)) Then
                    Return ControlTypes.RadioButtonList
                ElseIf IsTyped(controlObject, GetType(CheckBoxList)) Then
                    Return ControlTypes.CheckBoxList
                ElseIf IsTyped(controlObject, GetType(Label)) Then
                    Return ControlTypes.Label
                Else
                    Return ControlTypes.None
                End If
        End Select
    End Function


#End Region ' Public Methods

End Class
