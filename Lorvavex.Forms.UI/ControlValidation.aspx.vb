Imports Lorvavex.Forms.Management

''' <summary>
''' Pop-up of the text box properties panel (ConfigFrame) that sets the field's validation, as the text box module
''' (ZTextbox.GetValidators) reads it: a date field checks a date range (DateStart, DateEnd), a whole or decimal number
''' field a value range (MinValue, MaxValue), and any other field its ValidationType (REGEXEXPRESSION with
''' RegexValidation, CPF or CNPJ). ValidacaoMsg is the message of every check.
''' </summary>
Public Class ControlValidation
    Inherits System.Web.UI.Page

#Region " Propriedades "

    Public ReadOnly Property FormControl As EditorModal
        Get
            ' The page must run under the EditorModal master page.
            Return Me.Master
        End Get
    End Property

#End Region

#Region " Métodos Privados "

    Private Sub ControlValidation_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' On postbacks the values come back from view state.
        If Not IsPostBack Then
            TrataRegionalization()
            If FormControl.CurrentConfig IsNot Nothing Then LoadValues()
        End If
        ' The expiry is set in the past and no-store is set, so the browser fetches the popup
        ' again with the current config.
        Response.Cache.SetExpires(System.DateTime.Now.AddMinutes(-1))
        Response.Cache.SetCacheability(System.Web.HttpCacheability.Private)
        Response.Cache.SetValidUntilExpires(False)
        Response.Cache.SetNoStore()
    End Sub

    Private Sub TrataRegionalization()
        Me.Title = MngGlossary.GetText("T40")
        lblValidationType.Text = MngGlossary.GetText("T79")
        ddlValidationType.Items(0).Text = MngGlossary.GetText("none")
        ddlValidationType.Items(1).Text = MngGlossary.GetText("regexexpression")
        lblRegexValidation.Text = MngGlossary.GetText("regexexpression")
        lblDateStart.Text = MngGlossary.GetText("datestart")
        lblDateEnd.Text = MngGlossary.GetText("dateend")
        lblMinValue.Text = MngGlossary.GetText("minvalue")
        lblMaxValue.Text = MngGlossary.GetText("maxvalue")
        lblValidacaoMsg.Text = MngGlossary.GetText("message")
        btnOK.Text = MngGlossary.GetText("B4")
        btnCancel.Text = MngGlossary.GetText("B2")
    End Sub

    Private Sub LoadValues()
        With FormControl.CurrentConfig
            ' Only the checks that the field's type is validated with are shown.
            Select Case If(.DBType, String.Empty).ToLower
                Case "datetime", "datetimefull"
                    phValidationType.Visible = False
                    phValueRange.Visible = False
                Case "int", "decimal"
                    phValidationType.Visible = False
                    phDateRange.Visible = False
                Case Else
                    phDateRange.Visible = False
                    phValueRange.Visible = False
            End Select

            Dim validationType As String = .GetPropertyValue(Of String)("ValidationType", "NONE").ToUpper
            If ddlValidationType.Items.FindByValue(validationType) IsNot Nothing Then
                ddlValidationType.ClearSelection()
                ddlValidationType.Items.FindByValue(validationType).Selected = True
            End If
            txtRegexValidation.Text = .GetPropertyValue(Of String)("RegexValidation", String.Empty)
            txtDateStart.Text = .GetPropertyValue(Of String)("DateStart", String.Empty)
            txtDateEnd.Text = .GetPropertyValue(Of String)("DateEnd", String.Empty)
            txtMinValue.Text = .GetPropertyValue(Of String)("MinValue", String.Empty)
            txtMaxValue.Text = .GetPropertyValue(Of String)("MaxValue", String.Empty)
            txtValidacaoMsg.Text = .GetPropertyValue(Of String)("ValidacaoMsg", String.Empty)
        End With
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' The hidden checks keep the values they were loaded with.
        With FormControl.CurrentConfig
            .SetPropertyValue("ValidationType", ddlValidationType.SelectedValue)
            .SetPropertyValue("RegexValidation", txtRegexValidation.Text)
            .SetPropertyValue("DateStart", txtDateStart.Text)
            .SetPropertyValue("DateEnd", txtDateEnd.Text)
            .SetPropertyValue("MinValue", txtMinValue.Text)
            .SetPropertyValue("MaxValue", txtMaxValue.Text)
            .SetPropertyValue("ValidacaoMsg", txtValidacaoMsg.Text)
        End With
        FormControl.SaveCurrentConfig()
        Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "ClosePage", "CancelEdit();", True)
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "ClosePage", "CancelEdit();", True)
    End Sub

#End Region

End Class
