' Web user control that lists, adds, edits, deletes and bulk-downloads the attachments of the
' workflow item shown by the enclosing item form. Item, process, step and page settings all come
' from the nearest parent control of the item-form type, which also keeps the ids of attachments
' added here; only those ids get a delete button. Page_Load localizes the controls once and
' rebinds the grid on every load while the list panel is visible. BindGrid builds columns and
' grouping, then loads rows through CarregaListaAnexos, PegaAnexosAtivos and ValidaArquivos, and
' ItemDataBound wires each row's links and buttons. The OK button edits an existing attachment
' when CurrentId in view state is nonzero, and uploads a new file when it is zero.
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Xml
Imports Telerik.Web.UI
Imports DrataVia.AccessManagement
Imports DrataVia.Library
Imports DrataVia.Library.Settings
Imports DrataVia.Monitoring
Imports DrataVia.ServerControls
Imports DrataVia.ValdaRex.PortalCore
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Services.Extensions
Imports DrataVia.WFWorkflow.Services.UI

Public Class Anexos1
    Inherits LorvavexComponentFactory

#Region "Controls"
    Protected WithEvents pnlAnexos As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents lnkArquivos As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnDownload As Global.System.Web.UI.WebControls.Button
    Protected WithEvents grdanexos As Global.Telerik.Web.UI.RadGrid
    Protected WithEvents pnlFileUpload As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents lbldescricao As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtdescricao As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblarquivo As Global.System.Web.UI.WebControls.Label
    Protected WithEvents uplArquivo As Global.System.Web.UI.WebControls.FileUpload
    Protected WithEvents lblacesso As Global.System.Web.UI.WebControls.Label
    Protected WithEvents listaacesso As Global.DrataVia.ServerControls.AccessList
    Protected WithEvents btnok As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btncancel As Global.System.Web.UI.WebControls.Button
#End Region

#Region "Variables"
    ''' <summary>
    ''' Parent item form, found once by walking up the control tree and then reused by every
    ''' delegating property below.
    ''' </summary>
    Private _ParentForm As LorvavexItem
    ''' <summary>
    ''' Allowed file extensions of the current step, built lazily; Nothing means not computed yet
    ''' for this request.
    ''' </summary>
    Private _extensoes As List(Of String) = Nothing
    ''' <summary>
    ''' Physical item folder, resolved on first use by ValidateAttachment and reused for the
    ''' remaining rows.
    ''' </summary>
    Private _ItemFolder As String = Nothing
    ''' <summary>
    ''' Module record looked up by a fixed GUID, cached so each activity check needs no new lookup.
    ''' </summary>
    Private _ExcelModule As Modulo = Nothing

#End Region

#Region "Custom Properties"

    ''' <summary>
    ''' True when some ancestor control is of the item-form type, using the same lookup that
    ''' ParentForm caches.
    ''' </summary>
    Private ReadOnly Property IsParentOK() As Boolean
        Get
            If Library.Objects.GetParentObjectByType(Me, GetType(LorvavexItem)) Is Nothing Then
                Return False
            End If
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Every property that reads ParentForm dereferences it directly, so the control must be placed
    ''' inside an item form.
    ''' </summary>
    Private ReadOnly Property ParentForm As LorvavexItem
        Get
            If _ParentForm Is Nothing Then
                _ParentForm = CType(Library.Objects.GetParentObjectByType(Me, GetType(LorvavexItem)), LorvavexItem)
            End If
            Return _ParentForm
        End Get
    End Property

    ''' <summary>
    ''' Ids of attachments whose earlier versions are expanded in the grid. The getter returns a new
    ''' empty list when nothing is stored, so changes to it persist only if written back through the
    ''' setter.
    ''' </summary>
    Private Property DetailedItems() As List(Of Integer)
        Get
            If ViewState("detailedItems") Is Nothing Then
                Return New List(Of Integer)
            Else
                Return CType(ViewState("detailedItems"), List(Of Integer))
            End If
        End Get
        Set(value As List(Of Integer))
            ViewState.Add("detailedItems", value)
        End Set
    End Property

    ''' <summary>
    ''' Id of the attachment loaded for editing. LoadItem sets it, 0 means the OK button adds a new
    ''' file, and btnok_Click resets it after each save.
    ''' </summary>
    Private Property CurrentId() As Integer
        Get
            If ViewState("CurrentId") Is Nothing Then
                Return 0
            Else
                Return CType(ViewState("CurrentId"), Integer)
            End If
        End Get
        Set(value As Integer)
            ViewState.Add("CurrentId", value)
        End Set
    End Property

    ''' <summary>
    ''' Ids of attachments created through this control, held on the parent form. ItemDataBound
    ''' shows a delete button only for these ids.
    ''' </summary>
    Private Property AnexosInseridos() As List(Of Integer)
        Get
            Return ParentForm.AnexosInseridos
        End Get
        Set(value As List(Of Integer))
            ParentForm.AnexosInseridos = value
        End Set
    End Property

    Private ReadOnly Property CurrentItem() As IWItemProcesso
        Get
            Return ParentForm.CurrentItem
        End Get
    End Property

    Private ReadOnly Property [ReadOnly]() As Boolean
        Get
            Return ParentForm.ReadOnly
        End Get
    End Property

    Private ReadOnly Property CurrentProcess() As Objects.Processo
        Get
            Return ParentForm.CurrentProcess
        End Get
    End Property

    Private ReadOnly Property SubProcessId() As Integer
        Get
            Return ParentForm.SubProcessId
        End Get
    End Property

    Private ReadOnly Property PopUpConfig() As AreadeTrabalho.ItemPageConfig
        Get
            Return ParentForm.PopUpConfig
        End Get
    End Property

    Public ReadOnly Property ItemParams() As Execucao.ItemParametro
        Get
            Return ParentForm.ItemParams
        End Get
    End Property

    ''' <summary>
    ''' Turns the step's pattern string into suffixes for EndsWith. For example "*.pdf;*.doc" loses
    ''' its asterisks to become ".pdf;.doc" and splits into [".pdf", ".doc"], with empty pieces
    ''' dropped. No step or an empty string gives an empty list, which PegaAnexosAtivos treats as no
    ''' filter.
    ''' </summary>
    Private ReadOnly Property Extensoes As List(Of String)
        Get
            If _extensoes Is Nothing Then
                _extensoes = New List(Of String)
                If ParentForm.CurrentStep IsNot Nothing AndAlso ParentForm.CurrentStep.Extensoes <> String.Empty Then
                    _extensoes.AddRange(ParentForm.CurrentStep.Extensoes.Replace("*", String.Empty).Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries))
                End If
            End If
            Return _extensoes
        End Get
    End Property

    ''' <summary>
    ''' Setting that defaults to False. When it is on, TrataRegionalization hides the bulk download
    ''' button and the selection column.
    ''' </summary>
    Private ReadOnly Property RemoveMultipleDownload As Boolean
        Get
            Return GetSetting(Of Boolean)("Lorvavex.Attachment.RemoveMultipleDownload", False)
        End Get
    End Property

