' Shows a start link for one configured workflow process, with its name and description, and calls
' the client-side CreateItem function with the encrypted process id and popup configuration id.
' The module's settings (process, popup alias, autostart, redirect page) are declared as metadata
' and read back through GetMetaValue. Page_Load resolves the process only on the first load or
' when the request needs a refresh, and caches the id in view state. It hides the module when
' there is no process, no signed-in user or no permission to start the process. InicializaScripts
' declares the redirect function whose name is later handed to LorvavexLoader.
Imports DrataVia.ValdaRex.ValueObjects.Modules
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Services.Configuration.AreaDeTrabalho
Public Class InicioProcesso
    Inherits ModuleFactory


    Public Overrides ReadOnly Property ModuleGUID As String
        Get
            Return "55E7B439-901F-4c1b-B0EB-2D7DC502CC4C"
        End Get
    End Property
    Public Overrides ReadOnly Property ModuleName As String
        Get
            Return "wfiniproc"
        End Get
    End Property
    Public Overrides ReadOnly Property HideMetadataEditor As Boolean
        Get
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Id of the popup configuration chosen in the "popupalias" setting. CInt throws if the stored
    ''' value is not numeric.
    ''' </summary>
    Private ReadOnly Property PopUpConfigId As Integer
        Get

            Return CInt(GetMetaValue("popupalias"))

        End Get
    End Property
    ''' <summary>
    ''' Builds the editor settings: a dropdown of processes for the current page's area, a dropdown
    ''' of popup configurations keyed by ConfigId, an autostart checkbox, and a numeric redirect
    ''' page id where 0 means no redirect.
    ''' </summary>
    Public Overrides ReadOnly Property MetadataCollection() As System.Collections.Generic.List(Of DrataVia.ValdaRex.ValueObjects.Modules.Metadata)
        Get
            Dim ls As New List(Of Metadata)
            Dim meta As New Metadata
            meta.DefaultValue = 0
            meta.InputType = Metadata.InputTypes.ddl
            meta.PropertyName = "process"
            meta.PropertyTitle = "process"
            meta.Validation = ""
            meta.ListItems = New Generic.List(Of ListItem)
            For Each p As Objects.Processo In Processo.List(ValdaRex.Management.Settings.Request.CurrentPage.Area.Id, True)
                meta.ListItems.Add(New ListItem(p.Nome, p.Id))
            Next
            ls.Add(meta)
            meta = New Metadata
            meta.DefaultValue = "1"
            meta.InputType = Metadata.InputTypes.ddl
            meta.PropertyName = "popupalias"
            meta.PropertyTitle = "popupalias"
            meta.Validation = ""
            meta.ListItems = New Generic.List(Of ListItem)
            For Each p As Objects.AreadeTrabalho.ItemPageConfig In PopUpConfig.List
                meta.ListItems.Add(New ListItem(p.ConfigAlias, p.ConfigId.ToString))
            Next
            ls.Add(meta)
            AddMetaData(ls, Metadata.InputTypes.checkbox, "autostart", "autostart", False)
            AddMetaData(ls, Metadata.InputTypes.Numeric, "redirecturl", "redirecturl", 0)
            Return ls
        End Get
    End Property
    ''' <summary>
    ''' Kept in view state so postbacks skip the lookup. A missing entry reads as 0, which means
    ''' "not yet resolved".
    ''' </summary>
    Private Property CurrentProcess As Integer
        Get
            If ViewState.Item("CurrentProcess") Is Nothing Then
                Return 0
            Else
                Return CInt(ViewState.Item("CurrentProcess"))
            End If
        End Get
        Set(value As Integer)
            ViewState.Add("CurrentProcess", value)
        End Set
    End Property
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        InicializaScripts()
        ' Or, not OrElse, so NeedsRefresh is always evaluated. Either a missing cached id or a
        ' refresh request reloads the setting.
        If CurrentProcess = 0 Or ValdaRex.Management.Settings.Request.NeedsRefresh Then
            CurrentProcess = CInt(GetMetaValue("process"))
            ' An id below 1 means no process was chosen. Editors see the missing-process text;
            ' visitors see nothing. The stored 0 makes the next load try again.
            If CurrentProcess < 1 Then
                If ValdaRex.Management.Settings.Request.IsEditMode Then
                    phdescricao.Controls.Add(New LiteralControl(MngGlossary.GetText("missingprocess")))
                Else
                    HideMe()
                End If
                Exit Sub
            End If
            If ValdaRex.Management.Settings.CurrentUser Is Nothing OrElse ValdaRex.Management.Settings.CurrentUser.Id < 1 Then
                HideMe()
                Exit Sub
            End If
            Dim ei As Objects.Processo = Processo.GetInfo(CurrentProcess)
            If ei Is Nothing OrElse ei.Id < 1 Then
                If ValdaRex.Management.Settings.Request.IsEditMode Then
                    phdescricao.Controls.Add(New LiteralControl(MngGlossary.GetText("missingprocess")))
                Else
                    HideMe()
                End If
                Exit Sub
            End If
            ' In edit mode only the name is shown, so the permission check and script wiring below
            ' are skipped.
            If ValdaRex.Management.Settings.Request.IsEditMode Then
                lblnome.Text = ei.Nome
                Exit Sub
            End If
            ' Permission is checked against the user from UserInfoManager, not the
            ' Settings.CurrentUser tested earlier.
            If AccessManagement.AdvancedManagement.UserInfoManager.CurrentUser Is Nothing OrElse Processo.PodeIniciar(AccessManagement.AdvancedManagement.UserInfoManager.CurrentUser.Id, ei.Id) = False Then
                HideMe()
                Exit Sub
            End If
            Dim pc As Objects.AreadeTrabalho.ItemPageConfig = PopUpConfig.GetInfo(PopUpConfigId)
            lblnome.Text = ei.Nome
            lnkprocesso.Text = MngGlossary.GetText("clickstart")
            ' Both ids go through EncNumber before being placed in the javascript link.
            lnkprocesso.NavigateUrl = String.Format("javascript:CreateItem('{0}','{1}');", Library.Encryption.EncNumber(ei.Id), Library.Encryption.EncNumber(pc.ConfigId))
            phdescricao.Controls.Add(New LiteralControl(ei.Descricao))

            If CBool(GetMetaValue("autostart")) Then
                ' Makes the same CreateItem call 500 ms after the page loads. The doubled braces
                ' produce literal braces in String.Format.
                Page.ClientScript.RegisterStartupScript(GetType(String), "AUTOSTART", String.Format("window.setTimeout(function(){{CreateItem('{0}','{1}');}},500);", Library.Encryption.EncNumber(ei.Id), Library.Encryption.EncNumber(pc.ConfigId)), True)

            End If
            ' The loader receives the popup alias. When a redirect page is set, it is also given
            ' the name RedirectItem plus this control's ID, matching the function registered in
            ' InicializaScripts.
            LorvavexLoader.SetConfig(pc.ConfigAlias)
            If CInt(GetMetaValue("redirecturl")) <> 0 Then
                LorvavexLoader.AddDependentRefresh("RedirectItem" & ID)
                LorvavexLoader.SetRedirectPageId(CInt(GetMetaValue("redirecturl")))
            End If
        ElseIf Not ValdaRex.Management.Settings.Request.IsEditMode Then
            ' The description is added at run time and is not kept by view state, so it is
            ' added again on each postback.
            Dim ei As Objects.Processo = Processo.GetInfo(CurrentProcess)
            If ei IsNot Nothing AndAlso ei.Id > 0 Then
                phdescricao.Controls.Add(New LiteralControl(ei.Descricao))
            End If
        End If
    End Sub
    ''' <summary>
    ''' For a nonzero redirect page, declares a JavaScript function RedirectItem{ID} that sets
    ''' window.location to that page's URL. The script key includes the control ID, so each instance
    ''' registers its own function once.
    ''' </summary>
    Private Sub InicializaScripts()
        'Se há url configurada criamos a rotina que redireciona
        'A rotina de redirecionamento estará sendo disparada pelo DependencyRefresh
        'Não precisamos... somente declarar a função em JS
        If CInt(GetMetaValue("redirecturl")) <> 0 Then
            Dim sbBuff As New Text.StringBuilder
            sbBuff.AppendFormat("function RedirectItem{0}(sender, eventArgs)", ID)
            sbBuff.AppendLine("{")
            sbBuff.AppendFormat("    window.location= '{0}';", ValdaRex.Management.PortalPage.GetURL(CInt(GetMetaValue("redirecturl"))))
            sbBuff.AppendLine()
            sbBuff.AppendLine("}")

            Page.ClientScript.RegisterClientScriptBlock(Page.GetType(), String.Format("INICIOPROCESSO{0}", ID), sbBuff.ToString, True)
        End If
    End Sub
End Class
