' Provides the editor page for a workflow activity that fills a PDF form's fields with values
' taken from the process context. On first load the activity and any saved configuration are read.
' An upload stores the PDF in the process admin folder, and LoadPDFFile then rebuilds the
' parameter list from the form's fields, keeping earlier mappings. BindList splits the parameters
' between a dropdown of unmapped fields and a repeater of mapped ones, and the add, edit and
' remove handlers change one parameter's FieldValue. The OK button updates the activity and saves
' the configuration, which lives in ViewState between postbacks.
Option Strict On
Option Explicit On

Imports iTextSharp.text.pdf
Imports DrataVia.Globalization
Imports DrataVia.Library
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Services.UI
Imports DrataVia.WFWorkflow.Modules.Domain
Imports DrataVia.WFWorkflow.Modules.Objects
Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports FieldConfig = DrataVia.WFWorkflow.Modules.Objects.PDFCreator.FieldConfig

Namespace WFWorkflow.Modules.UI
Public Class PDFCreator
    Inherits ComponentEditorFactory

    Protected WithEvents lblModuleName As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblnome As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtnome As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents obrnome As Global.System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents lblacesso As Global.System.Web.UI.WebControls.Label
    Protected WithEvents listaacesso As Global.DrataVia.ServerControls.AccessList
    Protected WithEvents lblArquivo As Global.System.Web.UI.WebControls.Label
    Protected WithEvents pdfFile As Global.System.Web.UI.WebControls.FileUpload
    Protected WithEvents vlarquivo As Global.System.Web.UI.WebControls.RegularExpressionValidator
    Protected WithEvents btnLoad As Global.System.Web.UI.WebControls.Button
    Protected WithEvents lblFileName As Global.System.Web.UI.WebControls.Label
    Protected WithEvents phFields As Global.System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents lblFields As Global.System.Web.UI.WebControls.Label
    Protected WithEvents ddlPDFFields As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents lblEditFieldName As Global.System.Web.UI.WebControls.Label
    Protected WithEvents PDFFieldValue As Global.DrataVia.WFWorkflow.Services.UI.LorvavexContextList
    Protected WithEvents btnAdd As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnCancelEdit As Global.System.Web.UI.WebControls.Button
    Protected WithEvents rptFields As Global.System.Web.UI.WebControls.Repeater
    Protected WithEvents btnok As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btncancel As Global.System.Web.UI.HtmlControls.HtmlInputButton

    ''' <summary>
    ''' Per-request cache behind PDFConfiguration; read through the property so the ViewState copy
    ''' is restored after a postback.
    ''' </summary>
    Public _PDFConfiguration As DrataVia.WFWorkflow.Modules.Objects.PDFCreator
    Public Overrides ReadOnly Property ModuloGuid As String
        Get
            Return "E7A2F199-EF79-40BD-B5F3-E99D97CC91F2"
        End Get
    End Property

    Public Property PDFConfiguration As DrataVia.WFWorkflow.Modules.Objects.PDFCreator
        Get

            ' The first read in a request restores the configuration from ViewState, or creates an
            ' empty one and registers it. ViewState keeps this same instance until the page saves
            ' its state, so in-place edits such as setting FileName are persisted.
            If _PDFConfiguration Is Nothing Then
                If ViewState("PDFConfiguration") Is Nothing Then
                    _PDFConfiguration = New DrataVia.WFWorkflow.Modules.Objects.PDFCreator
                    ViewState.Add("PDFConfiguration", _PDFConfiguration)
                Else
                    _PDFConfiguration = DirectCast(ViewState("PDFConfiguration"), DrataVia.WFWorkflow.Modules.Objects.PDFCreator)
                End If
            End If

            Return _PDFConfiguration
        End Get
        Set(value As DrataVia.WFWorkflow.Modules.Objects.PDFCreator)
            ' Both the cache and ViewState are updated; ViewState.Add replaces any earlier entry
            ' under the same key.
            _PDFConfiguration = value
            ViewState.Add("PDFConfiguration", value)
        End Set
    End Property

    Public ReadOnly Property CurrentActivity As Atividade
        Get
            ' The activity is loaded by ItemId once and then kept in ViewState, so later postbacks
            ' do not reread it. btnok_Click still fetches a fresh copy before updating.
            If ViewState("CurrentActivity") Is Nothing Then
                ViewState.Add("CurrentActivity", Services.Processo.Configuration.Atividade.GetInfo(ItemId))
            End If

            Return CType(ViewState("CurrentActivity"), Atividade)
        End Get
    End Property

    Private _Fields As IEnumerable(Of Library.ContextManagement.ContextVariable)
    Private ReadOnly Property Fields As IEnumerable(Of Library.ContextManagement.ContextVariable)
        Get
            ' Cached only for the current request, not in ViewState, so the process context list
            ' is reloaded on demand in each request that binds the repeater.
            If _Fields Is Nothing Then
                _Fields = Services.Tools.ListProcessContextData(CurrentActivity.ProcessoId)
            End If

            Return _Fields
        End Get
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Controls are set up only on the first request; postbacks rely on ViewState. A missing
        ' activity or Id 0 closes the window before any control is touched.
        If Page.IsPostBack = False Then
            If CurrentActivity Is Nothing OrElse CurrentActivity.Id = 0 Then
                CancelWindow()
                Exit Sub
            End If

            TrataRegionalization()
            RecuperaItem()
        End If


    End Sub

    Private Sub TrataRegionalization()
        lblArquivo.Text = MngGlossary.GetText("pdffile")
        btnLoad.Text = MngGlossary.GetText("loadpdffile")
        lblFileName.Text = MngGlossary.GetText("nopdffile")
        vlarquivo.ErrorMessage = MngGlossary.GetText("extpdffile")
        lblacesso.Text = Glossary.GetText("accesslist", Nothing)
        lblnome.Text = Glossary.GetText("name", Nothing)
        btnok.Text = Glossary.GetText("ok", Nothing)
        btncancel.Value = Glossary.GetText("cancel", Nothing)
        btncancel.Attributes.Add("onclick", "CancelEdit();")
        obrnome.ErrorMessage = Glossary.GetText("required", Nothing)

        lblFields.Text = MngGlossary.GetText("fields")
        ' The save text is used as a format string, with an empty string filling its placeholder.
        btnAdd.Text = String.Format(Glossary.GetText("save", Nothing), String.Empty)
        btnCancelEdit.Text = Glossary.GetText("cancel", Nothing)

        ' Scopes the value picker to this activity's process, so the offered values come from that
        ' process's context.
        PDFFieldValue.ProcessId = CurrentActivity.ProcessoId
    End Sub

    Private Sub RecuperaItem()
        txtnome.Text = CurrentActivity.Nome
        Dim result = DrataVia.WFWorkflow.Modules.Domain.PDFCreator.GetInfo(ItemId)

        ' Only a stored configuration already linked to an activity (AtividadeId of 1 or more) is
        ' loaded. Otherwise the form starts empty and btnok keeps the state its markup gives it.
        If result IsNot Nothing AndAlso result.AtividadeId >= 1 Then
            listaacesso.SelectedValues = result.ListaAcesso
            PDFConfiguration = result

            ' Re-reading the stored PDF reconciles the saved parameters with the fields the file
            ' holds now.
            LoadPDFFile()

            btnok.Enabled = True
        End If

    End Sub


    Private Sub btnLoad_Click(sender As Object, e As System.EventArgs) Handles btnLoad.Click
        ' An empty FileName means no file was posted, so nothing changes.
        If String.IsNullOrWhiteSpace(pdfFile.FileName) = False Then
            Dim destinationFolder = Services.Processo.GetAdminPath(Services.Processo.GetInfo(ProcessId), True)
            ' Makes sure the admin folder exists before the upload is written into it.
            Folders.Create(destinationFolder, Nothing)

            ' The name is lowercased, every ".pdf" in it is removed, it is passed through
            ' ClearString, and one ".pdf" is appended again. For example, "Form.PDF" becomes
            ' "form" and then "form.pdf", so uploads with the same normalized name go to the same
            ' path.
            Dim fileName As String = Library.Text.ClearString(pdfFile.FileName.ToLower.Replace(".pdf", String.Empty)) & ".pdf"
            destinationFolder = IO.Path.Combine(destinationFolder, fileName)

            pdfFile.SaveAs(destinationFolder)

            ' FileName is set before LoadPDFFile because that method opens the file by this name.
            ' It clears the name again if the file is unusable.
            PDFConfiguration.FileName = fileName

            LoadPDFFile()
        End If
    End Sub

    ''' <summary>
    ''' Opens the stored PDF and uses a stamper over a memory stream only to reach its AcroFields.
    ''' Nothing is written back to disk.
    ''' </summary>
    Private Sub LoadPDFFile()
        Dim reader As PdfReader = Nothing
        Dim stamper As PdfStamper = Nothing

        Try
            Dim PDFConfig = PDFConfiguration
            lblFileName.Text = String.Format(MngGlossary.GetText("cfgpdffile"), PDFConfiguration.FileName)
            Dim destinationFolder = Services.Processo.GetAdminPath(Services.Processo.GetInfo(ProcessId), True)
            destinationFolder = IO.Path.Combine(destinationFolder, PDFConfiguration.FileName)

            reader = New PdfReader(destinationFolder)
            Dim outpdf As New MemoryStream()
            stamper = New PdfStamper(reader, outpdf)

            ' A PDF with no form fields is rejected. Clearing FileName makes btnok_Click refuse to
            ' save, and Exit Sub still runs the Finally block that closes the reader and stamper.
            If stamper.AcroFields.Fields.Count = 0 Then
                Dim warnMessage As String = String.Format(MngGlossary.GetText("pdfnofields"), PDFConfiguration.FileName)
                Me.Page.ClientScript.RegisterStartupScript(GetType(String), "ERROR", String.Format("alert('{0}');", warnMessage), True)
                PDFConfiguration.FileName = String.Empty
                Exit Sub
            End If

            ' Rebuilds the parameters in the PDF's field order and keeps the old value only when
            ' the names match case-sensitively. For example, saved {A:"x", B:"y"} with PDF fields
            ' {A, C} gives {A:"x", C:""}, and B is dropped.
            Dim currentFields As List(Of FieldConfig) = PDFConfiguration.Parameters
            If currentFields Is Nothing Then
                currentFields = New List(Of FieldConfig)
            End If

            Dim newFields As New List(Of FieldConfig)
            For Each fieldName In (From f In stamper.AcroFields.Fields Select f.Key)
                Dim field = (From p In currentFields Where p.FieldName.Equals(fieldName, StringComparison.InvariantCulture) Select p).FirstOrDefault
                If field IsNot Nothing Then
                    newFields.Add(New FieldConfig With {.FieldName = fieldName, .FieldValue = field.FieldValue})
                Else
                    newFields.Add(New FieldConfig With {.FieldName = fieldName, .FieldValue = String.Empty})
                End If
            Next

            PDFConfiguration.Parameters = newFields
            BindList()
        Catch ex As Exception
            ' Any failure, such as a missing file or an unreadable PDF, clears FileName so the
            ' configuration cannot be saved without a valid file.
            Dim warnMessage As String = String.Format(MngGlossary.GetText("pdferror"), PDFConfiguration.FileName)
            PDFConfiguration.FileName = String.Empty
            Me.Page.ClientScript.RegisterStartupScript(GetType(String), "ERROR", String.Format("alert('{0}');", warnMessage), True)
        Finally
            If stamper IsNot Nothing Then
                stamper.Close()
            End If
            If reader IsNot Nothing Then
                reader.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Fields with a blank value are listed in the dropdown after a "select" prompt with an empty
    ''' value, and fields with a value go to the repeater. A null or empty Parameters list yields
    ''' Nothing or False, so the placeholder is hidden and an empty list is bound, which clears the
    ''' repeater.
    ''' </summary>
    Public Sub BindList()
        Dim toDataSource As List(Of FieldConfig) = New List(Of FieldConfig)

        If (PDFConfiguration.Parameters?.Any()) Then
            phFields.Visible = True

            ddlPDFFields.Items.Clear()
            ddlPDFFields.Items.Add(New ListItem(Glossary.GetText("msgselect", Nothing), String.Empty))
            For Each field In PDFConfiguration.Parameters
                If String.IsNullOrWhiteSpace(field.FieldValue) Then
                    ddlPDFFields.Items.Add(New ListItem(field.FieldName, field.FieldName))
                Else
                    toDataSource.Add(field)
                End If
            Next
        Else
            phFields.Visible = False
        End If

        rptFields.DataSource = toDataSource
        rptFields.DataBind()
    End Sub


    Private Sub rptFields_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles rptFields.ItemDataBound
        ' Header, footer and separator items carry no data item, so they are skipped.
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            Dim field As FieldConfig = DirectCast(e.Item.DataItem, FieldConfig)

            DirectCast(e.Item.FindControl("lblFieldName"), Label).Text = field.FieldName
            Dim img As Image = DirectCast(e.Item.FindControl("imgIcon"), Image)
            Dim lblValue As Label = DirectCast(e.Item.FindControl("lblFieldValue"), Label)
            ' A value that matches a context variable's Path, ignoring case, is shown with that
            ' variable's icon and name. Any other value is shown as raw text without an icon.
            Dim icon = (From f In Fields Where f.Path.Equals(field.FieldValue, StringComparison.InvariantCultureIgnoreCase) Select f).FirstOrDefault
            If icon IsNot Nothing Then
                img.Visible = True
                img.ImageUrl = icon.Icon
                lblValue.Text = icon.Name
            Else
                img.Visible = False
                lblValue.Text = field.FieldValue
            End If

            Dim btn As ImageButton = DirectCast(e.Item.FindControl("editField"), ImageButton)
            btn.CommandName = "EDITFIELD"
            ' The field name travels as CommandArgument so rptFields_ItemCommand can find the
            ' parameter again.
            btn.CommandArgument = field.FieldName

            Dim btnX As ImageButton = DirectCast(e.Item.FindControl("removeField"), ImageButton)
            btnX.CommandName = "REMOVEFIELD"
            btnX.CommandArgument = field.FieldName
        End If
    End Sub

    Private Sub btnAdd_Click(sender As Object, e As EventArgs) Handles btnAdd.Click
        Dim fName = lblEditFieldName.Text
        ' In edit mode the dropdown is hidden and the name comes from the label. Otherwise the
        ' dropdown selection is used, and its prompt item's empty value matches no field, which
        ' leads to the errparammissing alert.
        If ddlPDFFields.Visible Then fName = ddlPDFFields.SelectedValue

        Dim currentFields = PDFConfiguration.Parameters
        Dim field = (From f In currentFields Where f.FieldName = fName Select f).FirstOrDefault
        If field Is Nothing Then
            ScriptManager.RegisterStartupScript(Me, GetType(String), "ErrorInsert", String.Format("alert('{0}');", MngGlossary.GetText("errparammissing")), True)
            Exit Sub
        End If

        If String.IsNullOrWhiteSpace(PDFFieldValue.GetSelectedValue) Then
            ScriptManager.RegisterStartupScript(Me, GetType(String), "ErrorInsert", String.Format("alert('{0}');", MngGlossary.GetText("errvaluemissing")), True)
            Exit Sub
        End If

        ' The parameter object is changed in place; assigning the list back through the setter
        ' stores it in ViewState again.
        field.FieldValue = PDFFieldValue.GetSelectedValue
        PDFConfiguration.Parameters = currentFields

        ' CloseEdit returns to add mode before BindList moves the field from the dropdown to the
        ' repeater.
        CloseEdit()
        BindList()
    End Sub

    Private Sub btnCancelEdit_Click(sender As Object, e As EventArgs) Handles btnCancelEdit.Click
        CloseEdit()
    End Sub

    ''' <summary>
    ''' Restores add mode: the dropdown is visible again, and the edited name and the chosen value
    ''' are cleared.
    ''' </summary>
    Public Sub CloseEdit()
        ddlPDFFields.Visible = True
        btnCancelEdit.Visible = False
        lblEditFieldName.Visible = False
        lblEditFieldName.Text = String.Empty
        PDFFieldValue.ClearSelection()
    End Sub

    Private Sub rptFields_ItemCommand(source As Object, e As RepeaterCommandEventArgs) Handles rptFields.ItemCommand
        Dim currentFields = PDFConfiguration.Parameters
        Dim field = (From f In currentFields Where f.FieldName = e.CommandArgument.ToString Select f).FirstOrDefault
        If field IsNot Nothing Then
            If e.CommandName = "REMOVEFIELD" Then
                ' A Nothing value counts as blank in BindList, so the field goes back to the
                ' dropdown as unmapped.
                field.FieldValue = Nothing
                PDFConfiguration.Parameters = currentFields
                BindList()
            Else
                ' Hiding the dropdown makes btnAdd_Click take the field name from
                ' lblEditFieldName, and the picker is prefilled with the current value.
                ddlPDFFields.Visible = False
                btnCancelEdit.Visible = True
                lblEditFieldName.Visible = True
                lblEditFieldName.Text = field.FieldName
                PDFFieldValue.SetSelectedValue(field.FieldValue)
            End If
        End If
    End Sub

    Protected Sub btnok_Click(sender As Object, e As EventArgs) Handles btnok.Click
        Try

            ' A configuration without a usable PDF is not saved; upload and load errors clear
            ' FileName, so those cases also stop here.
            If String.IsNullOrWhiteSpace(PDFConfiguration.FileName) Then
                Page.ClientScript.RegisterStartupScript(Page.GetType, "Error", "alert('Um arquivo válido deve ser selecionado!');", True)
                Exit Sub
            End If

            Dim activity As Atividade = Services.Processo.Configuration.Atividade.GetInfo(ItemId)

            If activity Is Nothing OrElse activity.Id < 1 Then CancelWindow()

            activity.Nome = txtnome.Text
            ' Sets the activity's attachment format to a FILE marker before the activity is
            ' updated.
            activity.FormatoAnexo = "<FILE/>"

            Services.Processo.Configuration.Atividade.Update(activity)

            PDFConfiguration.ListaAcesso = listaacesso.SelectedValues
            ' Linking the configuration to this activity's Id lets RecuperaItem's AtividadeId
            ' check load it again next time.
            PDFConfiguration.AtividadeId = ItemId

            DrataVia.WFWorkflow.Modules.Domain.PDFCreator.Save(PDFConfiguration)

            CloseAndRefresh()
        Catch ex As Exception
            ' Any failure while updating or saving shows one generic alert and leaves the window
            ' open.
            Page.ClientScript.RegisterStartupScript(Page.GetType, "Error", "alert('Erro na gravação das configurações!');", True)
        End Try

    End Sub

End Class
End Namespace
