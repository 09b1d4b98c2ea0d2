' Editor page for a workflow activity that carries file settings; the activity and its module
' record share ItemId as key. On the first request it fills labels from two glossaries, passes
' ProcessId to both dropdowns, then loads the activity and its module record into the controls. On
' OK it requires non-blank HTML text, writes the name, alias, a fixed format marker and four
' configuration keys to the activity and saves it. It then updates or creates the module record
' and calls CloseAndRefresh. RecuperaItem and btnok_Click must use the same configuration key
' names.
Imports DrataVia.Globalization
Imports DrataVia.WFWorkflow.Modules.Objects
Imports DrataVia.WFWorkflow.Services.Processo
Imports Telerik.Web.UI
Imports DrataVia.WFWorkflow.Objects

Imports DrataVia.WFWorkflow.Modules.Domain
Imports DrataVia.WFWorkflow.Services.UI


Namespace WFWorkflow.Modules.UI
Partial Public Class Arquivo
    Inherits WFWorkflow.Services.UI.ComponentEditorFactory

    ''' <summary>
    ''' Fixed module identifier exposed through the base class's overridable property; it does not
    ''' vary per request or per item.
    ''' </summary>
    Public Overrides ReadOnly Property ModuloGuid As String
        Get
            Return "8380B8F6-7B11-42a7-842E-1B40A261394E"
        End Get
    End Property

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Load runs before click handlers, so reloading on postback would overwrite the user's
        ' posted values before btnok_Click reads them.
        If Page.IsPostBack Then Return
        TrataRegionalization()

        ' Both dropdowns get ProcessId before RecuperaItem calls SetSelectedValue on them.
        Me.ddlPath.ProcessId = Me.ProcessId
        Me.ddlBase64Content.ProcessId = Me.ProcessId

        RecuperaItem()
    End Sub

    Private Sub TrataRegionalization()
        ' General terms come from Glossary with a Nothing second argument; module-specific keys
        ' come from MngGlossary.
        lblacesso.Text = Glossary.GetText("accesslist", Nothing)
        lbltexto.Text = MngGlossary.GetText("filestext")
        lblpath.Text = MngGlossary.GetText("filespath")
        lblnome.Text = Glossary.GetText("name", Nothing)
        lblext.Text = MngGlossary.GetText("extention")
        btnok.Text = Glossary.GetText("ok", Nothing)
        btncancel.Value = Glossary.GetText("cancel", Nothing)
        ' Cancel runs only the client-side CancelEdit script; there is no server handler for it.
        btncancel.Attributes.Add("onclick", "CancelEdit();")
        obrnome.ErrorMessage = Glossary.GetText("required", Nothing)
        lblalias.Text = MngGlossary.GetText("attalias")
        lblBase64.Text = MngGlossary.GetText("base64format")
        chkUseUploadAsFallback.Text = MngGlossary.GetText("uploadfallback")
        lbldynamic.Text = MngGlossary.GetText("dynamicload")
        lblbase64filename.Text = MngGlossary.GetText("base64filename")
    End Sub

    Private Sub RecuperaItem()
        Dim act As WFWorkflow.Objects.Atividade = WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(Me.ItemId)

        ' The same existence test is repeated in btnok_Click.
        If act Is Nothing OrElse act.Id < 1 Then
            CancelWindow()
        End If

        txtnome.Text = act.Nome

        Dim data As Modules.Objects.Arquivo = Domain.Arquivo.GetInfo(Me.ItemId)

        ' A record counts as existing only when it is non-Nothing with a positive AtividadeId;
        ' otherwise these controls keep their defaults.
        If Not data Is Nothing AndAlso data.AtividadeId > 0 Then
            listaacesso.SelectedValues = data.ListaAcesso
            HTMLContent.Content = data.Texto
            txtext.Text = data.Extensao
            txtalias.Text = data.AliasAnexo
        End If

        ' Settings are key/value entries on the activity; missing keys fall back to an empty
        ' string or False.
        ddlPath.SetSelectedValue(act.LeConfiguracao(Of String)("filepath", String.Empty))
        ddlBase64Content.SetSelectedValue(act.LeConfiguracao(Of String)("base64content", String.Empty))
        txtbase64FileName.Text = act.LeConfiguracao(Of String)("base64filename", String.Empty)
        chkUseUploadAsFallback.Checked = act.LeConfiguracao(Of Boolean)("useuploadasfallback", False)
    End Sub

    Protected Sub btnok_Click(sender As Object, e As EventArgs) Handles btnok.Click

        Try

            ' Content of only spaces also fails here, so nothing is saved and an alert is shown.
            If String.IsNullOrWhiteSpace(HTMLContent.Content) Then
                Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" + MngGlossary.GetText("errtextmissing") + "');", True)
                Return
            End If

            Dim act As WFWorkflow.Objects.Atividade = WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(Me.ItemId)
            If act Is Nothing OrElse act.Id < 1 Then
                CancelWindow()
            End If

            'Boa parte de nossos campos está no objeto atividade, então os atribuímos
            act.Nome = txtnome.Text
            act.AliasAnexo = txtalias.Text
            ' The format is always this fixed marker, whatever the user entered.
            act.FormatoAnexo = "<FILE/>"

            act.GravaConfiguracao("filepath", ddlPath.GetSelectedValue)
            act.GravaConfiguracao("base64content", ddlBase64Content.GetSelectedValue)
            ' Only this file name and the extension are trimmed; the name and alias are stored as
            ' typed.
            act.GravaConfiguracao("base64filename", txtbase64FileName.Text.Trim())
            act.GravaConfiguracao("useuploadasfallback", chkUseUploadAsFallback.Checked)

            'A classe Atividade sabe fazer update por si mesma
            WFWorkflow.Services.Processo.Configuration.Atividade.Update(act)

            ' Re-read after the activity update; the same AtividadeId test as in RecuperaItem
            ' chooses between update and create.
            Dim file As Modules.Objects.Arquivo = Domain.Arquivo.GetInfo(Me.ItemId)

            'Campos exclusivos que estão na tabela módulo são aqui atribuídos
            If Not file Is Nothing AndAlso file.AtividadeId > 0 Then
                file.ListaAcesso = listaacesso.SelectedValues
                file.Texto = HTMLContent.Content
                file.Extensao = txtext.Text.Trim
                file.AliasAnexo = txtalias.Text

                Domain.Arquivo.Update(file)
            Else
                file = New Modules.Objects.Arquivo

                ' A new record is keyed by the activity's ItemId.
                file.AtividadeId = Me.ItemId
                file.ListaAcesso = listaacesso.SelectedValues
                file.Texto = HTMLContent.Content
                file.Extensao = txtext.Text.Trim
                file.AliasAnexo = txtalias.Text

                ' A result below 1 means creation failed; throwing sends control to the generic
                ' error alert.
                If Domain.Arquivo.Create(file) < 1 Then Throw New Exception("Could not create file data")
            End If

            ' Reached only after both saves succeed.
            CloseAndRefresh()
        Catch ex As Exception
            ' The activity update above may already be stored even when the module record save
            ' failed.
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" + String.Format(Glossary.GetText("errupdatem", Nothing), MngGlossary.GetText("cancelstep")) + "');", True)
        End Try
    End Sub

End Class
End Namespace
