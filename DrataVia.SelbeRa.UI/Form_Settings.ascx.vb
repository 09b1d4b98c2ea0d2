' Lets an administrator create or edit a form record with a title and an alias, scoped to an area
' and stored through ORMForm. On the first request it checks admin access, decrypts the area and
' form ids from the query string into ViewState, and fills labels with localized text. Setting
' FormId loads that record into the text boxes. The OK button checks that the alias is not taken,
' then creates or updates the record and raises Saved with it.
Imports System.Web
Imports System.Web.UI.WebControls
Imports DrataVia.Globalization
Imports DrataVia.SelbeRa.Management
Imports DrataVia.SelbeRa.Structs.ValueObjects
Imports DrataVia.ValdaRex.PortalCore.Security
Namespace DrataVia.SelbeRa.UI
Partial Class FormSettings
    Inherits System.Web.UI.UserControl
    ''' <summary>
    ''' Hands the saved record to Saved handlers, so a host can react after a create or an update.
    ''' </summary>
    Public Class FormSettingsSavedArgs
        Inherits EventArgs
        Private _Form As Formulario
        Sub New(form As Formulario)
            _Form = form
        End Sub
        Public ReadOnly Property Form() As Formulario
            Get
                Return _Form
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Raised only after a successful create or update, and never after failed validation, an alias
    ''' conflict or a failed save.
    ''' </summary>
    Public Event Saved As EventHandler(Of FormSettingsSavedArgs)

    ''' <summary>
    ''' Kept in ViewState so it survives postbacks, and 0 when never set, which makes btnok_Click
    ''' save nothing.
    ''' </summary>
    Public Property AreaId As Integer
        Get
            If Me.ViewState("AreaId") Is Nothing Then Return 0
            Return CInt(Me.ViewState("AreaId"))
        End Get
        Set(value As Integer)
            Me.ViewState.Add("AreaId", value)
        End Set
    End Property

    ''' <summary>
    ''' 0 means a new form. Setting it reloads the stored record into the inputs, which overwrites
    ''' anything typed so far.
    ''' </summary>
    Public Property FormId As Integer
        Get
            If Me.ViewState("FormId") Is Nothing Then Return 0
            Return CInt(Me.ViewState("FormId"))
        End Get
        Set(value As Integer)
            Me.ViewState.Add("FormId", value)
            RestoreValues()
        End Set
    End Property

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' The query string is read only on the first request, and later postbacks rely on the
        ' ViewState values.
        If Not IsPostBack Then
            User.CheckAdminItemAccess("/WFAdmin/SelbeRa/Formularios.aspx")
            If Not String.IsNullOrWhiteSpace(Request("AREAID")) Then
                ' Both parameters arrive encrypted and are decoded to integers.
                AreaId = Library.Encryption.DecNumber(Request("AREAID"))
            End If
            If Not String.IsNullOrWhiteSpace(Request("id")) Then
                FormId = Library.Encryption.DecNumber(Request("id"))
            End If
            TrataRegionalization()
        End If
    End Sub

    Private Sub TrataRegionalization()
        Me.Page.Title = MngGlossary.GetText("T92")
        litTitle.Text = MngGlossary.GetText("T92")
        lbltitulo.Text = MngGlossary.GetText("T54")
        lblapelido.Text = MngGlossary.GetText("T18")
        obrtitulo.ErrorMessage = Glossary.GetText("required", Nothing)
        obrapelido.ErrorMessage = Glossary.GetText("required", Nothing)
        vlapelido.ErrorMessage = MngGlossary.GetText("errformat")
        btnok.Text = Glossary.GetText("ok", Nothing)
    End Sub

    ''' <summary>
    ''' Does nothing when FormId is 0 or the lookup finds no record with a nonzero Id, so the inputs
    ''' keep their current text.
    ''' </summary>
    Private Sub RestoreValues()
        If FormId <> 0 Then
            Dim info As Formulario = ORMForm.GetInfo(FormId)
            If info IsNot Nothing AndAlso info.Id <> 0 Then
                With info
                    txttitulo.Text = .Titulo
                    txtapelido.Text = .Apelido
                End With
                ' Once a form has an alias it cannot be changed here, and a blank stored alias
                ' leaves the box editable.
                If txtapelido.Text.Trim <> "" Then
                    txtapelido.Enabled = False
                Else
                    txtapelido.Enabled = True
                End If
            End If
        End If
    End Sub

    Protected Sub btnok_Click(sender As Object, e As EventArgs) Handles btnok.Click
        If Not Page.IsValid Then Exit Sub
        ' A blank alias or an AreaId of 0 ends the click with no message and no save.
        If Not String.IsNullOrWhiteSpace(txtapelido.Text) Then
            Dim clean As String = txtapelido.Text.Trim()
            If AreaId <> 0 Then
                Dim areaInfo As ValdaRex.ValueObjects.Area = ValdaRex.Management.Area.GetInfo(AreaId)
                Dim FormInfo As Formulario
                If FormId = 0 Then
                    FormInfo = New Formulario
                    ' The alias is checked for uniqueness when creating and when an edit may
                    ' still change it.
                    Dim finfo As Formulario = ORMForm.GetInfobyAlias(clean)
                    If finfo IsNot Nothing AndAlso finfo.Id > 0 Then
                        Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", $"alert('{HttpUtility.JavaScriptStringEncode(String.Format(MngGlossary.GetText("erraliasinuse"), clean))}');", True)
                        Exit Sub
                    End If
                Else
                    FormInfo = ORMForm.GetInfo(FormId)
                    Dim efinfo As Formulario = ORMForm.GetInfobyAlias(clean)
                    ' The form's own alias is allowed. If form 7 looks up its alias and gets Id 7,
                    ' the check passes, but a result of Id 9 counts as a conflict.
                    If efinfo IsNot Nothing AndAlso efinfo.Id > 0 AndAlso efinfo.Id <> FormId Then
                        Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", $"alert('{HttpUtility.JavaScriptStringEncode(String.Format(MngGlossary.GetText("erraliasinuse"), clean))}');", True)
                        Exit Sub
                    End If
                End If

                With FormInfo
                    ' PortalId follows the area's portal rather than user input, and the title is
                    ' stored untrimmed while the alias is trimmed.
                    .PortalId = areaInfo.Portal.Id
                    .AreaId = AreaId
                    .Titulo = txttitulo.Text
                    .Apelido = clean
                    If FormId > 0 Then
                        If Not ORMForm.Update(FormInfo) Then
                            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & String.Format(Glossary.GetText("errupdatem", Nothing), MngGlossary.GetText("T92")) & "');", True)
                            Exit Sub
                        End If
                    Else
                        ' A create result below 1 counts as a failure.
                        If ORMForm.Create(FormInfo) < 1 Then
                            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & String.Format(Glossary.GetText("errupdatem", Nothing), MngGlossary.GetText("T92")) & "');", True)
                            Exit Sub
                        End If
                    End If
                End With
                RaiseEvent Saved(Me, New FormSettingsSavedArgs(FormInfo))
            End If
        End If
    End Sub
End Class
End Namespace
