' Lets an administrator view and edit process record 1, its step 1 and the work-hour times tied to
' step 1. On first load, RecuperaPadrao fills the text boxes from the stored records and
' TrataRegionalization sets label, validator and button text from glossary lookups. On OK,
' btnok_Click re-reads each record and creates it when the lookup returns Nothing or Id 0, or
' updates it otherwise, in the order process, step, workdays. It stops at the first failure with a
' browser alert, and because each save is a separate call, earlier saves stay in place.
Imports DrataVia.ValdaRex.Management
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.Globalization


Public Class ProcessoPadrao
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The access check runs on every request, postbacks included, before any record is read or
        ' written.
        DrataVia.ValdaRex.PortalCore.Security.User.CheckAdminItemAccess("/WFAdmin/WFWorkflow/ProcessoPadrao.aspx")
        ' Filling the boxes only on first load keeps the values the user typed from being replaced
        ' by stored ones before btnok_Click reads them on postback.
        If Not IsPostBack Then
            RecuperaPadrao()
            TrataRegionalization()
        End If

        Me.Page.Title = Services.MngGlossary.GetText("defaultprocess")
    End Sub

    Private Sub RecuperaPadrao()
        ' A Nothing result and an Id of 0 are both treated as "no record", leaving every control
        ' at its markup default.
        Dim proc As Objects.Processo = Services.Processo.GetInfo(1)

        If proc IsNot Nothing AndAlso proc.Id <> 0 Then
            With proc
                txtarquivamento.Text = CStr(CInt(.Arquivamento))
                txttituloitem.Text = .TituloItem
                chkskipdup.Checked = .SkipDuplicate
            End With

            'recupera etapa
            Dim etapa As EtapaProcesso = Services.Processo.Configuration.Etapa.GetInfo(1)

            ' Workdays are shown only when step 1 exists, even though the workdays lookup itself
            ' is keyed directly on step id 1.
            If etapa IsNot Nothing AndAlso etapa.Id <> 0 Then

                'recupera workdays
                Dim workdaysInfo As Objects.Workdays = Services.Configuration.WorkDays.GetInfoByEtapa(1)

                ' Unlike the save path, this check does not test Id, so a record with Id 0 still
                ' fills the time boxes.
                If workdaysInfo IsNot Nothing Then
                    With workdaysInfo
                        txtsegsexini.Text = .SegSexIni
                        txtsegsexfim.Text = .SegSexFim
                        txtsabadoini.Text = .SabadoIni
                        txtsabadofim.Text = .SabadoFim
                        txtdomingoini.Text = .DomingoIni
                        txtdomingofim.Text = .DomingoFim
                    End With
                End If
            End If
        End If
    End Sub

    Private Sub TrataRegionalization()
        lblarquivamento.Text = Services.MngGlossary.GetText("archivegap")
        lblsegsex.Text = Services.MngGlossary.GetText("segsex")
        lblsabado.Text = Services.MngGlossary.GetText("saturn")
        lbldomingo.Text = Services.MngGlossary.GetText("sunday")

        lbla1.Text = Services.MngGlossary.GetText("msgto")
        lbla2.Text = Services.MngGlossary.GetText("msgto")
        lbla3.Text = Services.MngGlossary.GetText("msgto")

        chkskipdup.Text = Services.MngGlossary.GetText("skipduplicate")

        ' Text comes from two sources: MngGlossary.GetText(key) and Glossary.GetText(key,
        ' Nothing); the button and the number and title texts use the latter.
        lbltituloitem.Text = Glossary.GetText("title", Nothing)

        vlarquivamento.Text = Glossary.GetText("errnumber", Nothing)

        vlsegsexini.Text = Services.MngGlossary.GetText("errtime")
        vlsegsexfim.Text = Services.MngGlossary.GetText("errtime")
        vlsabadoini.Text = Services.MngGlossary.GetText("errtime")
        vlsabadofim.Text = Services.MngGlossary.GetText("errtime")
        vldomingoini.Text = Services.MngGlossary.GetText("errtime")
        vldomingofim.Text = Services.MngGlossary.GetText("errtime")


        btnok.Text = Glossary.GetText("ok", Nothing)
    End Sub

    Protected Sub btnok_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnok.Click
        ' True means the process record already exists and is updated; False means it is created.
        Dim checkupd As Boolean = True
        Dim proc As Objects.Processo = Services.Processo.GetInfo(1)

        'check if there is no default values
        If proc Is Nothing OrElse proc.Id = 0 Then
            checkupd = False

            ' These fields are set only when the record is new; an existing record keeps its name,
            ' area, start step and flags.
            proc = New DrataVia.WFWorkflow.Objects.Processo()

            With proc
                .Criacao = Now
                .UsuCriador = Settings.CurrentUser.Id
                .Nome = "Default Values"
                .Descricao = "Default Values"
                .AreaId = 1
                .Ativo = False
                .Edicao = False
                .EtaInicial = 1
                .UseCounter = False
                .SkipDuplicate = chkskipdup.Checked
            End With
        End If

        ' The fields below are applied to both new and existing records.
        With proc
            .Alteracao = Now
            .SkipDuplicate = chkskipdup.Checked

            If txtarquivamento.Text <> "" Then
                ' Empty text stores 0. Any other text must convert to Short; text that does not, for
                ' example "40000", which overflows, saves nothing and shows the number error.
                Try
                    .Arquivamento = CShort(txtarquivamento.Text)
                Catch ex As Exception
                    ' Exit Sub here runs before any save call, so a bad archive value writes
                    ' nothing at all.
                    Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", "alert('" + Glossary.GetText("errnumber", Nothing) + "');", True)
                    Exit Sub
                End Try
            Else
                .Arquivamento = 0
            End If

            .TituloItem = txttituloitem.Text

            .UsuAlterador = Settings.CurrentUser.Id
            ' Gestores is replaced, not appended, with the current user alone; a user id of 7
            ' gives "u7;".
            .Gestores = String.Format("u{0};", Settings.CurrentUser.Id)
        End With

        ' Update reports failure by throwing, while Create reports it through its return value,
        ' where anything other than 1 counts as failure.
        If checkupd Then
            Try
                Services.Processo.Update(proc)
            Catch ex As Exception
                Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", "alert('" + String.Format(Glossary.GetText("errupdatem", Nothing), Services.MngGlossary.GetText("defaultprocess")) + "');", True)
                Exit Sub
            End Try
        Else
            If Not (Services.Processo.Create(proc) = 1) Then
                Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", "alert('" + String.Format(Glossary.GetText("errupdatem", Nothing), Services.MngGlossary.GetText("defaultprocess")) + "');", True)
                Exit Sub
            End If

        End If

        'check default etapa
        Dim etapa As EtapaProcesso = Services.Processo.Configuration.Etapa.GetInfo(1)

        '       If no exists etapa, create
        If etapa Is Nothing OrElse etapa.Id = 0 Then
            ' The step is only created when absent; an existing step 1 is left as it is, and
            ' nothing on the form edits it.
            etapa = New DrataVia.WFWorkflow.Objects.EtapaProcesso()

            With etapa
                .Acesso = ""
                .Atribuicao = False
                .GrpDelegavel = 0
                .Nome = "Default step"
                .PartId = 1
                .PerfilRestricao = 0
                .ProcessoId = 1
                .TipoEtapa = Constantes.TipoEtapa.Normal
                .Gestores = String.Format("u{0};", Settings.CurrentUser.Id)
            End With

            If Not (Services.Processo.Configuration.Etapa.Create(etapa) = 1) Then

                Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", "alert('" + String.Format(Glossary.GetText("errupdatem", Nothing), Services.MngGlossary.GetText("defaultprocess")) + "');", True)
                Exit Sub
            End If

        End If

        ' Default Workdays
        checkupd = True
        ' The flag is reset so that the workdays decision depends only on the workdays lookup, not
        ' on the process result.
        Dim workdaysInfo As Objects.Workdays = Services.Configuration.WorkDays.GetInfoByEtapa(1)

        'check sl and if not exists, create
        If workdaysInfo Is Nothing OrElse workdaysInfo.Id = 0 Then
            checkupd = False
            workdaysInfo = New Objects.Workdays()
            workdaysInfo.EtapaId = 1
            workdaysInfo.ProcessoId = 1
        End If

        With workdaysInfo
            ' The times are copied as raw text; this method does no parsing or range check on
            ' them.
            .SegSexIni = txtsegsexini.Text
            .SegSexFim = txtsegsexfim.Text
            .SabadoIni = txtsabadoini.Text
            .SabadoFim = txtsabadofim.Text
            .DomingoIni = txtdomingoini.Text
            .DomingoFim = txtdomingofim.Text
        End With

        If checkupd Then
            Try
                Services.Configuration.WorkDays.Update(workdaysInfo)
            Catch ex As Exception
                Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error",
                    "alert('" + String.Format(Glossary.GetText("errupdatem", Nothing),
                    Services.MngGlossary.GetText("defaultprocess")) + "');", True)
                Exit Sub
            End Try
        Else

            If Not (Services.Configuration.WorkDays.Create(workdaysInfo) = 1) Then
                Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error",
                    "alert('" + String.Format(Glossary.GetText("errupdatem", Nothing),
                    Services.MngGlossary.GetText("defaultprocess")) + "');", True)
                Exit Sub
            End If
        End If

        ' Reached only when all three saves succeed; the "UpdateOK" key keeps this script separate
        ' from the "Error" ones.
        Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "UpdateOK",
                    "alert('" + String.Format(Glossary.GetText("msgupdateokm", Nothing),
                    Services.MngGlossary.GetText("defaultprocess")) + "');", True)

    End Sub
End Class
