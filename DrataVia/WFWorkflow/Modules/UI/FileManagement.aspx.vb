Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Services.Processo
Imports DrataVia.WFWorkflow.Services.UI
Imports DrataVia.WFWorkflow.Modules.Objects
Imports DrataVia.WFWorkflow.Modules.Domain
Imports DrataVia.Globalization
Imports DrataVia.WFWorkflow.Modules.Objects.Extensions
Imports DrataVia.WFWorkflow.Modules.UI

Namespace WFWorkflow.Modules.UI
Partial Class FileManagement
    Inherits ComponentEditorFactory

    Public Overrides ReadOnly Property ModuloGuid As String
        Get
            Return "5056A251-333C-4552-AB11-5908433D6993"
        End Get
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Runs only on first load, so a postback keeps the user's edits in txtnome and HTMLContent
        ' for btnok_Click to read.
        If Not Page.IsPostBack Then
            TrataRegionalization()
            RecuperaItem()
        End If

        ' Define o título da página
        Page.Title = String.Format(Glossary.GetText("edition"), MngGlossary.GetText("file").ToLower())

    End Sub

    Private Sub TrataRegionalization()

        lblmsg.Text = ""
        lblnome.Text = Glossary.GetText("name")
        btnok.Text = Glossary.GetText("ok")
        btncancel.Value = Glossary.GetText("cancel")
        ' The cancel button is a plain HTML button, so it only runs CancelEdit() in the browser
        ' and never posts back.
        btncancel.Attributes.Add("onclick", "CancelEdit();")

        ' -- Mensagens de erro de preenchimento            
        obrnome.ErrorMessage = Glossary.GetText("required")

    End Sub

    ''' <summary>
    ''' Recupera as informações do Item e popula a tela
    ''' </summary>
    Private Sub RecuperaItem()

        ' Recupera o registro
        Dim atv As Atividade = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(ItemId)

        ' Verifica a existência da atividade
        If atv Is Nothing OrElse atv.Id < 1 Then
            CancelWindow()
        End If

        ' Atribui os valores da Atividade
        txtnome.Text = atv.Nome

        ' Recupera o conteúdo complementar
        Dim vo As DrataVia.WFWorkflow.Modules.Objects.Texto = DrataVia.WFWorkflow.Modules.Domain.Texto.GetInfo(ItemId)

        ' Verifica se o Valor Complementar existe
        If Not vo Is Nothing AndAlso vo.AtividadeId >= 1 Then
            HTMLContent.Content = vo.Texto
        End If

    End Sub

    ''' <summary>
    ''' Atualiza a atividade na base de dados e fecha a tela de edição caso não tenha erros.
    ''' </summary>
    Protected Sub btnok_Click(sender As Object, e As EventArgs) Handles btnok.Click

        ' The step is read again from the store, so only Nome changes and its other fields keep
        ' their stored values.
        Dim vo As Atividade = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(ItemId)


        ' Verifica a existência da atividade
        If vo Is Nothing OrElse vo.Id < 1 Then
            CancelWindow()
        End If

        ' Atribui os valores da atividade
        vo.Nome = txtnome.Text

        ' Atualiza a atividade
        Try
            DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.Update(vo)
        Catch ex As Exception
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & String.Format(Glossary.GetText("errupdatem"), MngGlossary.GetText("message")) & "');", True)
            ' Leaving here means the text is never saved when the step update fails.
            Exit Sub
        End Try

        ' Recupera o Valor complementar
        Dim pc As DrataVia.WFWorkflow.Modules.Objects.Texto = DrataVia.WFWorkflow.Modules.Domain.Texto.GetInfo(ItemId)
        Dim created As Boolean = False

        ' Cria o Valor complementar caso não tenha
        If pc Is Nothing OrElse pc.AtividadeId < 1 Then
            ' A text record with AtividadeId below 1 counts as absent and is replaced by a new
            ' object that gets created.
            created = True
            pc = New DrataVia.WFWorkflow.Modules.Objects.Texto
        End If

        ' atribui os valores
        pc.AtividadeId = ItemId


        pc.Texto = HTMLContent.Content

        ' Grava
        If created Then
            ' Create
            If DrataVia.WFWorkflow.Modules.Domain.Texto.Create(pc) > 0 Then
                ' Create returning 0 or less falls through to the shared error alert below.
                CloseAndRefresh()
                Exit Sub
            End If
        Else
            ' Update
            Try
                ' An exception here also falls through to the shared error alert below.
                DrataVia.WFWorkflow.Modules.Domain.Texto.Update(pc)
                CloseAndRefresh()
                Exit Sub
            Catch ex As Exception

            End Try
        End If

        ' se chegou até aqui, teve falha
        Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & String.Format(Glossary.GetText("errupdatem"), MngGlossary.GetText("message")) & "');", True)

    End Sub

End Class
End Namespace