#End Region

#Region "Page Load"

    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        ' An empty OK button text marks the first load. TrataRegionalization fills it, and
        ' Button.Text persists in view state, so localization runs only once.
        If btnok.Text = "" Then
            TrataRegionalization()

            ' In read-only mode the add-file link is hidden.
            If Me.ReadOnly Then
                lnkArquivos.Visible = False
            End If

        End If
        ' The grid is rebound on every load while the list is showing, so postbacks from paging or
        ' commands see current data and scripts.
        If pnlAnexos.Visible = True Then
            BindGrid()
            InsertExtentions()
        End If
    End Sub

    ''' <summary>
    ''' Fills all captions from the two glossaries, initializes the access list and sets grid column
    ''' headers by unique name, so each named column must exist in the grid markup.
    ''' </summary>
    Private Sub TrataRegionalization()
        lnkArquivos.Text = Globalization.Glossary.GetText("file", Nothing)
        lnkArquivos.CssClass = "btnArquivosOff"
        lbldescricao.Text = ""
        lblarquivo.Text = Globalization.Glossary.GetText("file", Nothing)
        btnok.Text = Globalization.Glossary.GetText("ok", Nothing)
        btncancel.Text = Globalization.Glossary.GetText("cancel", Nothing)
        lblacesso.Text = MngGlossary.GetText("accessctrl")

        listaacesso.Initialize()

        ' Action and icon columns get blank headers.
        grdanexos.Columns.FindByUniqueName("EDITITEM").HeaderText = ""
        grdanexos.Columns.FindByUniqueName("DELETEITEM").HeaderText = ""
        grdanexos.Columns.FindByUniqueName("ITEMICON").HeaderText = ""
        grdanexos.Columns.FindByUniqueName("NOME").HeaderText = MngGlossary.GetText("name")
        grdanexos.Columns.FindByUniqueName("DESCRICAO").HeaderText = Globalization.Glossary.GetText("description", Nothing)
        grdanexos.Columns.FindByUniqueName("GERADOR").HeaderText = MngGlossary.GetText("author")
        grdanexos.Columns.FindByUniqueName("GERACAO").HeaderText = Globalization.Glossary.GetText("msgdate", Nothing)
        grdanexos.Columns.FindByUniqueName("SUBPROCESSTITLE").HeaderText = MngGlossary.GetText("attgroup")
        ' Hidden by default; BindGrid shows it when rows belong to subprocesses and grouping is
        ' off.
        grdanexos.Columns.FindByUniqueName("SUBPROCESSTITLE").Visible = False

        grdanexos.Columns.FindByUniqueName("ITEMHISTORY").HeaderText = Globalization.Glossary.GetText("history", Nothing)
        ' Hidden by default; PegaAnexosAtivos shows it when attachment history is enabled.
        grdanexos.Columns.FindByUniqueName("ITEMHISTORY").Visible = False

        grdanexos.Columns.FindByUniqueName("ITEMTYPE").Visible = False

        grdanexos.MasterTableView.NoMasterRecordsText = MngGlossary.GetText("norecords")
        grdanexos.PagerStyle.PagerTextFormat = MngGlossary.GetText("pagertext")
        grdanexos.SortingSettings.SortToolTip = MngGlossary.GetText("clicksort")

        btnDownload.Text = MngGlossary.GetText("dwlallatt")

        ' When bulk download is off, the checkbox column used to select rows is hidden too.
        If RemoveMultipleDownload Then
            btnDownload.Visible = False
            grdanexos.Columns.FindByUniqueName("ATTSELECTION").Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Registers each extension column's client script under its column key.
    ''' RegisterClientScriptBlock emits a given type/key pair only once per page, so repeated calls
    ''' do not duplicate it.
    ''' </summary>
    Private Sub InsertExtentions()

        If Extentions.GetAttachmentColumns IsNot Nothing Then

            For Each item As AttachmentColumn In Extentions.GetAttachmentColumns
                Dim script = item.PageScript

                If Not String.IsNullOrWhiteSpace(script) Then
                    Page.ClientScript.RegisterClientScriptBlock(GetType(String), item.ColumnKey, script, True)
                End If
            Next
        End If

    End Sub

#End Region

#Region "Upload and Download"

    Private Sub lnkArquivos_Click(sender As Object, e As System.EventArgs) Handles lnkArquivos.Click
        ShowFile()
    End Sub

    ''' <summary>
    ''' Switches to the upload panel with an empty description so a new upload does not carry over
    ''' text from an earlier edit.
    ''' </summary>
    Private Sub ShowFile()
        txtdescricao.Text = ""
        lbldescricao.Text = Globalization.Glossary.GetText("description", Nothing)
        pnlAnexos.Visible = False
        pnlFileUpload.Visible = True
        lnkArquivos.CssClass = "btnArquivosOn"
    End Sub

#End Region

#Region "Control LoadDown"

    ''' <summary>
    ''' BindGrid ends by showing the list panel and hiding the upload panel, which is what cancels
    ''' the form.
    ''' </summary>
    Private Sub btncancel_Click(sender As System.Object, e As System.EventArgs) Handles btncancel.Click
        BindGrid()
        lnkArquivos.CssClass = "btnArquivosOff"
    End Sub

    Private Sub btnok_Click(sender As System.Object, e As System.EventArgs) Handles btnok.Click
        ' A file is required only when adding, so CurrentId 0 with no chosen file raises an alert
        ' and stops. Editing (CurrentId set) needs no new file.
        If pnlFileUpload.Visible And Me.CurrentId = 0 And uplArquivo.FileName = "" Then
            SetModuleStartupScript("Error", String.Format("alert('{0}');", MngGlossary.GetText("errfilemissing")))
            Exit Sub
        End If

        If Me.CurrentId <> 0 Then
            UpdateItem()
        Else
            AddFile()
        End If

        lnkArquivos.CssClass = "btnArquivosOff"
        ' Cleared so the next OK click is treated as an add unless LoadItem runs again.
        Me.CurrentId = 0
        btnDownload.Visible = Not RemoveMultipleDownload
    End Sub

    ''' <summary>
    ''' Changes only metadata: the record is fetched with the item's finished flag, then gets the
    ''' new description, the current time as inclusion date and the chosen access list, while the
    ''' stored file is left alone. On failure an alert is queued and the grid is not rebound.
    ''' </summary>
    Private Sub UpdateItem()
        Dim Obj As AnexoItem = CType(Services.ItemWorkflow.Anexo.GetInfo(CurrentId, Me.CurrentItem.Finalizado), AnexoItem)
        Obj.Descricao = txtdescricao.Text
        Obj.Inclusao = Now
        Obj.ListaAcesso = listaacesso.SelectedValues
        Try
            Services.ItemWorkflow.Anexo.Update(Obj)
            BindGrid()
        Catch ex As Exception
            SetModuleStartupScript("Error", "alert('" & String.Format(Globalization.Glossary.GetText("errupdatem", Nothing), MngGlossary.GetText("attachment")) & "');")
        End Try
    End Sub

    Private Sub AddFile()
        ' The path is concatenated directly with the file name below, so it must end with a
        ' directory separator; the folder is created first in case this is the item's first file.
        Dim path As String = Services.ItemWorkflow.GetItemPath(Me.CurrentItem.Item, True)
        Library.Folders.Create(path, Nothing)

        'verifica se já existe arquivo com este nomes, se houver apaga.
        Dim arquivo As String = path & uplArquivo.FileName
        Library.Files.DeleteFile(arquivo, Nothing)

        uplArquivo.SaveAs(path & uplArquivo.FileName)

        Dim Anexo As New AnexoItem
        Dim SubProcId As Integer = 0
        Dim EtapaId As Integer = 0
        ' Subprocess and step ids stay 0 when the page has no step parameters.
        If ItemParams IsNot Nothing AndAlso ItemParams.EtapaItem IsNot Nothing Then
            SubProcId = ItemParams.EtapaItem.SubProcessId
            EtapaId = ItemParams.EtapaItem.EtapaId
        End If
        With Anexo
            ' The alias is the current time as 14 digits, from year down to seconds.
            .AliasAtiv = Now.ToString("yyyyMMddHHmmss")
            .AtividadeId = 0
            .Ativo = True
            .Content = ""
            .Descricao = txtdescricao.Text
            .Inclusao = Now
            .Item = CurrentItem.Item
            .ListaAcesso = listaacesso.SelectedValues
            .SubProcessId = SubProcId
            .Modulo = ""

            ' The display name drops the last extension and turns underscores into spaces. For
            ' example "my_report.v2.pdf" becomes "my report.v2"; a name with no dot keeps its full
            ' length.
            Dim index As Integer = uplArquivo.FileName.LastIndexOf(".")
            If index < 0 Then
                index = uplArquivo.FileName.Length()
            End If

            .Nome = uplArquivo.FileName.Substring(0, index).Replace("_", " ")
            .NomeArquivo = uplArquivo.FileName
            .ProcessoId = CurrentProcess.Id
            .TipoAnexo = Objects.Constantes.TipoAnexo.Arquivo
            .UserId = ValdaRex.Management.Settings.CurrentUser.Id
            .EtapaId = EtapaId
        End With
        ' Create returns the new record id; any value below 1 is treated as a failure and no id is
        ' recorded.
        Dim cod As Integer = Services.ItemWorkflow.Anexo.Create(Anexo)
        If cod < 1 Then
            SetModuleStartupScript("Error", "alert('" & String.Format(Globalization.Glossary.GetText("errupdatem", Nothing), MngGlossary.GetText("attachment")) & "');")
        Else
            ' The list is read, extended and assigned back through the property so the parent form
            ' holds the new id, which gives this attachment a delete button.
            Dim inseridos As List(Of Integer) = AnexosInseridos
            inseridos.Add(cod)
            AnexosInseridos = inseridos
            BindGrid()
        End If
    End Sub

