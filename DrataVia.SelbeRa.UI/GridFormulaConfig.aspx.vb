' Edits the formula stored for one grid control of a form. The form and control are identified by
' encrypted FormID and Controle query values. The first request fills the glossary texts, the
' saved formula and the list of usable fields. Save validates the text, stores it, and on success
' runs the client CancelEdit script.
Imports Newtonsoft.Json
Imports DrataVia.Library
Imports DrataVia.SelbeRa.Management

Namespace DrataVia.SelbeRa.UI
Public Class GridFormulaConfig
    Inherits System.Web.UI.Page

#Region "Attributes"

    Private Function ReadEncNumber(ByVal key As String) As Integer
        Dim value As Integer = 0
        Dim queryString = Request.QueryString("FormID")
        ' A blank or missing value yields 0 without attempting decryption.
        If Not String.IsNullOrWhiteSpace(queryString) Then
            value = Encryption.DecNumber(queryString)
        End If
        Return value
    End Function

    ''' <summary>
    ''' Zero doubles as "not read yet", so when the query holds no form id the value is decrypted
    ''' again on every access.
    ''' </summary>
    Private fid As Integer = 0
    Private ReadOnly Property FormId As Integer
        Get
            If fid = 0 Then
                fid = ReadEncNumber("FormID")
            End If
            Return fid
        End Get
    End Property

    Private cname As String = Nothing
    Private ReadOnly Property ControlName As String
        Get
            If String.IsNullOrWhiteSpace(cname) Then
                cname = Encryption.DecQueryStr(Request.QueryString("Controle"))
            End If
            ' Decryption may yield Nothing, and callers get an empty string instead.
            Return If(cname, String.Empty)
        End Get
    End Property
#End Region

#Region "Page Events"

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not (Page.IsPostBack) Then
            LoadTranslations()
            LoadConfiguration()
        End If
    End Sub

    Private Sub LoadTranslations()
        btnCancel.Text = MngGlossary.GetText("B2")
        btnSave.Text = MngGlossary.GetText("B4")
        litTitle.Text = MngGlossary.GetText("frmgridFormula")
        Page.Title = litTitle.Text
        litDesc1.Text = MngGlossary.GetText("frmgridFormulaDesc1")
        litDesc2.Text = MngGlossary.GetText("frmgridFormulaDesc2")
        litDesc3.Text = MngGlossary.GetText("frmgridFormulaDesc3")
        litAdd.Text = MngGlossary.GetText("mathAdd")
        litSub.Text = MngGlossary.GetText("mathSub")
        litMult.Text = MngGlossary.GetText("mathMult")
        litDiv.Text = MngGlossary.GetText("mathDiv")
        litMod.Text = MngGlossary.GetText("mathMod")
        litGrp.Text = MngGlossary.GetText("mathGrp")
    End Sub

    Private Sub LoadConfiguration()
        ' A zero id leaves the formula box and field list empty.
        If FormId > 0 Then
            txtFormula.Text = FormGridFormula.Load(FormId, ControlName)
            rptFields.DataSource = FormGridFormula.ListAvailableFields(FormId, ControlName)
            rptFields.DataBind()
        End If
    End Sub

    Private Function SaveConfiguration() As Boolean
        Dim success As Boolean
        If FormId > 0 Then
            ' An empty or null message means the formula is valid; any other text is shown to the
            ' user and blocks saving.
            Dim validation As String = FormGridFormula.Validate(FormId, txtFormula.Text)
            lblValidation.Text = If(validation, String.Empty)
            If String.IsNullOrEmpty(validation) Then
                ' If validation fails, success keeps its default False.
                success = FormGridFormula.Save(FormId, ControlName, txtFormula.Text)
            End If
        Else
            success = False
        End If
        Return (success)
    End Function

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        Dim success As Boolean = SaveConfiguration()
        ' On failure the page stays open, showing the validation message.
        If (success) Then
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "ClosePage", "CancelEdit();", True)
        End If
    End Sub

#End Region

End Class
End Namespace
