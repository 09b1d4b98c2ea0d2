' An ASP.NET page that lets a user pick a process, then a context category, then a context value,
' and stores the chosen value in selValue. The process id arrives encrypted in the PROCID query
' parameter and is cached in ViewState. On the first request the page checks access, localizes its
' labels and fills the process list. Later postbacks go through the selection handlers, which
' reset and re-filter the two context combos.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Telerik.Web.UI
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.WFWorkflow.Services.UI
Imports DrataVia.AccessManagement
Imports DrataVia.Library
Imports DrataVia.Globalization

Public Class VariaveisContexto
    Inherits Page

    ''' <summary>
    ''' Decoded from PROCID only on the first read, then served from ViewState, so postbacks keep it
    ''' even without the query string. A missing or blank parameter gives 0.
    ''' </summary>
    Private ReadOnly Property ProcessId As Integer
        Get
            If Me.ViewState("ProcessId") Is Nothing Then
                If Not String.IsNullOrWhiteSpace(Me.Request("PROCID")) Then
                    Me.ViewState.Add("ProcessId", Encryption.DecNumber(Request("PROCID")))
                Else
                    Me.ViewState.Add("ProcessId", 0)
                End If
            End If
            Return CInt(Me.ViewState("ProcessId"))
        End Get
    End Property


    ''' <summary>
    ''' CheckAccess runs first because its redirect ends the response, so nothing else loads for a
    ''' denied user. Postbacks skip all three steps and keep their control state.
    ''' </summary>
    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        If Not Page.IsPostBack Then
            CheckAccess()
            LoadMessages()
            InitializeProcess()
        End If
    End Sub

    ''' <summary>
    ''' Only one path returns early: a nonzero id, an existing process, and the user in the role of
    ''' the area admin or the area portal admin. Every other case, including a missing PROCID (id
    ''' 0), falls through to the redirect.
    ''' </summary>
    Private Sub CheckAccess()
        If ProcessId <> 0 Then
            Dim process As DrataVia.WFWorkflow.Objects.Processo = DrataVia.WFWorkflow.Services.Processo.GetInfo(ProcessId)
            If process IsNot Nothing Then
                Dim area As DrataVia.ValdaRex.ValueObjects.Area = DrataVia.ValdaRex.Management.Area.GetInfo(process.AreaId)
                If AccessManagement.Security.IsInRoles(area.AdminId.ToString) OrElse AccessManagement.Security.IsInRoles(area.Portal.AdminId.ToString) Then
                    Exit Sub
                End If
            End If
        End If
        Response.Redirect("/AccessDenied.htm")
    End Sub

    Public Sub LoadMessages()
        Me.lblTitle.Text = Services.MngGlossary.GetText("ctxvalues")
        Me.lblProcess.Text = String.Format("{0}:", Services.MngGlossary.GetText("process"))
        Me.lblCategory.Text = String.Format("{0}:", Services.MngGlossary.GetText("category"))
        Me.lblVariables.Text = String.Format("{0}:", Services.MngGlossary.GetText("values"))
        Me.btnCancel.Value = Services.MngGlossary.GetText("close")
        Me.btnCopy.Value = Services.MngGlossary.GetText("copy")
        ' Hidden by default. InitializeProcess shows it only when the URL's process is found in
        ' the list.
        Me.btnCancel.Visible = False
    End Sub

    Public Sub InitializeProcess()

        Dim processList As IEnumerable(Of DrataVia.WFWorkflow.Objects.Processo) = DrataVia.WFWorkflow.Services.Processo.List(0, False)

        Me.ddlProcess.Items.Clear()
        If processList IsNot Nothing AndAlso processList.Any Then

            ' Id > 1 drops ids 0 and 1. The URL's own process is kept without a Gestores role
            ' check, and any other process needs one.
            Dim filteredProcesses = processList.Where(Function(p) p.Id > 1 AndAlso (p.Id = ProcessId OrElse AccessManagement.Security.IsInRoles(p.Gestores))) _
                .OrderBy(Function(p) p.Nome) _
                .Select(Function(p) New ListItem(p.Nome, p.Id.ToString())).ToArray()

            ddlProcess.Items.AddRange(filteredProcesses)

        End If

        ' The placeholder has value "0", so with no choice LoadProcessCategories gets 0 and
        ' disables both combos.
        Me.ddlProcess.Items.Insert(0, New ListItem(Glossary.GetText("msgselect", Nothing), "0"))

        Me.ddlProcess.SelectedIndex = 0

        ' If the URL's id is missing from the list (for example id 1), the placeholder stays
        ' selected and the selector remains visible.
        If ProcessId <> 0 Then
            If Me.ddlProcess.Items.FindByValue(ProcessId.ToString) IsNot Nothing Then
                Me.ddlProcess.ClearSelection()
                Me.ddlProcess.Items.FindByValue(ProcessId.ToString).Selected = True
                Me.phSelProcess.Visible = False
                Me.btnCancel.Visible = True
            End If
        End If

        LoadProcessCategories(CInt(ddlProcess.SelectedValue))
    End Sub

    Private Sub ddlProcess_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlProcess.SelectedIndexChanged
        If ddlProcess.SelectedItem IsNot Nothing Then
            LoadProcessCategories(CInt(ddlProcess.SelectedValue))
        Else
            LoadProcessCategories(0)
        End If
    End Sub


    ''' <summary>
    ''' For 0, both combos are emptied and disabled. Otherwise both are emptied and enabled, and
    ''' they receive the same process id.
    ''' </summary>
    Public Sub LoadProcessCategories(processId As Integer)
        If processId = 0 Then
            Me.ContextCategories.Items.Clear()
            Me.ContextCategories.Enabled = False
            Me.ContextValues.Items.Clear()
            Me.ContextValues.Enabled = False
        Else

            Me.ContextCategories.Items.Clear()
            Me.ContextValues.Items.Clear()

            Me.ContextCategories.Enabled = True
            Me.ContextValues.Enabled = True

            ContextValues.ProcessId = processId
            ContextCategories.ProcessId = processId
        End If
    End Sub

    ''' <summary>
    ''' Values from the previous category are cleared before the new filter applies.
    ''' </summary>
    Private Sub ContextCategories_SelectedIndexChanged(sender As Object, e As RadComboBoxSelectedIndexChangedEventArgs) Handles ContextCategories.SelectedIndexChanged
        Me.ContextValues.Items.Clear()
        Me.ContextValues.FilterCategories = Me.ContextCategories.SelectedValue
        Me.ContextValues.ClearSelection()
    End Sub

    ''' <summary>
    ''' Copies the chosen context value into the selValue field.
    ''' </summary>
    Private Sub ddlVariable_SelectedIndexChanged(sender As Object, e As RadComboBoxSelectedIndexChangedEventArgs) Handles ContextValues.SelectedIndexChanged
        Me.selValue.Value = ContextValues.GetSelectedValue
    End Sub
End Class
