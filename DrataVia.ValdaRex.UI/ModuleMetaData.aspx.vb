' Builds and runs a page where a content editor sets the metadata values of one piece of portal
' content. The content ID comes from the request, and the module component behind that content is
' loaded. If it implements IPortalModule, its metadata list drives a dynamic form with one input
' per property. Init rebuilds the form on every request, Load fills it from the stored values on
' the first request only, and the OK click reads the inputs back into a Hashtable. That Hashtable
' is serialized into the content configuration. Control IDs, Hashtable keys and stored entries are
' tied together through the "META_" prefix.
Imports DrataVia.ValdaRex.Management
Imports System.IO
Imports System.Drawing
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DrataVia.Library

''' <summary>
''' Code-behind for the metadata page; the placeholder phmetadata holds every generated field, and
''' both the restore and the save steps find those fields in it by ID.
''' </summary>
Public Class ModuleMetaData
   Inherits System.Web.UI.Page

   ''' <summary>
   ''' Set from the request in Init, before anything else reads it, so Load, RestoreValues and the
   ''' OK click all work on the same content.
   ''' </summary>
   Public Property ContentId As Integer = 0
   ''' <summary>
   ''' Control IDs ("META_" plus property name) of the fields built by LoadControls, kept in
   ''' ViewState so the OK click knows which fields to read; when nothing is stored the getter hands
   ''' back a fresh empty list, so the save loop runs zero times.
   ''' </summary>
   Public Property LoadedProperties() As ArrayList
      Get
         If (Me.ViewState("LoadedProperties") Is Nothing) Then
            Return New ArrayList
         Else
            Return CType(Me.ViewState("LoadedProperties"), ArrayList)
         End If
      End Get
      Set(ByVal Value As ArrayList)
         Me.ViewState.Add("LoadedProperties", Value)
      End Set
   End Property

   ''' <summary>
   ''' Controls are created in Init on every request, not just the first, so they exist before
   ''' ASP.NET restores their posted values and view state; without this a postback would lose every
   ''' field.
   ''' </summary>
   Private Sub ModuleMetaData_Init(sender As Object, e As EventArgs) Handles Me.Init
      'Get ContentID
      ContentId = Encryption.DecNumber(Me.Request("ID"))

      ' Defaults are applied only on the first request; on a postback the posted values must win,
      ' so AddDefaults is False.
      Me.LoadControls(Not Page.IsPostBack)
   End Sub

   ''' <summary>
   ''' Checks access and fills the form on the first request; the title is set on every request.
   ''' </summary>
   Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
      ' The first request is the only time defaults are overwritten by stored values; postbacks
      ' keep what the user typed.
      If (Not Me.Page.IsPostBack) Then
         'Regionalize
         Me.TrataRegionalization()
         'Check for Notify
         If (Not String.IsNullOrEmpty(Me.Request("ID"))) Then
            'Check Security
            If (Not ValdaRex.PortalCore.Security.User.IsContentEditor(Me.ContentId)) Then
               Me.Response.Redirect(Management.Settings.AppSettings.Paths.Root & "AccessDenied.htm")
            End If
         Else
            Me.Response.Redirect(Management.Settings.AppSettings.Paths.Root & "AccessDenied.htm")
         End If

         'Populate Values
         If (Not String.IsNullOrEmpty(Me.Request("ID"))) Then
            ' Runs after LoadControls has already placed the fields with their defaults, so any
            ' stored value replaces the default for that property while properties with no stored
            ' value keep the default.
            Me.RestoreValues()
         End If
      End If
      ' For example a content ID of 42 gives the glossary text for "settings" followed by " [42]".
      Me.Title = Globalization.Glossary.GetText("settings") & " [" & Me.ContentId & "]"
   End Sub

   ''' <summary>
   ''' Puts localized labels on the two buttons; btncancel is set through Value rather than Text.
   ''' </summary>
   Private Sub TrataRegionalization()
      Me.btnok.Text = Globalization.Glossary.GetText("ok")
      Me.btncancel.Value = Globalization.Glossary.GetText("cancel")
   End Sub

   ''' <summary>
   ''' Builds one labelled input per metadata entry of the content's module inside a wrapping div;
   ''' AddDefaults decides whether each entry's DefaultValue is placed into its input.
   ''' </summary>
   Private Sub LoadControls(ByVal AddDefaults As Boolean)
      ' Content leads to its module record, and the module record's Component is a control path
      ' relative to the modules folder.
      Dim ContentInfo As ValueObjects.Content = Management.Content.GetInfo(ContentID)
      Dim PortalModule As ValueObjects.PortalModule = Management.Modules.GetInfo(ContentInfo.ModuleId)
      ' The component is loaded only to read its metadata list and label texts; it is never added
      ' to the page.
      Dim UserControl = Page.LoadControl(Management.Settings.AppSettings.Paths.Modules & PortalModule.Component)

      ' The outer div is closed at the end even when no fields are built, so the markup stays
      ' balanced.
      Me.phmetadata.Controls.Add(New LiteralControl("<div class='fields'>"))

      ' The interface is looked up by its name; a component that does not implement it yields an
      ' empty fields div and leaves LoadedProperties unchanged.
      If Not (UserControl.GetType.GetInterface("IPortalModule") Is Nothing) Then

         ' The order of this list sets the order of the fields on the page.
         Dim MetadataCollection As List(Of ValdaRex.ValueObjects.Modules.Metadata) = CType(UserControl, ValdaRex.ValueObjects.Modules.IPortalModule).MetadataCollection
         Dim Properties As New ArrayList
         'Insert fields into page dynamic
         For Each Metadata In MetadataCollection
            'Gravo Propriedades Originadas da Tabela Metadata
            Properties.Add("META_" & Metadata.PropertyName)
            'Adiciono Controles
            Me.phmetadata.Controls.Add(New LiteralControl(String.Format("<div><span>{0}</span>", CType(UserControl, ValdaRex.ValueObjects.Modules.IPortalModule).GetText(Metadata.PropertyTitle))))

            ' Every branch gives its control the ID "META_" plus the property name; for a property
            ' "Title" the ID is "META_Title", and RestoreValues and the OK click both rely on that
            ' pattern.
            Select Case Metadata.InputType
               Case ValdaRex.ValueObjects.Modules.Metadata.InputTypes.AccessList
                  Dim mylist As New DrataVia.ServerControls.AccessList
                  mylist.ID = "META_" & Metadata.PropertyName
                  ' And evaluates both sides, but each side here is only a Boolean test, so the
                  ' outcome equals AndAlso.
                  If (AddDefaults And Metadata.DefaultValue IsNot Nothing) Then
                     mylist.SelectedValues = Metadata.DefaultValue.ToString
                  End If
                  Me.phmetadata.Controls.Add(mylist)

               Case ValdaRex.ValueObjects.Modules.Metadata.InputTypes.ImagePicker
                  ' User controls are loaded from the WFControls folder under the root path; typed
                  ' instances are needed to set their properties.
                  Dim image As ImagePicker = CType(Page.LoadControl(Management.Settings.AppSettings.Paths.Root & "WFControls/ImagePicker.ascx"), ImagePicker)
                  image.ID = "META_" & Metadata.PropertyName
                  ' Images go to the folder of the area that owns the current request's page.
                  image.DestinationPath = ValdaRex.Management.Area.GetPath(ValdaRex.Management.Settings.Request.CurrentPage.Area.Id)
                  Me.phmetadata.Controls.Add(image)
               Case ValdaRex.ValueObjects.Modules.Metadata.InputTypes.FilePicker
                  Dim file As FilePicker = CType(Page.LoadControl(Management.Settings.AppSettings.Paths.Root & "WFControls/FilePicker.ascx"), FilePicker)
                  file.ID = "META_" & Metadata.PropertyName
                  ' A default value for this type sets the extension filter rather than a file
                  ' name; without one every extension is allowed.
                  file.Extentions = "*.*"
                  ' Unlike the image picker, the file picker is given the physical path of the
                  ' area.
                  file.DestinationPath = ValdaRex.Management.Area.GetPhysicalPath(ValdaRex.Management.Settings.Request.CurrentPage.Area.Id)
                  If (AddDefaults And Metadata.DefaultValue IsNot Nothing) Then
                     file.Extentions = Metadata.DefaultValue.ToString
                  End If
                  Me.phmetadata.Controls.Add(file)

               Case ValdaRex.ValueObjects.Modules.Metadata.InputTypes.URLPicker
                  Dim url As URLPicker = CType(Page.LoadControl(Management.Settings.AppSettings.Paths.Root & "WFControls/URLPicker.ascx"), URLPicker)
                  url.ID = "META_" & Metadata.PropertyName
                  Me.phmetadata.Controls.Add(url)

               Case ValdaRex.ValueObjects.Modules.Metadata.InputTypes.PortalPicker
                  ' PortalPicker, AreaPicker and PagePicker share one picker control and differ
                  ' only in ShowArea and ShowPage; RestoreValues and the OK click tell the three
                  ' apart from those two flags.
                  Dim pagePicker As WFPagePicker = CType(Page.LoadControl(Management.Settings.AppSettings.Paths.Root & "WFControls/WFPagePicker.ascx"), WFPagePicker)
                  pagePicker.ID = "META_" & Metadata.PropertyName
                  pagePicker.ShowArea = False
                  pagePicker.ShowPage = False
                  pagePicker.AddSelect = True
                  ' A default counts only if it parses as a non-zero number; it goes in the first
                  ' argument here, the second for areas and the third for pages.
                  If (AddDefaults AndAlso Metadata.DefaultValue IsNot Nothing) AndAlso IsNumeric(Metadata.DefaultValue) AndAlso Int32.Parse(Metadata.DefaultValue) <> 0 Then
                     pagePicker.InitializeValues(CType(Metadata.DefaultValue, Integer), 0, 0)
                  End If
                  Me.phmetadata.Controls.Add(pagePicker)
               Case ValdaRex.ValueObjects.Modules.Metadata.InputTypes.AreaPicker
                  ' Area mode: ShowArea on and ShowPage off, so the saved value is the chosen
                  ' area.
                  Dim area As WFPagePicker = CType(Page.LoadControl(Management.Settings.AppSettings.Paths.Root & "WFControls/WFPagePicker.ascx"), WFPagePicker)
                  area.ID = "META_" & Metadata.PropertyName
                  area.AddSelect = True
                  area.ShowArea = True
                  area.ShowPage = False
                  If (AddDefaults AndAlso Metadata.DefaultValue IsNot Nothing) AndAlso IsNumeric(Metadata.DefaultValue) AndAlso Int32.Parse(Metadata.DefaultValue) <> 0 Then
                     area.InitializeValues(0, CType(Metadata.DefaultValue, Integer), 0)
                  End If
                  Me.phmetadata.Controls.Add(area)
               Case ValdaRex.ValueObjects.Modules.Metadata.InputTypes.PagePicker
                  ' Page mode: both flags on, so ShowPage takes priority when the value is read
                  ' back.
                  Dim pagePicker As WFPagePicker = CType(Page.LoadControl(Management.Settings.AppSettings.Paths.Root & "WFControls/WFPagePicker.ascx"), WFPagePicker)
                  pagePicker.ID = "META_" & Metadata.PropertyName
                  pagePicker.AddSelect = True
                  pagePicker.ShowArea = True
                  pagePicker.ShowPage = True
                  If (AddDefaults AndAlso Metadata.DefaultValue IsNot Nothing) AndAlso IsNumeric(Metadata.DefaultValue) AndAlso Int32.Parse(Metadata.DefaultValue) <> 0 Then
                     pagePicker.InitializeValues(0, 0, CType(Metadata.DefaultValue, Integer))
                  End If
                  Me.phmetadata.Controls.Add(pagePicker)
               Case ValdaRex.ValueObjects.Modules.Metadata.InputTypes.ColorPicker
                  Dim mycolor As New DrataVia.ServerControls.ColorPicker
                  mycolor.ID = "META_" & Metadata.PropertyName
                  If (AddDefaults And Metadata.DefaultValue IsNot Nothing) Then
                     mycolor.Text = Metadata.DefaultValue.ToString
                  End If
                  Me.phmetadata.Controls.Add(mycolor)
               Case ValdaRex.ValueObjects.Modules.Metadata.InputTypes.SelectList
                  Dim mylist As New DrataVia.ServerControls.SelectList
                  mylist.ID = "META_" & Metadata.PropertyName
                  ' The list's values are kept in Metadata order because Sorted is off.
                  mylist.ListItems = Metadata.ListItems
                  mylist.Sorted = False
                  mylist.AllowReorder = True
                  If (AddDefaults) Then
                     ' Several defaults are separated by semicolons; "a;c" preselects values "a"
                     ' and "c", the same form the OK click stores.
                     If Not String.IsNullOrWhiteSpace(Metadata.DefaultValue) Then
                        mylist.SelectedValues = Metadata.DefaultValue.split(";"c)
                     End If
                  End If
                  mylist.Width = Unit.Pixel(500)
                  Me.phmetadata.Controls.Add(mylist)
               Case ValdaRex.ValueObjects.Modules.Metadata.InputTypes.Date
                  Dim date_ As New DrataVia.ServerControls.DatePicker
                  date_.ID = "META_" & Metadata.PropertyName
                  If (AddDefaults And Metadata.DefaultValue IsNot Nothing) Then
                     date_.Text = Metadata.DefaultValue.ToString
                  End If
                  Me.phmetadata.Controls.Add(date_)
               Case ValdaRex.ValueObjects.Modules.Metadata.InputTypes.DropDownList
                  Dim myDropList As New System.Web.UI.WebControls.DropDownList
                  myDropList.ID = "META_" & Metadata.PropertyName
                  ' Items are copied in metadata order; the Int16 counter limits the loop to 32767
                  ' items.
                  For i As Int16 = 0 To Metadata.ListItems.Count - 1
                     myDropList.Items.Add(Metadata.ListItems.Item(i))
                  Next
                  ' The default is matched as one whole value; a default that matches no item
                  ' leaves nothing selected because the selection was cleared first.
                  If (AddDefaults) AndAlso (Metadata.DefaultValue IsNot Nothing) AndAlso (Metadata.DefaultValue.ToString() <> "") Then
                     myDropList.ClearSelection()
                     If (myDropList.Items.FindByValue(Metadata.DefaultValue) IsNot Nothing) Then
                        myDropList.Items.FindByValue(Metadata.DefaultValue).Selected = True
                     End If
                  End If
                  Me.phmetadata.Controls.Add(myDropList)
               Case ValdaRex.ValueObjects.Modules.Metadata.InputTypes.CheckboxList
                  Dim myCheckBoxList As New System.Web.UI.WebControls.CheckBoxList
                  myCheckBoxList.CssClass = "checkbox"
                  myCheckBoxList.RepeatLayout = Web.UI.WebControls.RepeatLayout.Flow
                  myCheckBoxList.RepeatDirection = Web.UI.WebControls.RepeatDirection.Horizontal
                  myCheckBoxList.ID = "META_" & Metadata.PropertyName
                  For i As Int16 = 0 To Metadata.ListItems.Count - 1
                     myCheckBoxList.Items.Add(Metadata.ListItems.Item(i))
                  Next
                  ' Only one default item can be preselected here, while a stored value restored
                  ' later may select several items separated by semicolons.
                  If (AddDefaults) AndAlso (Metadata.DefaultValue IsNot Nothing) AndAlso (Metadata.DefaultValue.ToString() <> "") Then
                     myCheckBoxList.ClearSelection()
                     If (myCheckBoxList.Items.FindByValue(Metadata.DefaultValue) IsNot Nothing) Then
                        myCheckBoxList.Items.FindByValue(Metadata.DefaultValue).Selected = True
                     End If
                  End If
                  Me.phmetadata.Controls.Add(myCheckBoxList)
               Case ValdaRex.ValueObjects.Modules.Metadata.InputTypes.RadioButtonList
                  Dim myRadioButtonList As New System.Web.UI.WebControls.RadioButtonList
                  myRadioButtonList.CssClass = "checkbox"
                  myRadioButtonList.RepeatDirection = Web.UI.WebControls.RepeatDirection.Horizontal
                  myRadioButtonList.RepeatLayout = Web.UI.WebControls.RepeatLayout.Flow
                  myRadioButtonList.ID = "META_" & Metadata.PropertyName
                  For i As Int16 = 0 To Metadata.ListItems.Count - 1
                     myRadioButtonList.Items.Add(Metadata.ListItems.Item(i))
                  Next
                  If (AddDefaults) AndAlso (Metadata.DefaultValue IsNot Nothing) AndAlso (Metadata.DefaultValue.ToString() <> "") Then
                     myRadioButtonList.ClearSelection()
                     If (myRadioButtonList.Items.FindByValue(Metadata.DefaultValue) IsNot Nothing) Then
                        myRadioButtonList.Items.FindByValue(Metadata.DefaultValue).Selected = True
                     End If
                  End If
                  Me.phmetadata.Controls.Add(myRadioButtonList)
               ' Plain text field; its empty ToolTip marks it as text, not numeric, when the OK
               ' click reads it.
               Case ValdaRex.ValueObjects.Modules.Metadata.InputTypes.Text
                  Dim mytext As New TextBox
                  mytext.ID = "META_" & Metadata.PropertyName
                  mytext.ToolTip = ""
                  If (AddDefaults And Metadata.DefaultValue IsNot Nothing) Then
                     mytext.Text = Metadata.DefaultValue.ToString
                  End If
                  Me.phmetadata.Controls.Add(mytext)
                  ' A Validation pattern from the metadata adds a regex validator; like every
                  ' RegularExpressionValidator it skips an empty box.
                  If Not String.IsNullOrEmpty(Metadata.Validation) Then
                     Dim validate As New RegularExpressionValidator
                     validate.ID = "METAVL_" & Metadata.PropertyName
                     validate.ControlToValidate = mytext.ID
                     validate.ValidationExpression = Metadata.Validation
                     ' The lowercased property name fills the placeholder in the localized
                     ' "errformat" message.
                     validate.ErrorMessage = String.Format(Globalization.Glossary.GetText("errformat"), Metadata.PropertyName.ToLower)
                     validate.Display = ValidatorDisplay.Dynamic
                     Me.phmetadata.Controls.Add(validate)
                  End If
               Case ValdaRex.ValueObjects.Modules.Metadata.InputTypes.Numeric
                  Dim mynumeric As New TextBox
                  mynumeric.ID = "META_" & Metadata.PropertyName
                  ' The "#" ToolTip marks this box as numeric so the OK click can tell it apart
                  ' from a text box of the same type.
                  mynumeric.ToolTip = "#"
                  If (AddDefaults And Metadata.DefaultValue IsNot Nothing) Then
                     mynumeric.Text = Metadata.DefaultValue.ToString
                  End If
                  Me.phmetadata.Controls.Add(mynumeric)
                  If Not String.IsNullOrEmpty(Metadata.Validation) Then
                     Dim validate As New RegularExpressionValidator
                     validate.ID = "METAVL_" & Metadata.PropertyName
                     validate.ControlToValidate = mynumeric.ID
                     validate.ValidationExpression = Metadata.Validation
                     validate.ErrorMessage = String.Format(Globalization.Glossary.GetText("errformat"), Metadata.PropertyName.ToLower)
                     validate.Display = ValidatorDisplay.Dynamic
                     Me.phmetadata.Controls.Add(validate)
                  Else
                     ' With no Validation pattern a numeric box still gets a whole-number check.
                     Dim validate As New RegularExpressionValidator
                     validate.ID = "METAVL_" & Metadata.PropertyName
                     validate.ControlToValidate = mynumeric.ID
                     validate.ErrorMessage = Globalization.Glossary.GetText("errnumber")
                     validate.Display = ValidatorDisplay.Dynamic
                     ' The validator must match the whole value, so "-12" and "7" pass while "1.5"
                     ' and "+3" fail.
                     validate.ValidationExpression = "-[0-9]+|[0-9]+"
                     Me.phmetadata.Controls.Add(validate)
                  End If
               Case ValdaRex.ValueObjects.Modules.Metadata.InputTypes.YesNo
                  Dim myradiolist As New System.Web.UI.WebControls.RadioButtonList
                  myradiolist.ID = "META_" & Metadata.PropertyName
                  myradiolist.CssClass = "checkbox"
                  myradiolist.RepeatDirection = Web.UI.WebControls.RepeatDirection.Horizontal
                  myradiolist.RepeatLayout = Web.UI.WebControls.RepeatLayout.Flow
                  ' Item values come from Booleans and become the strings "True" and "False", so a
                  ' default or stored value must be one of those strings to select an item.
                  myradiolist.Items.Add(New System.Web.UI.WebControls.ListItem(Globalization.Glossary.GetText("yes"), True))
                  myradiolist.Items.Add(New System.Web.UI.WebControls.ListItem(Globalization.Glossary.GetText("no"), False))
                  If (AddDefaults) AndAlso (Metadata.DefaultValue IsNot Nothing) AndAlso (Metadata.DefaultValue.ToString() <> "") Then
                     myradiolist.ClearSelection()
                     If (myradiolist.Items.FindByValue(Metadata.DefaultValue) IsNot Nothing) Then
                        myradiolist.Items.FindByValue(Metadata.DefaultValue).Selected = True
                     End If
                  End If
                  Me.phmetadata.Controls.Add(myradiolist)
            End Select
            ' Closes the per-field div opened with the label span.
            Me.phmetadata.Controls.Add(New LiteralControl("</div>"))
         Next
         ' Stored whether or not the list is empty, so a later OK click reads exactly the fields
         ' built on this request.
         LoadedProperties = Properties
      End If

      Me.phmetadata.Controls.Add(New LiteralControl("</div>"))
   End Sub

   ''' <summary>
   ''' Reads the stored metadata of the content and pushes each value into the field whose ID is
   ''' "META_" plus the key; keys with no matching field are skipped.
   ''' </summary>
   Private Sub RestoreValues()
      ' Access is checked again here in addition to the Load check.
      If (Not ValdaRex.PortalCore.Security.User.IsContentEditor(Me.ContentId)) Then
         Me.Response.Redirect(Management.Settings.AppSettings.Paths.Root & "AccessDenied.htm")
      End If

      Dim CurrentContent As ValueObjects.ContentConfig = Management.Content.Config.GetInfo(Me.ContentId)
      'Restore Values
      If (CurrentContent.MetaValues.Trim <> "") Then
         ' MetaValues holds a Hashtable serialized in binary form by the OK click; a blank string
         ' leaves the form with its defaults.
         Dim Values As Hashtable = CType(Library.Objects.GetObjectFromString(GetType(Hashtable), System.Configuration.SettingsSerializeAs.Binary, CurrentContent.MetaValues), Hashtable)

         ' Under the new template "menualias" is stored with an "_internal" suffix that the field
         ' must not show; a stored "home_internal" is shown as "home".
         If IsNewTemplate() AndAlso Values.ContainsKey("menualias") Then

            Dim currentvalue = Values.Item("menualias")
            Values.Remove("menualias")
            Values.Add("menualias", currentvalue.ToString.Replace("_internal", ""))

         End If

         ' The loop is driven by stored keys, not by current fields, so a property dropped from
         ' the module is ignored and a new property keeps its default.
         For Each Meta As String In Values.Keys
            'Select Control
            If Me.phmetadata.FindControl("META_" & Meta) IsNot Nothing Then
               Dim TmpCtrl As Object = Me.phmetadata.FindControl("META_" & Meta)
               ' Controls loaded from .ascx files run as ASP.NET-generated types whose names
               ' contain underscores; their base type is the code-behind class, which is what the
               ' Select Case names.
               Dim TmpType As String = TmpCtrl.GetType.ToString
               If TmpType.IndexOf("_") <> -1 Then
                  TmpType = TmpCtrl.GetType.BaseType.ToString
               End If

               Select Case TmpType
                  Case "DrataVia.ServerControls.AccessList"
                     CType(TmpCtrl, DrataVia.ServerControls.AccessList).SelectedValues = CType(Values(Meta), String)
                  Case "DrataVia.ValdaRex.UI.ImagePicker"
                     CType(TmpCtrl, ImagePicker).ImageName = Values(Meta)
                  Case "DrataVia.ValdaRex.UI.URLPicker"
                     CType(TmpCtrl, URLPicker).PageURL = Values(Meta)
                  Case "DrataVia.ValdaRex.UI.FilePicker"
                     CType(TmpCtrl, FilePicker).Filename = Values(Meta)
                  ' The mode flags set in LoadControls choose the argument position, matching the
                  ' three picker cases there.
                  Case "DrataVia.ValdaRex.UI.WFPagePicker"
                     If CType(TmpCtrl, WFPagePicker).ShowPage Then
                        CType(TmpCtrl, WFPagePicker).InitializeValues(0, 0, CType(Values(Meta), Integer))
                     ElseIf CType(TmpCtrl, WFPagePicker).ShowArea Then
                        CType(TmpCtrl, WFPagePicker).InitializeValues(0, CType(Values(Meta), Integer), 0)
                     Else
                        CType(TmpCtrl, WFPagePicker).InitializeValues(CType(Values(Meta), Integer), 0, 0)
                     End If
                  Case "DrataVia.ServerControls.ColorPicker"
                     CType(TmpCtrl, DrataVia.ServerControls.ColorPicker).Text = CType(Values(Meta), String)
                  Case "DrataVia.ServerControls.SelectList"
                     ' The stored semicolon-joined string is split back into the list's selected
                     ' values.
                     If Not String.IsNullOrWhiteSpace(CType(Values(Meta), String)) Then
                        CType(TmpCtrl, DrataVia.ServerControls.SelectList).SelectedValues = CType(Values(Meta), String).Split(";"c)
                     End If
                  Case "DrataVia.ServerControls.DatePicker"
                     CType(TmpCtrl, DrataVia.ServerControls.DatePicker).Text = CType(Values(Meta), String)
                  Case "System.Web.UI.WebControls.DropDownList"
                     With CType(TmpCtrl, Web.UI.WebControls.DropDownList)
                        .ClearSelection()
                        If (.Items.FindByValue(CType(Values(Meta), String)) IsNot Nothing) Then
                           .Items.FindByValue(CType(Values(Meta), String)).Selected = True
                        End If
                     End With
                  Case "System.Web.UI.WebControls.CheckBoxList"
                     With CType(TmpCtrl, Web.UI.WebControls.CheckBoxList)
                        .ClearSelection()
                        ' A stored "a;c" selects items "a" and "c"; values with no matching item
                        ' are ignored.
                        If Values(Meta) IsNot Nothing AndAlso (Values(Meta) <> "") Then
                           Dim Values1 As String() = Values(Meta).ToString.Split(";"c)
                           For i As Integer = 0 To UBound(Values1)
                              If (.Items.FindByValue(Values1(i)) IsNot Nothing) Then
                                 .Items.FindByValue(Values1(i)).Selected = True
                              End If
                           Next
                        End If
                     End With
                  Case "System.Web.UI.WebControls.RadioButtonList"
                     With CType(TmpCtrl, Web.UI.WebControls.RadioButtonList)
                        .ClearSelection()
                        If (.Items.FindByValue(CType(Values(Meta), String)) IsNot Nothing) Then
                           .Items.FindByValue(CType(Values(Meta), String)).Selected = True
                        End If
                     End With
                  ' Covers both text and numeric boxes, which share a type.
                  Case "System.Web.UI.WebControls.TextBox"
                     CType(TmpCtrl, Web.UI.WebControls.TextBox).Text = CType(Values(Meta), String)
               End Select
            End If
         Next
      End If
   End Sub

   ''' <summary>
   ''' Collects the value of every field named in LoadedProperties into a Hashtable keyed by
   ''' property name, serializes it into the content configuration and saves it.
   ''' </summary>
   Protected Sub btnok_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnok.Click
      ' Access is checked again on the postback itself, since the Load check runs only on the
      ' first request.
      If (String.IsNullOrEmpty(Me.Request("ID")) OrElse Not ValdaRex.PortalCore.Security.User.IsContentEditor(Me.ContentId)) Then
         Me.Response.Redirect(Management.Settings.AppSettings.Paths.Root & "AccessDenied.htm")
         Return
      End If

      ' Runs the regex validators added by LoadControls; an invalid value stops the save before
      ' anything is written.
      Me.Page.Validate()
      If Not Me.Page.IsValid Then Return

      Try
         Dim CurrentContent As ValueObjects.ContentConfig = Management.Content.Config.GetInfo(Me.ContentId)
         ' A fresh table replaces the stored one completely, so a property whose value is skipped
         ' below disappears from storage rather than keeping its old value.
         Dim Values As New Hashtable
         For Index As Int16 = 0 To Me.LoadedProperties.Count - 1
            Dim Item As String = Me.LoadedProperties(Index)

            'Select Control
            If Me.phmetadata.FindControl(Item) IsNot Nothing Then
               Dim TmpCtrl As Object = Me.phmetadata.FindControl(Item)
               Dim TmpType As String = TmpCtrl.GetType.ToString
               If TmpType.IndexOf("_") <> -1 Then
                  TmpType = TmpCtrl.GetType.BaseType.ToString
               End If

               Select Case TmpType
                  Case "DrataVia.ServerControls.AccessList"
                     ' Removing "META_" turns "META_Title" back into the key "Title"; a duplicate
                     ' key would make Add throw, which ends in the Catch block.
                     Values.Add(Item.Replace("META_", ""), CType(TmpCtrl, DrataVia.ServerControls.AccessList).SelectedValues)
                  Case "DrataVia.ValdaRex.UI.ImagePicker"
                     Values.Add(Item.Replace("META_", ""), CType(TmpCtrl, ImagePicker).ImageName)
                  Case "DrataVia.ValdaRex.UI.URLPicker"
                     Values.Add(Item.Replace("META_", ""), CType(TmpCtrl, URLPicker).PageURL)
                  Case "DrataVia.ValdaRex.UI.FilePicker"
                     Values.Add(Item.Replace("META_", ""), CType(TmpCtrl, FilePicker).Filename)
                  Case "DrataVia.ValdaRex.UI.WFPagePicker"
                     ' Zero means nothing chosen and is not stored, which matches LoadControls
                     ' ignoring a zero default.
                     If CType(TmpCtrl, WFPagePicker).ShowPage Then
                        If CType(TmpCtrl, WFPagePicker).CurrentPage <> 0 Then
                           Values.Add(Item.Replace("META_", ""), CType(TmpCtrl, WFPagePicker).CurrentPage)
                        End If
                     ElseIf CType(TmpCtrl, WFPagePicker).ShowArea Then
                        If CType(TmpCtrl, WFPagePicker).CurrentArea <> 0 Then
                           Values.Add(Item.Replace("META_", ""), CType(TmpCtrl, WFPagePicker).CurrentArea)
                        End If
                     Else
                        If CType(TmpCtrl, WFPagePicker).CurrentPortal <> 0 Then
                           Values.Add(Item.Replace("META_", ""), CType(TmpCtrl, WFPagePicker).CurrentPortal)
                        End If
                     End If
                  ' Color and date are stored only when non-blank, so clearing them removes the
                  ' key.
                  Case "DrataVia.ServerControls.ColorPicker"
                     If (CType(TmpCtrl, DrataVia.ServerControls.ColorPicker).Text.Trim <> "") Then
                        Values.Add(Item.Replace("META_", ""), CType(TmpCtrl, DrataVia.ServerControls.ColorPicker).Text)
                     End If
                  Case "DrataVia.ServerControls.SelectList"
                     Dim listValues = CType(TmpCtrl, DrataVia.ServerControls.SelectList).SelectedValues
                     ' Several selections are joined with semicolons, the form that RestoreValues
                     ' splits again.
                     If listValues IsNot Nothing AndAlso listValues.Count > 0 Then
                        Values.Add(Item.Replace("META_", ""), String.Join(";", listValues))
                     End If

                  Case "DrataVia.ServerControls.DatePicker"
                     If (CType(TmpCtrl, DrataVia.ServerControls.DatePicker).Text.Trim <> "") Then
                        Values.Add(Item.Replace("META_", ""), CType(TmpCtrl, DrataVia.ServerControls.DatePicker).Text)
                     End If
                  Case "System.Web.UI.WebControls.DropDownList"
                     If (CType(TmpCtrl, Web.UI.WebControls.DropDownList).SelectedValue IsNot Nothing) Then
                        Values.Add(Item.Replace("META_", ""), CType(TmpCtrl, Web.UI.WebControls.DropDownList).SelectedValue)
                     End If
                  Case "System.Web.UI.WebControls.CheckBoxList"
                     Dim mycheck As Web.UI.WebControls.CheckBoxList = CType(TmpCtrl, Web.UI.WebControls.CheckBoxList)
                     Dim TmpData As String = ""
                     ' Selected items are joined in list order, so selecting the first and third
                     ' items "a", "b", "c" stores "a;c".
                     For i As Integer = 0 To mycheck.Items.Count - 1
                        If (mycheck.Items(i).Selected) Then
                           If (TmpData <> "") Then
                              TmpData = TmpData & ";"
                           End If
                           TmpData = TmpData & mycheck.Items(i).Value
                        End If
                     Next
                     If TmpData <> "" Then
                        Values.Add(Item.Replace("META_", ""), TmpData)
                     End If
                  ' Also handles YesNo fields, which store "True" or "False".
                  Case "System.Web.UI.WebControls.RadioButtonList"
                     If (CType(TmpCtrl, Web.UI.WebControls.RadioButtonList).SelectedValue IsNot Nothing) Then
                        Values.Add(Item.Replace("META_", ""), CType(TmpCtrl, Web.UI.WebControls.RadioButtonList).SelectedValue)
                     End If
                  Case "System.Web.UI.WebControls.TextBox"
                     ' Text boxes (empty ToolTip) are stored even when empty; numeric boxes ("#")
                     ' only when they hold something.
                     If (CType(TmpCtrl, Web.UI.WebControls.TextBox).ToolTip = "") Then
                        Values.Add(Item.Replace("META_", ""), CType(TmpCtrl, Web.UI.WebControls.TextBox).Text)
                     Else
                        If CType(TmpCtrl, Web.UI.WebControls.TextBox).Text.Trim <> "" Then
                           Values.Add(Item.Replace("META_", ""), CType(TmpCtrl, Web.UI.WebControls.TextBox).Text)
                        End If
                     End If
               End Select
            End If
         Next

         ' The reverse of the step in RestoreValues: "home" is stored as "home_internal" under the
         ' new template.
         If IsNewTemplate() AndAlso Values.ContainsKey("menualias") Then

            Dim currentvalue = Values.Item("menualias")
            Values.Remove("menualias")
            Values.Add("menualias", currentvalue + "_internal")

         End If

         ' Serialized in the same binary form that RestoreValues reads back.
         CurrentContent.MetaValues = Library.Objects.ConvertObjectToString(Values, System.Configuration.SettingsSerializeAs.Binary)
         ' Update reports success as a Boolean; on success the editor manager closes with the
         ' content ID, otherwise a localized write error is shown as a browser alert.
         If Management.Content.Config.Update(CurrentContent) Then
            Me.EditorManager1.ClosePostBack(CurrentContent.ContentId)
         Else
            Me.Page.ClientScript.RegisterStartupScript(Page.GetType, "Error", "alert('" & Globalization.Glossary.GetText("errwrite") & "');", True)
         End If
      Catch ex As Exception
         ' Any failure while reading, serializing or saving is raised as a monitoring error event
         ' with the update-error code, then the user sees the same alert as a failed update.
         Monitoring.Events.Raise(Monitoring.EventTypes.Error, "Content.ModuleSettings", ex.Message, Monitoring.EventCodes.C_UPDATE_ERROR, ex)
         Me.Page.ClientScript.RegisterStartupScript(Page.GetType, "Error", "alert('" & Globalization.Glossary.GetText("errwrite") & "');", True)
      End Try
   End Sub

   ''' <summary>
   ''' True when the "Lorvavex.Content.UseNewTemplate" setting is on, or when the default template is
   ''' "ztemplate2022.aspx". This decides whether "menualias" carries the "_internal" suffix in
   ''' storage.
   ''' </summary>
   Public Function IsNewTemplate() As Boolean
      ' OrElse checks the default template only when the setting reads False.
      Return Library.Settings.GetSetting(Of Boolean)("Lorvavex.Content.UseNewTemplate", False) OrElse ValdaRex.Management.Settings.AppSettings.DefaultTemplate = "ztemplate2022.aspx"

   End Function

End Class
