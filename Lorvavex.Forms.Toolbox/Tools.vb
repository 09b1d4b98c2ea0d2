Imports Lorvavex.Forms
Imports Lorvavex.Forms.Management
Imports Lorvavex.Forms.Toolbox.ControlDefinitions
Imports Lorvavex.Forms.Interfaces
Imports Lorvavex.Forms.Structs
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' Collection of support tools for the Forms system
''' </summary>
Public Module Tools

  ''' <summary>
  ''' Retrieves the UpdatePanel container for any control
  ''' </summary>
  ''' <param name="baseControl">Base control to lookup for the parent update panel</param>
  ''' <returns>Parent UpdatePanel (or nothing if it's not found)</returns>
  Public Function GetParentUpdatePanel(ByVal baseControl As Control) As UpdatePanel

    ' The search starts at the parent, so the control itself is never returned. Only an exact
    ' UpdatePanel type matches, not a subclass. The nearest match wins, and the result is Nothing
    ' when no ancestor matches.
    Dim actualControl As Control = baseControl
    Dim foundUpdatePanel As UpdatePanel = Nothing

    While actualControl.Parent IsNot Nothing
      actualControl = actualControl.Parent
      If actualControl.GetType Is GetType(UpdatePanel) Then
        foundUpdatePanel = actualControl
        Exit While
      End If
    End While

    Return foundUpdatePanel
  End Function

  ''' <summary>
  ''' Adds an alert message to the code
  ''' </summary>
  ''' <param name="currentPage">Current Page instance that will host the updated message</param>
  ''' <param name="baseControl">Base Control for the message</param>
  ''' <param name="strMessage">Message that will be displayed as Alert</param>
  Public Sub RegisterStartupScript(ByVal currentPage As Page, ByVal baseControl As Control, ByVal strMessage As String)

    ' ClientScript registrations are not sent during a partial postback, so a control inside an
    ' UpdatePanel must register through ScriptManager with the panel as owner. Both branches reuse
    ' one key, so a second alert for the same type and key in one request is ignored.
    Dim parentUpdatePanel = GetParentUpdatePanel(baseControl)
    If parentUpdatePanel IsNot Nothing Then
      ScriptManager.RegisterStartupScript(parentUpdatePanel, parentUpdatePanel.GetType, "SelbeRaMessage", "alert('" & System.Web.HttpUtility.JavaScriptStringEncode(strMessage) & "');", True)
    Else
      currentPage.ClientScript.RegisterStartupScript(currentPage.GetType(), "SelbeRaMessage", "alert('" & System.Web.HttpUtility.JavaScriptStringEncode(strMessage) & "');", True)
    End If

  End Sub

  ''' <summary>
  ''' Adds a script to be run as soon as we finish rendering
  ''' </summary>
  ''' <param name="currentPage">Current Page instance that will host the command</param>
  ''' <param name="fomsInfo">User Control containing the UpdatePanelAuto</param>
  ''' <param name="execScript">Command/Script that will be run as soon as the code executes</param>
  Public Sub RegisterStartupScript(ByVal currentPage As Page, ByVal fomsInfo As UserControl, ByVal execScript As String)

    ' FindControl searches only this user control's naming container. DirectCast throws if the
    ' control named updateFormAuto is not an UpdatePanel. A missing panel or a Nothing user
    ' control falls back to page-level registration.
    Dim myUpdatePanel As UpdatePanel = Nothing
    If fomsInfo IsNot Nothing Then
      myUpdatePanel = DirectCast(fomsInfo.FindControl("updateFormAuto"), UpdatePanel)
    End If

    If myUpdatePanel IsNot Nothing Then
      ScriptManager.RegisterStartupScript(myUpdatePanel, myUpdatePanel.GetType, "SelbeRaScript", execScript, True)
    Else
      currentPage.ClientScript.RegisterStartupScript(currentPage.GetType(), "SelbeRaScript", execScript, True)
    End If

  End Sub

  ''' <summary>
  ''' Validation configuration for Required fields
  ''' </summary>
  ''' <param name="configuration">Config for the physical control that need the required filled</param>
  ''' <param name="validationControlId">A secondary Control if the validation is for a different Control (optional)</param>
  ''' <returns>A ValidationConfig class with the require validation</returns>
  Public Function GetRequiredValidator(ByVal configuration As IControlConfig, Optional ByVal validationControlId As String = Nothing) As List(Of ValidationConfig)

    ' Returns an empty list, never Nothing, when the field is not Obrigatorio, so callers can
    ' merge results directly.
    Dim listValidators As New List(Of ValidationConfig)

    If configuration.Obrigatorio Then

      Dim msgReq As String = configuration.GetPropertyValue("ObrigatorioMsg", String.Empty)

      ' An ObrigatorioMsg set on the field wins. Otherwise the field title fills {0} of the
      ' glossary text in lower case, e.g. "Birth Date" becomes "birth date".
      If String.IsNullOrWhiteSpace(msgReq) Then msgReq = String.Format(MngGlossary.GetText("reqmsg"), GetFieldTitle(configuration).ToLower)

      ' A blank or whitespace validationControlId targets the field's own Identifier.
      listValidators.Add(New ValidationConfig With {.ValidationType = ValidationTypes.Required,
                                                    .ValidationControlId = If(String.IsNullOrWhiteSpace(validationControlId),
                                                                              configuration.Identifier, validationControlId),
                                                    .ErrorMessage = msgReq})

    End If

    Return listValidators
  End Function

  ''' <summary>
  ''' Retrieves the best Title to show for a field
  ''' </summary>
  ''' <param name="configuration">Configuration for the field</param>
  ''' <returns>Best match for the Name of the field [Titulo > Tooltip > Apelido]</returns>
  Public Function GetFieldTitle(ByVal configuration As IControlConfig) As String
    ' Each fallback also applies to whitespace-only values. The result can still be blank when
    ' Apelido is blank.
    Dim label As String = configuration.Titulo

    If String.IsNullOrWhiteSpace(label) Then label = configuration.GetPropertyValue("ToolTip", String.Empty)
    If String.IsNullOrWhiteSpace(label) Then label = configuration.Apelido

    Return label
  End Function

  ''' <summary>
  ''' A function to convert values based on the (externally) stored format
  ''' </summary>
  ''' <param name="cfg">Configuration used</param>
  ''' <param name="baseValue">Value to be tested and converted if needed</param>
  ''' <returns>New conversion of the value</returns>
  Public Function FixStringFormat(cfg As ControlDefinitions.ZTextbox.Configuration, ByVal baseValue As String) As String
    Dim ret As String

    ' DBType must be set. Matching ignores case.
    Select Case cfg.DBType.ToLower
      Case "datetime"
        Dim dateValue As Date
        ' Unparseable input and Date.MinValue both render as an empty string, so an unset date
        ' shows blank. Output is year-month-day regardless of culture.
        If Date.TryParse(baseValue, dateValue) AndAlso Not dateValue = Date.MinValue Then
          ret = dateValue.ToString("yyyy-MM-dd")
        Else
          ret = String.Empty
        End If
      Case "datetimefull"
        Dim dateValue As Date
        If Date.TryParse(baseValue, dateValue) AndAlso Not dateValue = Date.MinValue Then
          ' The literal T separates date and time. Seconds are dropped.
          ret = dateValue.ToString("yyyy-MM-ddTHH:mm")
        Else
          ret = String.Empty
        End If
      Case "decimal"
        ' IsNumeric and CDbl follow the current culture. With Precisao 0, "#,#" rounds to a whole
        ' number, e.g. 1234.56 becomes "1,235", and zero yields an empty string. With Precisao 2,
        ' 1234.5 becomes "1,234.50".
        If IsNumeric(baseValue) Then
          Dim locFormat As String = "#,#"
          If cfg.Precisao > 0 Then
            locFormat = $"N{cfg.Precisao}"
          End If
          ret = CDbl(baseValue).ToString(locFormat)
        Else
          ret = baseValue
        End If
      Case Else
        ret = baseValue
    End Select

    Return ret
  End Function

  ''' <summary>
  ''' Cleans up a filename
  ''' </summary>
  ''' <param name="basename">Name to be cleaned</param>
  ''' <returns>String with the cleaned up name, keeping the extensions (only)</returns>
  Public Function ClearFileName(ByVal basename As String) As String
    Dim fname As String

    ' Only the last dot separates the extension, so for "a.b.pdf" only "a.b" is cleaned and ".pdf"
    ' is kept as is. The extension itself is never cleaned.
    If basename.Contains(".") Then
      Dim ext As String = basename.Substring(basename.LastIndexOf("."))
      fname = DrataVia.Library.Text.ClearString(basename.Substring(0, basename.LastIndexOf("."))) & ext
    Else
      fname = DrataVia.Library.Text.ClearString(basename)
    End If

    Return fname
  End Function

  ''' <summary>
  ''' Cleans the filename and force it's name as necessary
  ''' </summary>
  ''' <param name="basename">The original filename</param>
  ''' <param name="forceName">Name that will override the original name</param>
  ''' <returns>String with the cleaned up name, optionally renamed</returns>
  Public Function GetFileName(ByVal basename As String, ByVal forceName As String) As String
    Dim fname As String = basename

    ' A blank forceName keeps the original name, though it is still cleaned.
    If Not String.IsNullOrWhiteSpace(forceName) Then
      Dim extOrig As String = String.Empty
      Dim extName As String = String.Empty
      If basename.Contains(".") Then extOrig = basename.Substring(basename.LastIndexOf("."))
      If forceName.Contains(".") Then extName = forceName.Substring(forceName.LastIndexOf("."))

      ' An extension in forceName replaces the original one. A different extension, compared
      ' case-insensitively, only raises a warning and the rename proceeds.
      If Not String.IsNullOrWhiteSpace(extName) Then
        If Not extOrig.Equals(extName, StringComparison.OrdinalIgnoreCase) Then
          DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Warning, "ZUploadFile", $"The file {basename} had the extention changed from ""{extOrig}"" to ""{extName}"" and the name changed to {forceName}.", DrataVia.Monitoring.EventCodes.UserControlInfo, Nothing)
        End If
        fname = forceName
      Else
        ' Without its own extension, forceName takes the original one, e.g. "scan.PDF" with
        ' "invoice" becomes "invoice.PDF".
        fname = forceName & extOrig
      End If
    End If

    ' Cleaning runs after renaming, so a forced name is cleaned too.
    Return ClearFileName(fname)
  End Function

End Module
