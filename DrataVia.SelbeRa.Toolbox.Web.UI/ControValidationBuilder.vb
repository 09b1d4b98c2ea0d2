' Turns one ControlValidation rule set into ASP.NET validator controls for a single input and adds
' them to the sender's Controls collection. BuildControl gets a Validator ID by reflection from
' one of three places: the input's host user control, the host above an enclosing Panel, or the
' input itself. It then looks up that ID with FindControl on the input's ancestors. The rule set
' found is kept in objValidation, which BuildControl resets on every call. BuildPage adds a
' ValidationSummary only when the most recent BuildControl call found a rule set, so it must
' follow BuildControl. Every validator built here is server-side only and hidden inline.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class ControValidationBuilder
    Implements DrataVia.SelbeRa.Toolbox.Web.UI.IControlBuilder
    ''' <summary>
    ''' Shared by BuildControl, the Make helpers and BuildPage. The helpers read it without a null
    ''' check, so they run only after BuildControl has set it.
    ''' </summary>
    Private objValidation As DrataVia.SelbeRa.Toolbox.Web.UI.ControlValidation

    Public Sub BuildControl(Sender As Object, Control As System.Web.UI.Control) Implements DrataVia.SelbeRa.Toolbox.Web.UI.IControlBuilder.BuildControl
        ' Reset first so that a control without rules cannot reuse the previous control's rule
        ' set.
        objValidation = Nothing

        ' The null-conditional chain yields Nothing when Control or its Parent is Nothing, so such
        ' a control gets no validators and objValidation stays Nothing.
        If Not String.IsNullOrWhiteSpace(Control?.Parent?.GetType?.FullName) Then
            ' FullName is upper-cased so that the generated user-control type names match whatever
            ' their casing. This branch handles an input whose direct parent is one of these five
            ' hosts.
            If Control.Parent.GetType().FullName.ToUpper.ToString() = "ASP.WFCONTROLS_SELBERA_TEXTBOX_ASCX" _
             OrElse Control.Parent.GetType().FullName.ToUpper.ToString() = "ASP.WFCONTROLS_SELBERA_FORMSFILEUPLOAD_ASCX" _
             OrElse Control.Parent.GetType().FullName.ToUpper.ToString() = "ASP.WFCONTROLS_SELBERA_HTMLCONTROL_ASCX" _
             OrElse Control.Parent.GetType().FullName.ToUpper.ToString() = "ASP.WFCONTROLS_SELBERA_FORMSACCESSLIST_ASCX" _
             OrElse Control.Parent.GetType().FullName.ToUpper.ToString() = "ASP.WFCONTROLS_SELBERA_FORMSCHILD_ASCX" Then

                ' The host must expose a Validator property with a non-null value, and that value
                ' is used as the ID of the ControlValidation.
                If Control.Parent.GetType().GetProperty("Validator") IsNot Nothing AndAlso CType(Control.Parent.GetType().GetProperty("Validator").GetValue(Control.Parent, Nothing), Object) IsNot Nothing Then
                    ' The ID is searched first in the host's parent, and one level higher only if
                    ' that returns Nothing. A control with that ID but of another type makes CType
                    ' throw InvalidCastException.
                    objValidation = CType(Control.Parent.Parent.FindControl(CType(Control.Parent.GetType().GetProperty("Validator").GetValue(Control.Parent, Nothing), String)), DrataVia.SelbeRa.Toolbox.Web.UI.ControlValidation)

                    If objValidation Is Nothing Then
                        objValidation = CType(Control.Parent.Parent.Parent.FindControl(CType(Control.Parent.GetType().GetProperty("Validator").GetValue(Control.Parent, Nothing), String)), DrataVia.SelbeRa.Toolbox.Web.UI.ControlValidation)
                    End If

                End If

            ElseIf Control.Parent.GetType().FullName.ToUpper.ToString() = "SYSTEM.WEB.UI.WEBCONTROLS.PANEL" _
                    AndAlso Control.Parent.Parent.GetType().FullName.ToUpper.ToString() = "ASP.WFCONTROLS_SELBERA_FORMSACCESSLIST_ASCX" Then

                ' Here the input sits in a Panel inside a FormsAccessList host, so Validator is
                ' read from the grandparent and the ID is searched only in the grandparent's
                ' parent.
                If Control.Parent.Parent.GetType().GetProperty("Validator") IsNot Nothing AndAlso CType(Control.Parent.Parent.GetType().GetProperty("Validator").GetValue(Control.Parent.Parent, Nothing), Object) IsNot Nothing Then
                    objValidation = CType(Control.Parent.Parent.Parent.FindControl(CType(Control.Parent.Parent.GetType().GetProperty("Validator").GetValue(Control.Parent.Parent, Nothing), String)), DrataVia.SelbeRa.Toolbox.Web.UI.ControlValidation)
                End If

            ElseIf Control.Parent.GetType().FullName.ToUpper.ToString() = "SYSTEM.WEB.UI.WEBCONTROLS.PANEL" _
                    AndAlso Control.Parent.Parent.GetType().FullName.ToUpper.ToString() = "ASP.WFCONTROLS_SELBERA_FORMSFILEUPLOAD_ASCX" Then

                ' Same lookup as the access-list case, for a Panel inside a FormsFileUpload host.
                If Control.Parent.Parent.GetType().GetProperty("Validator") IsNot Nothing AndAlso CType(Control.Parent.Parent.GetType().GetProperty("Validator").GetValue(Control.Parent.Parent, Nothing), Object) IsNot Nothing Then
                    objValidation = CType(Control.Parent.Parent.Parent.FindControl(CType(Control.Parent.Parent.GetType().GetProperty("Validator").GetValue(Control.Parent.Parent, Nothing), String)), DrataVia.SelbeRa.Toolbox.Web.UI.ControlValidation)
                End If

            ElseIf Control.Parent.Parent IsNot Nothing AndAlso Control.Parent.Parent.GetType().FullName.ToUpper.ToString() = "ASP.WFCONTROLS_SELBERA_FORMSCHILD_ASCX" Then

                ' Covers a FormsChild host two levels up, whatever the direct parent is. The
                ' host's Validator ID is searched only in that host's parent.
                If Control.Parent.Parent.GetType().GetProperty("Validator") IsNot Nothing AndAlso CType(Control.Parent.Parent.GetType().GetProperty("Validator").GetValue(Control.Parent.Parent, Nothing), Object) IsNot Nothing Then
                    objValidation = CType(Control.Parent.Parent.Parent.FindControl(CType(Control.Parent.Parent.GetType().GetProperty("Validator").GetValue(Control.Parent.Parent, Nothing), String)), DrataVia.SelbeRa.Toolbox.Web.UI.ControlValidation)
                End If
            ElseIf Control.GetType().GetProperty("Validator") IsNot Nothing AndAlso CType(Control.GetType().GetProperty("Validator").GetValue(Control, Nothing), Object) IsNot Nothing Then
                ' Fallback for an input that carries its own Validator property: the ID is
                ' searched in its parent, then in its grandparent.
                objValidation = CType(Control.Parent.FindControl(CType(Control.GetType().GetProperty("Validator").GetValue(Control, Nothing), String)), DrataVia.SelbeRa.Toolbox.Web.UI.ControlValidation)
                If objValidation Is Nothing Then
                    objValidation = CType(Control.Parent.Parent.FindControl(CType(Control.GetType().GetProperty("Validator").GetValue(Control, Nothing), String)), DrataVia.SelbeRa.Toolbox.Web.UI.ControlValidation)
                End If
            End If

            ' Validators are created in this fixed order, and each helper skips itself when its
            ' rule is unset. IDs are Control.ID plus a fixed suffix, e.g. an input "txtName" gets
            ' "txtNameRequiredFieldValidator".
            If Not IsNothing(objValidation) Then
                MakeRequired(Sender, Control)
                MakeRange(Sender, Control)
                MakeRegEx(Sender, Control)
                MakeCompare(Sender, Control)
                MakeCustom(Sender, Control)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds at most one ValidationSummary, depending only on the rule set left by the last
    ''' BuildControl call. Its inline list is hidden and only its client script is enabled.
    ''' </summary>
    Public Sub BuildPage(Sender As Object) Implements DrataVia.SelbeRa.Toolbox.Web.UI.IControlBuilder.BuildPage
        If Not IsNothing(objValidation) Then
            Dim objSummary As New ValidationSummary
            objSummary.EnableClientScript = True
            objSummary.ShowSummary = False

            AddControl(Sender, objSummary)
        End If
    End Sub

    ''' <summary>
    ''' Returns True for the exact type or a subclass. An interface type never matches, because
    ''' IsSubclassOf does not follow interfaces.
    ''' </summary>
    Private Function IsTyped(Instance As Object, InstanceType As Type) As Boolean
        Return (Instance.GetType() Is InstanceType OrElse Instance.GetType().IsSubclassOf(InstanceType))
    End Function

    ''' <summary>
    ''' This is a late-bound call, so Sender can be any object with a Controls collection, such as a
    ''' Page or a container. Any other object fails at run time with MissingMemberException.
    ''' </summary>
    Public Shared Sub AddControl(Sender As Object, Control As Control)
        Sender.Controls.Add(Control)
    End Sub

    Public Shared Sub RemoveControl(Sender As Object, Control As Control)
        Sender.Controls.Remove(Control)
    End Sub

    ''' <summary>
    ''' Built only when HasCompare is True. A blank or Nothing CompareToControl or CompareToValue is
    ''' left unset, because VB's Trim treats Nothing as an empty string.
    ''' </summary>
    Private Sub MakeCompare(Sender As Object, Control As Control)
        If objValidation.HasCompare Then
            Dim objCompare As New CompareValidator

            objCompare.ID = Control.ID & "CompareValidator"
            objCompare.ErrorMessage = objValidation.CompareMessage

            If Not Trim(objValidation.CompareToControl) = "" Then
                objCompare.ControlToCompare = objValidation.CompareToControl
            End If

            If Not Trim(objValidation.CompareToValue) = "" Then
                objCompare.ValueToCompare = objValidation.CompareToValue
            End If

            objCompare.ControlToValidate = Control.ID
            ' With client script off and Display None, the check runs only on the server and no
            ' inline text is rendered, leaving ErrorMessage for a ValidationSummary to show.
            objCompare.EnableClientScript = False
            objCompare.Display = ValidatorDisplay.None

            AddControl(Sender, objCompare)
        End If
    End Sub
    Private Sub MakeRegEx(Sender As Object, Control As Control)
        ' Skipped when RegEx is Nothing, empty or whitespace.
        If Not Trim(objValidation.RegEx) = "" Then
            Dim objRegEx As New RegularExpressionValidator

            objRegEx.ID = Control.ID & "RegularExpressionValidator"
            objRegEx.ErrorMessage = objValidation.RegExMessage
            objRegEx.ValidationExpression = objValidation.RegEx
            objRegEx.ControlToValidate = Control.ID
            objRegEx.EnableClientScript = False
            objRegEx.Display = ValidatorDisplay.None

            AddControl(Sender, objRegEx)
        End If
    End Sub
    Private Sub MakeCustom(Sender As Object, Control As Control)
        ' Any non-blank name creates a validator. The name is trimmed and compared
        ' case-insensitively, so " cpf " selects the CPF check. An unrecognized name adds a
        ' validator with no ServerValidate handler.
        If Not Trim(objValidation.CustomValidator) = "" Then
            Dim objCustom As New CustomValidator

            objCustom.ID = Control.ID & "CustomValidator"
            objCustom.ErrorMessage = objValidation.CustomValidatorMessage

            If objValidation.CustomValidator.Trim.ToUpper = "CPF" Then

                AddHandler objCustom.ServerValidate, AddressOf CPFValidate

                ' The CPF and CNPJ branches cast the input to TextBox, so any other control type
                ' throws InvalidCastException. The key-press handler calls the page script
                ' functions MaskCPF and GetKeyCode, which must exist on the page.
                CType(Control, TextBox).Attributes.Add("onKeyPress", "return MaskCPF(this, GetKeyCode(event));")
                CType(Control, TextBox).MaxLength = 14

            ElseIf objValidation.CustomValidator.Trim.ToUpper = "CNPJ" Then

                AddHandler objCustom.ServerValidate, AddressOf CNPJValidate

                CType(Control, TextBox).Attributes.Add("onKeyPress", "return MaskCNPJ(this, GetKeyCode(event));")
                ' CNPJ text is upper-cased in the browser when the field loses focus.
                CType(Control, TextBox).Attributes.Add("onblur", "this.value = this.value.toUpperCase();")
                CType(Control, TextBox).MaxLength = 18

            ElseIf objValidation.CustomValidator.Trim.ToUpper = "UPLOAD" Then

                AddHandler objCustom.ServerValidate, AddressOf FileTypeValidate

            End If

            ' ASP.NET does not raise ServerValidate for empty input while ValidateEmptyText stays
            ' False, so an empty value is left to the required validator.
            objCustom.ControlToValidate = Control.ID
            objCustom.EnableClientScript = False
            objCustom.Display = ValidatorDisplay.None

            AddControl(Sender, objCustom)
        End If
    End Sub

    Private Sub MakeRequired(Sender As Object, Control As Control)
        ' Created only when Required is True; the required check treats whitespace-only input as
        ' empty.
        If objValidation.Required Then
            Dim objRequired As New RequiredFieldValidator

            objRequired.ID = Control.ID & "RequiredFieldValidator"
            objRequired.ErrorMessage = objValidation.RequiredMessage
            objRequired.ControlToValidate = Control.ID
            objRequired.EnableClientScript = False
            objRequired.Display = ValidatorDisplay.None

            AddControl(Sender, objRequired)

        End If

    End Sub
    Private Sub MakeRange(Sender As Object, Control As Control)
        ' Nothing for this enum is 0, which is ValidationDataType.String, so a String type
        ' produces no range validator.
        If Not objValidation.Type = Nothing Then
            Dim objRange As New RangeValidator

            Select Case objValidation.Type
                Case ValidationDataType.Double
                    ' Double adds no range validator at all, because Exit Sub leaves before the
                    ' validator is configured or added.
                    Exit Sub

                Case ValidationDataType.Integer
                    ' A blank bound falls back to the Int32 limits, and an unparseable one does
                    ' too through the Catch. For example, a minimum of "abc" gives "-2147483648",
                    ' and "007" is normalized to "7".
                    Try
                        If Not objValidation.RangeMinimum = "" Then
                            objRange.MinimumValue = Integer.Parse(objValidation.RangeMinimum).ToString
                        Else
                            objRange.MinimumValue = Int32.MinValue.ToString
                        End If
                    Catch
                        objRange.MinimumValue = Int32.MinValue.ToString
                    End Try

                    Try
                        If Not objValidation.RangeMaximum = "" Then
                            objRange.MaximumValue = Integer.Parse(objValidation.RangeMaximum).ToString
                        Else
                            objRange.MaximumValue = Int32.MaxValue.ToString
                        End If
                    Catch
                        objRange.MaximumValue = Int32.MaxValue.ToString
                    End Try

                Case ValidationDataType.Date
                    Try
                        If Not objValidation.RangeMinimum = "" Then
                            ' Dates are parsed with the current culture. A blank or unparseable
                            ' minimum becomes Date.MinValue and a maximum becomes Date.MaxValue,
                            ' which end up as "0001/01/01" and "9999/12/31".
                            objRange.MinimumValue = Date.Parse(objValidation.RangeMinimum).ToString
                        Else
                            objRange.MinimumValue = Date.MinValue.ToString
                        End If
                    Catch
                        objRange.MinimumValue = Date.MinValue.ToString
                    End Try

                    Try
                        If Not objValidation.RangeMaximum = "" Then
                            objRange.MaximumValue = Date.Parse(objValidation.RangeMaximum).ToString
                        Else
                            objRange.MaximumValue = Date.MaxValue.ToString
                        End If
                    Catch
                        objRange.MaximumValue = Date.MaxValue.ToString
                    End Try

                    ' Round-trips each bound through the current culture's string form so that
                    ' both end in one fixed yyyy/MM/dd layout, whether they came from the rule set
                    ' or from the fallbacks.
                    objRange.MinimumValue = Convert.ToDateTime(objRange.MinimumValue).ToString("yyyy/MM/dd")
                    objRange.MaximumValue = Convert.ToDateTime(objRange.MaximumValue).ToString("yyyy/MM/dd")

                Case ValidationDataType.Currency
                    Try
                        If Not objValidation.RangeMinimum = "" Then
                            ' Currency bounds are copied as text without parsing. Only a blank
                            ' bound gets the fixed literal, which VB converts implicitly to its
                            ' string form.
                            objRange.MinimumValue = objValidation.RangeMinimum
                        Else
                            objRange.MinimumValue = -179769313486540
                        End If
                    Catch
                        objRange.MinimumValue = -179769313486540
                    End Try

                    Try
                        If Not objValidation.RangeMaximum = "" Then
                            objRange.MaximumValue = objValidation.RangeMaximum
                        Else
                            objRange.MaximumValue = 179769313486540
                        End If
                    Catch
                        objRange.MaximumValue = 179769313486540
                    End Try

            End Select

            ' Type is reached only for Integer, Date and Currency, since String and Double have
            ' already left.
            objRange.Type = objValidation.Type
            objRange.ID = Control.ID & "RangeValidator"
            objRange.ErrorMessage = objValidation.RangeMessage
            objRange.ControlToValidate = Control.ID
            objRange.EnableClientScript = False
            objRange.Display = ValidatorDisplay.None

            AddControl(Sender, objRange)

        End If

    End Sub

    Private Sub CPFValidate(source As Object, args As System.Web.UI.WebControls.ServerValidateEventArgs)
        ' Dots and dashes are stripped only for the numeric test, and ValidateCPF receives the
        ' original text with its punctuation. For example, "abc.def" becomes "abcdef", fails
        ' IsNumeric and is marked invalid without calling the library.
        If IsNumeric(args.Value.Replace(".", "").ToString().Replace("-", "")) Then
            args.IsValid = Library.Validation.ValidateCPF(args.Value)
        Else
            args.IsValid = False
        End If
    End Sub

    Private Sub CNPJValidate(source As Object, args As System.Web.UI.WebControls.ServerValidateEventArgs)
        ' The raw text, mask punctuation included, goes straight to the library check.
        args.IsValid = Library.Validation.ValidateCNPJ(args.Value)
    End Sub


    Private Sub FileTypeValidate(source As Object, args As System.Web.UI.WebControls.ServerValidateEventArgs)
        ' The validated control's value is judged only by its extension, through the settings
        ' reader.
        args.IsValid = DrataVia.ValdaRex.Management.Settings.Readers.IsExtentionValid(args.Value)
    End Sub

End Class