#End Region

#Region "Grid Load Functions"

    ''' <summary>
    ''' A flat list is used only when no row is expanded and no id was passed. Otherwise the passed
    ''' id is toggled in DetailedItems: DETAILS on 12 adds 12, and CLOSEDETAILS on 12 removes it.
    ''' The list is then expanded with earlier versions before validation.
    ''' </summary>
    Private Function CarregaListaAnexos(ByVal parentId As Integer) As List(Of Listagem.Anexo)
        Dim Colecao As List(Of Listagem.Anexo)
        If parentId < 1 AndAlso DetailedItems.Count = 0 Then
            Colecao = PegaAnexosAtivos()
            Colecao = ValidaArquivos(Colecao)
        Else
            Dim items As List(Of Integer) = DetailedItems
            If items.Contains(parentId) Then
                items.Remove(parentId)
            Else
                items.Add(parentId)
            End If
            DetailedItems = items

            Colecao = MontaListaDetalhada(PegaAnexosAtivos())
            Colecao = ValidaArquivos(Colecao)
        End If

        Return Colecao
    End Function

    ''' <summary>
    ''' Runs ValidateAttachment on each row. It may change rows in place and always returns a row,
    ''' so the count is unchanged.
    ''' </summary>
    Private Function ValidaArquivos(ByVal listaBase As List(Of Listagem.Anexo)) As List(Of Listagem.Anexo)
        Return (From f In listaBase
                Select ValidateAttachment(f)
        ).ToList
    End Function

#Region "Decodes Excel Files if necessary"
    ''' <summary>
    ''' Non-file attachments pass through untouched, and a file row with no clean name is marked
    ''' "!ERROR!", which ItemDataBound treats as having no link. If the file exists, the row is
    ''' returned; rows under an activity folder of the fixed module first get a renamed copy. If the
    ''' file is missing and the activity uses that module, a CSV file is rebuilt from the newest
    ''' earlier data attachment. Every other outcome, including exceptions, ends marked "!ERROR!".
    ''' </summary>
    Private Function ValidateAttachment(ByVal fInfo As Listagem.Anexo) As Listagem.Anexo
        If Not fInfo.TipoAnexo = Constantes.TipoAnexo.Arquivo Then

            Return fInfo
        Else
            If String.IsNullOrWhiteSpace(fInfo.FileNameClean) Then
                fInfo.FileName = "!ERROR!"
                Return fInfo
            Else
                ' Resolved once per control instance and reused for the remaining rows of this
                ' bind.
                If _ItemFolder Is Nothing Then
                    _ItemFolder = Services.ItemWorkflow.GetItemPath(Me.CurrentItem.Item, True)
                End If

                Try
                    ' Stored names use '/' and may hold line breaks, so they are changed to
                    ' backslashes without breaks before the existence check.
                    If IO.File.Exists(Path.Combine(_ItemFolder, fInfo.FileNameClean.Replace("/", "\").Replace(vbNewLine, String.Empty))) Then

                        ' Applies only to names under a folder named after the activity id, such
                        ' as "7/plan.xlsx" for AtividadeId 7, and only when that activity's module
                        ' matches the cached one.
                        If fInfo.FileNameClean.StartsWith(String.Format("{0}/", fInfo.AtividadeId)) AndAlso IsExcelModule(Services.Processo.Configuration.Atividade.GetInfo(fInfo.AtividadeId)) Then
                            Dim xls = (From a In Services.ItemWorkflow.Anexo.List(fInfo.ItemWorkflowId, fInfo.ProcessoId, False, True)
                                       Where a.Id = fInfo.Id
                                       Select a
                            ).FirstOrDefault

                            ' Takes the part after the last '/'; in the example this is
                            ' "plan.xlsx".
                            Dim fileName = fInfo.FileNameClean.Substring(fInfo.FileNameClean.LastIndexOf("/") + 1)
                            ' Adds the record id before the extension, so with id 40 "plan.xlsx"
                            ' becomes "plan_40.xlsx"; a name without a dot would make Substring
                            ' throw, and the catch below handles that.
                            fileName = String.Format("{0}_{1}.{2}", fileName.Substring(0, fileName.LastIndexOf(".")), xls.Id, fileName.Substring(fileName.LastIndexOf(".") + 1).Replace(vbNewLine, String.Empty))
                            xls.NomeArquivo = fileName

                            Services.ItemWorkflow.Anexo.Update(xls)
                            ' The renamed copy is placed in the item folder itself, not in the
                            ' activity subfolder, and the record now points to it.
                            IO.File.Copy(Path.Combine(_ItemFolder, fInfo.FileNameClean), Path.Combine(_ItemFolder, fileName))
                        End If

                        Return fInfo
                    Else
                        ' The file is missing, so recovery is attempted only when the activity's
                        ' module is the cached one.
                        Dim aInfo As Atividade = Services.Processo.Configuration.Atividade.GetInfo(fInfo.AtividadeId)
                        If _ExcelModule Is Nothing Then
                            _ExcelModule = Services.Configuration.Modulo.GetInfo("BA01C413-589D-44D0-BF47-981A85BBC389")
                        End If
                        If aInfo.ModuloGUID = _ExcelModule.Guid OrElse aInfo.ModuloId = _ExcelModule.Id Then
                            Dim anexos = Services.ItemWorkflow.Anexo.List(fInfo.ItemWorkflowId, fInfo.ProcessoId, False, True)

                            ' Picks the newest data attachment of the same activity added no later
                            ' than this file. For example, with data rows at 10:00 and 10:05 and
                            ' the file at 10:03, the 10:00 row is chosen.
                            Dim xls As IWAnexo = (From a In anexos
                                                  Where a.AtividadeId = fInfo.AtividadeId AndAlso a.TipoAnexo = Constantes.TipoAnexo.Dados AndAlso a.Inclusao <= fInfo.Inclusao
                                                  Select a
                            ).OrderByDescending(Function(a) a.Inclusao).FirstOrDefault

                            Dim xlsx As IWAnexo = (From a In anexos
                                                   Where a.Id = fInfo.Id
                                                   Select a
                              ).FirstOrDefault

                            If xls Is Nothing = False Then
                                Dim fileName = fInfo.FileNameClean.Substring(fInfo.FileNameClean.LastIndexOf("/") + 1)
                                ' With record id 40, "plan.xlsx" becomes "plan_40_x.xls"; the file
                                ' written under this name holds the CSV text from GetCSVContent.
                                fileName = String.Format("{0}_{1}_x.xls", fileName.Substring(0, fileName.LastIndexOf(".")), xlsx.Id)
                                xlsx.NomeArquivo = fileName

                                Services.ItemWorkflow.Anexo.Update(xlsx)
                                Library.Files.WriteFile(Path.Combine(_ItemFolder, fileName), GetCSVContent(xls.Content), Nothing, Nothing)
                                ' The row now links to the download handler. The link is built
                                ' from the item's non-physical path (GetItemPath with False) plus
                                ' the new name, with the service's expiry date.
                                fInfo.FileName = ValdaRex.PortalCore.Handlers.DownloadHandler.GetLink(Services.ItemWorkflow.GetItemPath(Me.CurrentItem.Item, False) & fileName, Services.ItemWorkflow.Anexo.GetDownloadExpireDate(), String.Empty)
                                fInfo.FileNameClean = fileName

                                Return fInfo
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' Failures are logged, not raised, and the row then falls through to the error
                    ' marker below.
                    Monitoring.Events.Raise(EventTypes.[Error], "Recover Uploaded Excel", ex.ToString(), EventCodes.Uncategorized, Nothing)
                End Try
                fInfo.FileName = "!ERROR!"

                Return fInfo
            End If
        End If
    End Function

    ''' <summary>
    ''' A match on either the module GUID or the numeric module id counts. The module record is
    ''' fetched on first use and cached in _ExcelModule.
    ''' </summary>
    Private Function IsExcelModule(aInfo As Atividade) As Boolean
        If _ExcelModule Is Nothing Then
            _ExcelModule = Services.Configuration.Modulo.GetInfo("BA01C413-589D-44D0-BF47-981A85BBC389")
        End If

        Return aInfo.ModuloGUID = _ExcelModule.Guid OrElse aInfo.ModuloId = _ExcelModule.Id
    End Function

    ''' <summary>
    ''' Turns XML into CSV. The first child node is taken as the root, each of its children is a row
    ''' and each row child is a field. The header uses the element names of the first row, and every
    ''' cell, including the last, is followed by the separator. For example, with ";" and
    ''' &lt;r&gt;&lt;row&gt;&lt;a&gt;1&lt;/a&gt;&lt;b&gt;x;y&lt;/b&gt;&lt;/row&gt;&lt;/r&gt; the
    ''' output is "a;b;" then "1;x_y;".
    ''' </summary>
    Private Function GetCSVContent(XMLContent As String) As String
        Dim doc = New XmlDocument()
        doc.LoadXml(XMLContent)

        ' A root without rows yields an empty string.
        If doc.ChildNodes.Count = 0 OrElse doc.ChildNodes(0).ChildNodes.Count = 0 Then
            Return String.Empty
        Else
            Dim sb As New StringBuilder
            ' The separator comes from settings (default ";"); any separator inside names or
            ' values is replaced with "_" so cells never split.
            Dim separador As String = Library.Settings.GetSetting(Of String)("Lorvavex.CsvSeparator", ";")

            For Each row As XmlNode In doc.ChildNodes(0).ChildNodes(0).ChildNodes
                sb.AppendFormat("{0}{1}", row.Name.Replace(separador, "_"), separador)
            Next
            sb.AppendLine()

            For Each row As XmlNode In doc.ChildNodes(0).ChildNodes
                For Each field As XmlNode In row.ChildNodes

                    sb.AppendFormat("{0}{1}", field.InnerText.Replace(separador, "_"), separador)

                Next
                sb.AppendLine()
            Next

            Return sb.ToString
        End If
    End Function

#End Region

    ''' <summary>
    ''' Keeps the order of active rows and inserts each expanded row's earlier versions right after
    ''' it. For example, [A(5), B(8)] with DetailedItems [5], where A has two earlier versions,
    ''' gives A, A's two earlier versions, then B.
    ''' </summary>
    Private Function MontaListaDetalhada(ByVal anexosAtivos As List(Of Listagem.Anexo)) As List(Of Listagem.Anexo)
        Dim R As List(Of Listagem.Anexo) = New List(Of Listagem.Anexo)
        For i As Integer = 0 To anexosAtivos.Count - 1
            R.Add(anexosAtivos(i))
            If DetailedItems.Contains(anexosAtivos(i).Id) Then
                For j As Integer = 0 To anexosAtivos(i).Anteriores.Count - 1
                    R.Add(anexosAtivos(i).Anteriores(j))
                Next
            End If
        Next
        Return R
    End Function

    ''' <summary>
    ''' Loads the item's attachments for the current user, then orders them, drops data attachments
    ''' when configured, limits them to the user's subprocesses when isolation applies, and filters
    ''' by the step's extensions.
    ''' </summary>
    Private Function PegaAnexosAtivos() As List(Of Listagem.Anexo)

        Dim anexosAtivos As List(Of Listagem.Anexo)
        Dim Finalizado As Boolean = False

        ' An item with an end date counts as finished, and this flag is passed to the list
        ' service.
        If CurrentItem.Item.DataFim.HasValue Then
            Finalizado = True
        End If

        ' When the item shares attachments (CompartilharAnexos is not empty), procId stays -1;
        ' otherwise it is the current process id.
        Dim procId As Integer = -1
        If String.IsNullOrEmpty(CurrentItem.CompartilharAnexos) Then
            procId = CurrentProcess.Id
        End If

        ' The two calls differ only in their last argument. With history on, the history column is
        ' also shown.
        If ShowAttachmentHistory() Then

            grdanexos.Columns.FindByUniqueName("ITEMHISTORY").Visible = True
            anexosAtivos = Services.ItemWorkflow.Anexo.List(CurrentItem.Item.Id, Finalizado, ValdaRex.Management.Settings.CurrentUser.Id, procId, False).ToList()
        Else
            anexosAtivos = Services.ItemWorkflow.Anexo.List(CurrentItem.Item.Id, Finalizado, ValdaRex.Management.Settings.CurrentUser.Id, procId, True).ToList()
        End If

        ' For DESCR, the direction flag flips only the description key, with ties broken by file
        ' name, date and id. For DATE, descending flips both date and id. Any other value keeps
        ' the service's order.
        If PopUpConfig.AttachmentOrderField = "DESCR" Then

            If PopUpConfig.AttachmentOrderAscending Then

                anexosAtivos = anexosAtivos.Select(Function(r) r).OrderBy(Function(r) r.Descricao).ThenBy(Function(r) r.FileNameClean).ThenBy(Function(r) r.Inclusao).ThenBy(Function(r) r.Id).ToList()
            Else

                anexosAtivos = anexosAtivos.Select(Function(r) r).OrderByDescending(Function(r) r.Descricao).ThenBy(Function(r) r.FileNameClean).ThenBy(Function(r) r.Inclusao).ThenBy(Function(r) r.Id).ToList()
            End If
        ElseIf PopUpConfig.AttachmentOrderField = "DATE" Then
            If PopUpConfig.AttachmentOrderAscending Then

                anexosAtivos = anexosAtivos.Select(Function(r) r).OrderBy(Function(r) r.Inclusao).ThenBy(Function(r) r.Id).ThenBy(Function(r) r.Descricao).ThenBy(Function(r) r.FileNameClean).ToList()
            Else

                anexosAtivos = anexosAtivos.Select(Function(r) r).OrderByDescending(Function(r) r.Inclusao).ThenByDescending(Function(r) r.Id).ThenBy(Function(r) r.Descricao).ThenBy(Function(r) r.FileNameClean).ToList()
            End If
        End If


        ' Data-type attachments are removed unless the page configuration enables them.
        If PopUpConfig Is Nothing OrElse PopUpConfig.ShowDataAttachments = False Then
            anexosAtivos = anexosAtivos.Where(Function(f) Not f.TipoAnexo = Constantes.TipoAnexo.Dados).Select(Function(f) f).ToList()
        End If

        ' For users outside the process managers' roles, isolation keeps only attachments of the
        ' user's subprocesses. For example, subprocesses [3, 4] keep rows with SubProcessId 3 or
        ' 4. No subprocesses returns an empty list, and a list containing 0 leaves all rows in.
        If PopUpConfig.IsolateAttachments AndAlso Not AccessManagement.Security.IsInRoles(CurrentProcess.Gestores) Then
            Dim subProcId = Services.ItemProcesso.SubProcess.GetUserSubprocesses(CurrentItem, ValdaRex.Management.Settings.CurrentUser.Id)
            If subProcId Is Nothing OrElse subProcId.Count = 0 Then
                Return New List(Of Listagem.Anexo)
            Else
                If Not subProcId.Contains(0) Then
                    anexosAtivos = anexosAtivos.Where(Function(f) subProcId.Contains(f.SubProcessId)).Select(Function(f) f).ToList

                    If Not anexosAtivos.Any Then
                        Return New List(Of Listagem.Anexo)
                    End If
                End If
            End If
        End If

        ' Rows whose clean file name ends with none of the allowed extensions are removed,
        ' ignoring case. With [".pdf"], "a.PDF" stays and "b.docx" goes.
        If procId = 0 OrElse Me.Extensoes.Count > 0 Then

            Dim valid As Boolean
            Dim subProcAttachCompartilhado As New List(Of Integer)
            If procId = 0 Then

                For Each SubProc In CurrentItem.CompartilharAnexos.Split(";"c)
                    If Not String.IsNullOrEmpty(SubProc) Then
                        subProcAttachCompartilhado.Add(CInt(SubProc))
                    End If
                Next
            End If

            ' The loop runs backwards so RemoveAt does not shift rows that have not been checked
            ' yet.
            For i = anexosAtivos.Count - 1 To 0 Step -1
                valid = False

                For extIndex = 0 To Me.Extensoes.Count - 1

                    If anexosAtivos(i).FileNameClean.EndsWith(Me.Extensoes(extIndex), StringComparison.OrdinalIgnoreCase) Then
                        valid = True
                        Exit For
                    End If
                Next
                If Not valid Then
                    anexosAtivos.RemoveAt(i)
                End If
            Next

        End If

        Return anexosAtivos
    End Function

#End Region

#Region "Grid"

    ''' <summary>
    ''' RadGrid needs a fresh data source after a page change, so the list is rebuilt.
    ''' </summary>
    Private Sub grdanexos_PageIndexChanged(sender As Object, e As GridPageChangedEventArgs) Handles grdanexos.PageIndexChanged
        BindGrid()
    End Sub

    ''' <summary>
    ''' Rebuilds the grid while keeping the user's expanded groups. The texts of expanded group
    ''' headers (cell 1) are captured before PrepareColumns clears the grouping, and are reapplied
    ''' after binding. The parentId is passed to CarregaListaAnexos to toggle history rows; -1 means
    ''' no toggle was requested.
    ''' </summary>
    Private Sub BindGrid(Optional parentId As Integer = -1)

        Dim expandedAttachments As New List(Of String)

        If grdanexos.Items.Count > 0 AndAlso grdanexos.MasterTableView.GroupByExpressions.Count > 0 Then
            Dim item = grdanexos.MasterTableView.GetItems(GridItemType.GroupHeader)

            If item IsNot Nothing AndAlso item.Any Then
                expandedAttachments.AddRange((From g In item Where g.Expanded Select CType(g, TableRow).Cells(1).Text).ToArray())
            End If
        End If

        PrepareColumns()

        'Verifica se o comando de adição está habilitado no processo para o usuário
        If CurrentProcess.AddFile.HasValue Then
            ' The process setting decides the add link only when it has a value; otherwise the
            ' link keeps the state set earlier.
            lnkArquivos.Visible = CurrentProcess.AddFile.Value
        End If

        'Verifica se o usuário pode remover o anexo inserido
        If Me.AnexosInseridos IsNot Nothing AndAlso Me.AnexosInseridos.Count > 0 Then
            ' The delete column appears only when this session added at least one attachment.
            grdanexos.Columns.FindByUniqueName("DELETEITEM").Visible = True
        Else
            grdanexos.Columns.FindByUniqueName("DELETEITEM").Visible = False
        End If

        Dim colecao As List(Of Listagem.Anexo) = CarregaListaAnexos(parentId)

        ' Groups start collapsed when there are more than five rows. For example, 6 rows start
        ' collapsed and 5 rows start expanded.
        If colecao.Count > 5 Then
            grdanexos.MasterTableView.GroupsDefaultExpanded = False
        Else
            grdanexos.MasterTableView.GroupsDefaultExpanded = True
        End If

        If Not CurrentProcess.AgruparAnexos Then
            ' Without subprocess grouping, the subprocess column is shown only if some row belongs
            ' to a subprocess (id above 0).
            grdanexos.Columns.FindByUniqueName("SUBPROCESSTITLE").Visible = (From a In colecao Where a.SubProcessId > 0 Select a).Any
        End If

        grdanexos.MasterTableView.DataSource = colecao
        grdanexos.DataBind()

        ' Headers whose text matches one captured before binding get their expanded state back;
        ' all other headers are collapsed.
        If expandedAttachments.Any Then
            For Each g As GridItem In grdanexos.MasterTableView.GetItems(GridItemType.GroupHeader).ToArray()
                g.Expanded = expandedAttachments.Contains(CType(g, TableRow).Cells(1).Text)
            Next
        End If

        ' Binding always returns to the list view, which cancel, save, delete and detail commands
        ' all rely on.
        pnlAnexos.Visible = True
        pnlFileUpload.Visible = False
    End Sub

    ''' <summary>
    ''' Adds a template column for each extension column whose key is not already in the grid,
    ''' matching case-insensitively, so postbacks do not add duplicates. Each column is added to the
    ''' collection before its properties are set, as RadGrid requires for columns created in code.
    ''' </summary>
    Private Sub PrepareColumns()
        If Extentions.GetAttachmentColumns IsNot Nothing Then

            For Each item As AttachmentColumn In Extentions.GetAttachmentColumns
                If (From c In grdanexos.Columns Where CType(c, GridColumn).UniqueName.Equals(item.ColumnKey, StringComparison.OrdinalIgnoreCase) Select c).FirstOrDefault Is Nothing Then
                    Dim templatedColumn As New GridTemplateColumn()
                    grdanexos.Columns.Add(templatedColumn)
                    templatedColumn.UniqueName = item.ColumnKey
                    templatedColumn.HeaderText = item.ColumnTitle
                End If
            Next
        End If

        ' Grouping is rebuilt on every bind, so clearing it first keeps the expressions from
        ' piling up.
        grdanexos.MasterTableView.GroupByExpressions.Clear()

        If CurrentProcess.AgruparAnexos Then
            Dim gridGroup As New GridGroupByExpression()
            Dim gridGroupByField As New GridGroupByField()
            gridGroupByField = New GridGroupByField()
            gridGroupByField.FieldName = "SubprocessTitle"
            ' The span opened in HeaderText is closed by the separator, so the header renders as
            ' the label, " : ", then the value in bold.
            gridGroupByField.HeaderText = "<span class=""attachGroupHeaderExecution"">" & MngGlossary.GetText("attexecgroup")
            gridGroupByField.HeaderValueSeparator = " : </span>"
            gridGroupByField.FormatString = "<strong>{0}</strong>"
            gridGroup.SelectFields.Add(gridGroupByField)


            gridGroupByField = New GridGroupByField()
            gridGroupByField.FieldName = "SubprocessTitle"
            gridGroup.GroupByFields.Add(gridGroupByField)

            grdanexos.MasterTableView.GroupByExpressions.Add(gridGroup)

        End If

        ' When both groupings are on, type grouping is added second and so nests inside the
        ' subprocess groups.
        If PopUpConfig.AttachmentGroupByType Then
            Dim gridGroup As New GridGroupByExpression()
            Dim gridGroupByField As New GridGroupByField()
            gridGroupByField = New GridGroupByField()
            gridGroupByField.FieldName = "Tipo"
            gridGroupByField.HeaderText = "<span>"
            gridGroupByField.HeaderValueSeparator = "</span>"
            gridGroupByField.FormatString = "<strong>{0}</strong>"
            gridGroup.SelectFields.Add(gridGroupByField)


            gridGroupByField = New GridGroupByField()
            gridGroupByField.FieldName = "Tipo"
            gridGroup.GroupByFields.Add(gridGroupByField)

            grdanexos.MasterTableView.GroupByExpressions.Add(gridGroup)
        End If
    End Sub

    Private Sub grdanexos_ItemDataBound(sender As Object, e As GridItemEventArgs) Handles grdanexos.ItemDataBound
        ' Only data rows are processed; headers, footers and group rows are skipped.
        If e.Item.ItemType <> GridItemType.AlternatingItem And e.Item.ItemType <> GridItemType.Item Then
            Exit Sub
        End If

        Dim attContent As Listagem.Anexo = CType(e.Item.DataItem, Listagem.Anexo)
        Dim btnEdit As ImageButton = CType(e.Item.FindControl("btnedit"), ImageButton)
        Dim isExternal As Boolean = TypeOf attContent Is ExternalAttachment

        ' The hidden id is what btnDownload_Click reads from the selected rows.
        With CType(e.Item.FindControl("hidAttId"), HiddenField)
            .Value = attContent.Id.ToString()
        End With

        ' The edit button is always hidden; the btnEdit variable is reused below for the history
        ' toggle button.
        btnEdit.Visible = False
        Dim btnDel As ImageButton = CType(e.Item.FindControl("btndelete"), ImageButton)

        ' Delete is offered only for attachments added in this session that are not external. Its
        ' confirm dialog returns false on cancel, which stops the postback.
        If Me.AnexosInseridos.Contains(attContent.Id) AndAlso Not isExternal Then
            btnDel.CommandName = "DELETEITEM"
            btnDel.CommandArgument = CStr(attContent.Id)
            btnDel.Visible = True
            btnDel.Attributes.Add("onclick", String.Format("return confirm('{0}')", String.Format(Globalization.Glossary.GetText("msgsurem", Nothing), MngGlossary.GetText("item").ToLower())))
        Else
            btnDel.Visible = False
        End If

        Dim lnkview As HyperLink = CType(e.Item.FindControl("lnkview"), HyperLink)

        If Not isExternal Then
            ' Data attachments link to a generated HTML page. Other non-file kinds ask their
            ' viewer for a URL, and the row is hidden when the viewer returns Nothing.
            If attContent.TipoAnexo = Constantes.TipoAnexo.Dados Then
                attContent.FileName = GerarHTMLDados(attContent)

            ElseIf Not attContent.TipoAnexo = Constantes.TipoAnexo.Arquivo Then
                If Not String.IsNullOrWhiteSpace(attContent.ViewerIdentifier) Then
                    Dim itemViewer = Services.Configuration.Modulo.GetAttachmentViewer(attContent.ViewerIdentifier)
                    attContent.FileName = itemViewer.GetViewerURL(attContent, ShowAttachmentHistory)

                    If attContent.FileName Is Nothing Then
                        e.Item.Visible = False
                        Exit Sub
                    End If
                End If
            End If
        End If

        ' Mode 0 is the link used by the view icon; the row-click handlers below use mode 1.
        Dim navigateUrl = "javascript:ShowAttachment('" & attContent.FileName & "',0);"
        ' A blank file name or the "!ERROR!" marker from ValidateAttachment hides the view link.
        If Not String.IsNullOrWhiteSpace(attContent.FileName) AndAlso attContent.FileName <> "!ERROR!" Then
            CType(e.Item, WebControl).Attributes.Add("onMouseEnter", "this.style.cursor='pointer';")

            lnkview.ImageUrl = ValdaRex.Management.Settings.AppSettings.Paths.Root & "WFResources/Common/Images/icons/view.png"
            ' Whole-row click opens the attachment only when there are no extension columns and
            ' the row was not added in this session. Checkbox cells are skipped so selecting rows
            ' still works; in all other cases only the view icon links.
            If Services.Extentions.GetAttachmentColumns Is Nothing AndAlso Not AnexosInseridos.Contains(attContent.Id) Then
                For Each cell As TableCell In CType(e.Item, TableRow).Cells
                    If cell.Controls.Count > 0 AndAlso cell.Controls(0).ToString.Contains("CheckBox") Then
                        Continue For
                    Else
                        cell.Attributes.Add("onclick", "javascript:ShowAttachment('" & attContent.FileName & "', 1);")
                        cell.Attributes.Add("onDblClick", "javascript:ShowAttachment('" & attContent.FileName & "', 1);")
                    End If
                Next
            Else
                lnkview.NavigateUrl = navigateUrl
            End If
        Else
            lnkview.Visible = False
        End If
        ' With history on, the view icon always uses the mode 0 link. The history button shows
        ' "less" for expanded rows and "more" for active rows that have history, and its command
        ' goes back to BindGrid to toggle the expansion.
        If ShowAttachmentHistory() Then
            btnEdit = CType(e.Item.FindControl("btnhistory"), ImageButton)
            If lnkview.Visible And Not btnEdit Is Nothing Then
                CType(e.Item, WebControl).Attributes.Remove("onclick")
                lnkview.NavigateUrl = navigateUrl
                btnEdit.Visible = False

                If DetailedItems.Contains(attContent.Id) Then
                    btnEdit.CommandName = "CLOSEDETAILS"
                    btnEdit.CommandArgument = CStr(attContent.Id)
                    btnEdit.Visible = True
                    btnEdit.ImageUrl = "~/WFResources/Process/Images/less.png"

                ElseIf attContent.Ativo AndAlso attContent.HasHistory Then
                    btnEdit.CommandName = "DETAILS"
                    btnEdit.CommandArgument = CStr(attContent.Id)
                    btnEdit.Visible = True
                    btnEdit.ImageUrl = "~/WFResources/Process/Images/more.png"
                Else
                    btnEdit.Visible = False
                End If
            End If

            Dim lblCounter As Label = CType(e.Item.FindControl("lblCounter"), Label)

            ' Earlier versions show their history index, such as "[2]"; an index below 1 hides the
            ' counter.
            If attContent.HistoryIndex < 1 Then
                lblCounter.Visible = False
            Else
                lblCounter.Visible = True
                lblCounter.Text = String.Format("[{0}]", attContent.HistoryIndex)
            End If
        End If

        ' Inactive rows, such as earlier versions, are shaded gray.
        If Not attContent.Ativo Then
            CType(e.Item, WebControl).BackColor = Drawing.Color.LightGray
        End If

        ' Extension columns make the row-level onclick unwanted, and each column supplies its own
        ' cell content, which is skipped when Nothing.
        If Extentions.GetAttachmentColumns IsNot Nothing Then
            CType(e.Item, WebControl).Attributes.Remove("onclick")
            For Each item As AttachmentColumn In Extentions.GetAttachmentColumns
                Dim content As Control = item.GetCellContent(attContent)

                If content IsNot Nothing Then
                    CType(e.Item, GridDataItem)(item.ColumnKey).Controls.Add(content)
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Turns a data attachment's XML into an HTML table page in the item folder and returns its
    ''' non-physical path. Raw ampersands are swapped for a placeholder before parsing and restored
    ''' when writing. For example, Nome "a/b", SubProcessId 3 and ItemWorkflowId 15 give
    ''' "ANEXOITEM_a-b_315.html", where the two ids are joined without a separator. Empty content,
    ''' no rows or any error gives Nothing, which hides the row's view link.
    ''' </summary>
    Private Function GerarHTMLDados(attContent As Listagem.Anexo) As String
        Try
            Dim Html As String = Nothing

            If String.IsNullOrWhiteSpace(attContent?.Conteudo) Then
                Return Nothing
            End If
            Dim xmlData As XElement = XElement.Parse(attContent.Conteudo.Replace("&", "#ampersand#"))

            If xmlData Is Nothing OrElse xmlData.Nodes.Count = 0 Then
                Return Nothing
            End If
            Dim sb As New StringBuilder
            Dim rgRowCur As String = "<tr class='rgaltRow'>"
            Dim headOK As Boolean = False
            ' The first node must be an element; its attributes, or else its child element names,
            ' become the table header.
            Dim dRow As XElement = CType(xmlData.Nodes(0), XElement)

            sb.AppendLine("<tr class='rgHeader'>")

            If dRow.HasAttributes Then
                For Each att As XAttribute In dRow.Attributes
                    sb.AppendLine(String.Format("<th>{0}</th>", att.Name))
                Next
            Else
                If dRow.HasElements Then
                    For Each elt As XElement In dRow.Nodes
                        sb.AppendLine(String.Format("<th>{0}</th>", elt.Name))
                    Next
                End If
            End If
            sb.AppendLine("</tr>")

            For Each dRow In xmlData.Nodes
                ' The row class alternates and starts from the alternate value, so the first data
                ' row gets "rgRow".
                If rgRowCur = "<tr class='rgRow'>" Then
                    rgRowCur = "<tr class='rgaltRow'>"
                Else
                    rgRowCur = "<tr class='rgRow'>"
                End If
                sb.AppendLine(rgRowCur)

                If dRow.HasAttributes Then
                    For Each att As XAttribute In dRow.Attributes
                        sb.AppendLine(String.Format("<td>{0}</td>", att.Value))
                    Next
                    ' Set once any row has attributes or elements; if none do, no file is written
                    ' and Nothing is returned.
                    headOK = True
                    sb.AppendLine("</tr>")
                Else
                    If dRow.HasElements Then
                        For Each elt As XElement In dRow.Elements
                            sb.AppendLine(String.Format("<td>{0}</td>", elt.Value))
                        Next
                        headOK = True
                        sb.AppendLine("</tr>")
                    End If
                End If
            Next
            If headOK Then
                Dim itemPath = Services.ItemWorkflow.GetItemPath(attContent.ItemWorkflowId, True)
                Dim stb As New StringBuilder
                stb.AppendLine("<html>")
                stb.AppendLine("<head>")
                stb.AppendLine("<meta charset='utf-8'>")
                stb.AppendLine("<link href='/theme/styles' rel='stylesheet' type='text/css'>")
                stb.AppendLine("<style>")
                stb.AppendLine(".RadGrid th, .RadGrid .rgRow>td{")
                stb.AppendLine("padding:.7em !important;")
                stb.AppendLine("}")
                stb.AppendLine("</style>")
                stb.AppendLine("</head>")
                stb.AppendLine("<body>")
                stb.AppendLine("<table class='rgMasterTable RadGrid RadGrid_Metro'>")

                stb.AppendLine(sb.ToString)
                stb.AppendLine("</table>")
                stb.AppendLine("</body>")
                stb.AppendLine("</html>")

                Dim fullPath = String.Concat(itemPath, "ANEXOITEM_", attContent.Nome.Replace("/", "-"), "_", attContent.SubProcessId, attContent.ItemWorkflowId, ".html")

                Dim objwriter As New System.IO.StreamWriter(fullPath)
                objwriter.Write(stb.ToString.Replace("#ampersand#", "&"))
                objwriter.Close()
                objwriter.Dispose()
                Html = String.Concat(Services.ItemWorkflow.GetItemPath(attContent.ItemWorkflowId, False), "ANEXOITEM_", attContent.Nome.Replace("/", "-"), "_", attContent.SubProcessId, attContent.ItemWorkflowId, ".html")
            End If

            Return Html

        Catch ex As Exception
            ' Parse or write errors are logged and turned into Nothing, so a bad data attachment
            ' never breaks the grid binding.
            Monitoring.Events.Raise(EventTypes.[Error], "Attachment Parser", ex.ToString(), EventCodes.Uncategorized, Nothing)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' History is on when either the global setting (default False) or the page configuration
    ''' enables it.
    ''' </summary>
    Private Function ShowAttachmentHistory() As Boolean
        Return GetSetting(Of Boolean)("WFWorkflow.EnableAttachmentHistory", False) OrElse PopUpConfig.AttachmentHistory
    End Function

    ''' <summary>
    ''' DETAILS and CLOSEDETAILS both pass the row id to BindGrid, where CarregaListaAnexos toggles
    ''' it in DetailedItems, so both commands take the same path.
    ''' </summary>
    Private Sub grdanexos_ItemCommand2(sender As Object, e As GridCommandEventArgs) Handles grdanexos.ItemCommand

        Select Case e.CommandName
            Case "DELETEITEM"
                DeleteItem(CType(e.CommandArgument, Integer))
            Case "EDITITEM"
                LoadItem(CType(e.CommandArgument, Integer))
            Case "DETAILS"
                BindGrid(CType(e.CommandArgument, Integer))
            Case "CLOSEDETAILS"
                BindGrid(CType(e.CommandArgument, Integer))
        End Select

    End Sub

    ''' <summary>
    ''' The physical file is removed only for file-type attachments, which are the only kind stored
    ''' under the item folder. The record is deleted afterwards and the grid rebuilt.
    ''' </summary>
    Private Sub DeleteItem(ItemId As Integer)

        Dim anexo As IWAnexo = Services.ItemWorkflow.Anexo.GetInfo(ItemId, Me.CurrentItem.Finalizado)

        If anexo.TipoAnexo = Constantes.TipoAnexo.Arquivo Then
            Library.Files.DeleteFile(Services.ItemWorkflow.GetItemPath(Me.CurrentItem.Item, True) & anexo.NomeArquivo, Nothing)
        End If

        Services.ItemWorkflow.Anexo.Delete(ItemId)

        BindGrid()
    End Sub

    ''' <summary>
    ''' Opens the upload panel filled with the attachment's description and access list. Setting
    ''' CurrentId makes the next OK click update this record instead of adding one.
    ''' </summary>
    Private Sub LoadItem(ItemId As Integer)

        Dim anexo As IWAnexo = Services.ItemWorkflow.Anexo.GetInfo(ItemId, Me.CurrentItem.Finalizado)

        ' Input-information attachments keep the description label empty.
        If Not anexo.TipoAnexo = Constantes.TipoAnexo.InformacoesEntrada Then
            lbldescricao.Text = Globalization.Glossary.GetText("description", Nothing)
        End If
        pnlAnexos.Visible = False
        pnlFileUpload.Visible = True

        txtdescricao.Text = anexo.Descricao
        listaacesso.SelectedValues = anexo.ListaAcesso

        Me.CurrentId = ItemId
    End Sub

#End Region

    ''' <summary>
    ''' Collects the distinct ids of the selected rows from their hidden fields and asks the service
    ''' for one download URL. An empty URL raises an alert. Otherwise the URL is cached under a key
    ''' built from the ids joined by "|" (for example "…4|9") for the configured minutes times 60
    ''' seconds (default 5, which is 300 seconds), and is opened in a new window.
    ''' </summary>
    Private Sub btnDownload_Click(sender As Object, e As EventArgs) Handles btnDownload.Click

        Dim attachments As New List(Of Integer)

        For Each item As GridItem In grdanexos.SelectedItems
            Dim hid As HiddenField = CType(item.FindControl("hidAttId"), HiddenField)

            If Not attachments.Contains(CInt(hid.Value)) Then
                attachments.Add(CInt(hid.Value))
            End If
        Next

        Dim lstIds As String = String.Join("|", attachments)
        Dim cacheKey As String = String.Format("Lorvavex.AllAttachment.{0}", lstIds)

        Dim url As String = Services.ItemWorkflow.Anexo.GetDownloadURL(Me.CurrentItem.Item.Id, Me.CurrentItem.Finalizado, attachments)

        If String.IsNullOrWhiteSpace(url) Then
            SetModuleStartupScript("Erro", String.Format("alert('{0}');", MngGlossary.GetText("errdownload")))
            Exit Sub
        End If

        CacheManagement.SaveToCache(cacheKey, url, GetSetting(Of Integer)("Lorvavex.AttachmentDownloadCache", 5) * 60, Nothing)

        SetModuleStartupScript("DownloadAttachments", String.Format("window.open('{0}');", url))
    End Sub

End Class
