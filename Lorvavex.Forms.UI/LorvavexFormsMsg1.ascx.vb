' Lets a workflow message be set up to show a published form. Setting ProcessId fills a dropdown
' with the forms used by the process's form activities, choosing a form loads that form's
' selectable DIVs into a checkbox list, and MessageConfig saves the choice as JSON or restores it.
' Each dropdown value holds the attachment alias and the form alias, in that order, joined by the
' þ character, and both LoadDIVs and MessageConfig split on it. ProcessId must be set before the
' MessageConfig setter runs, because that setter can only select an item that is already in the
' list.
Imports System.Web.UI.WebControls
Imports Newtonsoft.Json
Imports DrataVia.WFWorkflow.Objects.Execucao
Imports DrataVia.WFWorkflow.Services

Public Class LorvavexFormsMsg1
    Inherits DrataVia.WFWorkflow.Objects.MessageModule

    Public Overrides Sub ShowMessage(ByVal messageConfig As String, ByVal itemParams As ItemParametro)
    End Sub

    Public Overrides WriteOnly Property ProcessId As Integer
        Set(value As Integer)
            ' The list is filled only while it is empty, so setting the property again adds no
            ' duplicates. The first item has an empty value, which is how the IsNullOrWhiteSpace
            ' checks below detect that no form is chosen.
            If (ddlForms.Items.Count <= 0) Then
                ddlForms.Items.Add(New ListItem(Lorvavex.Forms.Management.MngGlossary.GetText("selectform"), String.Empty))
                For Each FI As FormItem In ListFormActivities(value)
                    ' An activity with AttAlias "att" and FormAlias "frm" gets the value
                    ' "attþfrm".
                    ddlForms.Items.Add(New ListItem(FI.Title, String.Format("{0}þ{1}", FI.AttAlias, FI.FormAlias)))
                Next
            End If
        End Set
    End Property

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        lblFormSel.Text = Lorvavex.Forms.Management.MngGlossary.GetText("T92")
        lblShowdivs.Text = Lorvavex.Forms.Management.MngGlossary.GetText("seldiv")
    End Sub

    Private Sub ddlForms_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlForms.SelectedIndexChanged
        LoadDIVs()
    End Sub

    ''' <summary>
    ''' Hides the placeholder first, so an empty selection or a form with no selectable DIVs leaves
    ''' it hidden. MessageConfig reads that visibility to decide whether to save DIV choices.
    ''' </summary>
    Public Sub LoadDIVs()
        phSelDIVs.Visible = False
        If (String.IsNullOrWhiteSpace(ddlForms.SelectedValue)) Then
            Exit Sub
        End If
        ' Index 1 of the split is the form alias, and only the last published version of that form
        ' is read.
        Dim INF = Lorvavex.Forms.Management.PublishedForm.GetLastPublished(ddlForms.SelectedValue.Split("þ"c)(1))
        Dim lstDIVs = Lorvavex.Forms.Engine.Configuration.ConfigurationManager.GetSelectableDIVS(INF)
        If (lstDIVs IsNot Nothing AndAlso lstDIVs.Any) Then
            ' Text and value both come from Apelido, so the saved ShowDivs string holds the same
            ' strings that FindByValue matches when the setter restores them.
            chkShowDIVs.DataTextField = "Apelido"
            chkShowDIVs.DataValueField = "Apelido"
            chkShowDIVs.DataSource = lstDIVs
            chkShowDIVs.DataBind()
            phSelDIVs.Visible = True
        End If
    End Sub

    Public Overrides Property MessageConfig As String
        Get
            If (String.IsNullOrWhiteSpace(ddlForms.SelectedValue)) Then
                Return String.Empty
            End If
            ' For "attþfrm" this gives FormAlias "frm" and AttachmentAlias "att". ShowDivs stays
            ' empty unless the DIV list is visible.
            Dim fmc As New Structs.FormMessageConfig() With {.FormAlias = ddlForms.SelectedValue.Split("þ"c)(1), .AttachmentAlias = ddlForms.SelectedValue.Split("þ"c)(0), .ShowDivs = String.Empty}
            If (phSelDIVs.Visible) Then
                ' The checked values are joined with ";", so checking the first and third of boxes
                ' "a", "b" and "c" gives "a;c".
                fmc.ShowDivs = String.Join(";", (From item As ListItem In chkShowDIVs.Items Where item.Selected Select item.Value))
            End If
            Return JsonConvert.SerializeObject(fmc)
        End Get
        Set(value As String)
            If (String.IsNullOrWhiteSpace(value)) Then Exit Property
            Dim fmc As Structs.FormMessageConfig = JsonConvert.DeserializeObject(Of Structs.FormMessageConfig)(value)
            ddlForms.ClearSelection()
            ' If the saved alias pair is no longer listed, no form is selected, and LoadDIVs then
            ' leaves the DIV list hidden.
            If (ddlForms.Items.FindByValue(String.Format("{0}þ{1}", fmc.AttachmentAlias, fmc.FormAlias)) IsNot Nothing) Then
                ddlForms.Items.FindByValue(String.Format("{0}þ{1}", fmc.AttachmentAlias, fmc.FormAlias)).Selected = True
            End If
            ' This must run before the checked DIVs are restored, because it rebinds the checkbox
            ' list and would throw away any earlier selections.
            LoadDIVs()
            If (Not String.IsNullOrWhiteSpace(fmc.ShowDivs)) Then
                For Each divapelido As String In fmc.ShowDivs.Split(";"c)
                    ' Empty entries, such as those left by a trailing or doubled ";", are skipped.
                    ' Names the form no longer offers are dropped by the FindByValue check.
                    If (String.IsNullOrWhiteSpace(divapelido)) Then
                        Continue For
                    End If
                    If (chkShowDIVs.Items.FindByValue(divapelido) IsNot Nothing) Then
                        chkShowDIVs.Items.FindByValue(divapelido).Selected = True
                    End If
                Next
            End If


        End Set
    End Property


    ''' <summary>
    ''' Builds the dropdown entries from every activity of the process whose module is one of the
    ''' two modules looked up here, in the order the activity list returns them. Entries are removed
    ''' as duplicates by attachment alias through FormItem.Equals, so the first activity with a
    ''' given alias supplies the title.
    ''' </summary>
    Public Function ListFormActivities(processId As Integer) As List(Of FormItem)
        Dim ZFModId As Integer = DrataVia.WFWorkflow.Services.Configuration.Modulo.GetInfo("08C0F195-D685-49D3-94BA-0FFAB06E2C1A").Id
        Dim FMModId As Integer = DrataVia.WFWorkflow.Services.Configuration.Modulo.GetInfo("0FA6FCD3-77F2-4F92-BF7C-D4748D429C24").Id
        Dim ModIds As New List(Of Integer) From {ZFModId, FMModId}
        Dim Lst As New List(Of FormItem)
        For Each ACT As DrataVia.WFWorkflow.Objects.Atividade In Processo.Configuration.Atividade.List(processId, "", "", Nothing).Where(Function(act1) ModIds.Contains(act1.ModuloId)).Select(Function(act1) act1)
            If (ACT.ModuloId = FMModId) Then
                Dim FMCfg As String = Engine.Workflow.Configuration.LorvavexFormSelect.GetFormSelectConfig(ACT)
                If (String.IsNullOrWhiteSpace(FMCfg)) Then Continue For
                ' For this module the single configured string serves as both the attachment alias
                ' and the form alias, giving a value like "xþx". Activities without such a string
                ' are skipped.
                Dim FI As New FormItem() With {.Title = ACT.Nome, .AttAlias = FMCfg, .FormAlias = FMCfg}
                If (Not Lst.Contains(FI)) Then
                    Lst.Add(FI)
                End If
            ElseIf (ACT.ModuloId = ZFModId) Then
                Dim ZFCfg As Structs.FormWorkflowConfig = Engine.Workflow.Configuration.LorvavexFormFill.GetFormFillConfig(ACT)
                If (ZFCfg IsNot Nothing AndAlso ZFCfg.FormAlias IsNot Nothing) Then
                    ' When no attachment alias is set, the form alias takes its place, both as the
                    ' duplicate key and as the first half of the dropdown value.
                    Dim FI As New FormItem() With {.Title = ACT.Nome, .AttAlias = If(String.IsNullOrWhiteSpace(ZFCfg.AttachmentAlias), ZFCfg.FormAlias, ZFCfg.AttachmentAlias), .FormAlias = ZFCfg.FormAlias}
                    If (Not Lst.Contains(FI)) Then
                        Lst.Add(FI)
                    End If
                End If
            End If
        Next
        Return Lst
    End Function


    ''' <summary>
    ''' One dropdown entry. Equals and GetHashCode compare only AttAlias, which is what
    ''' List.Contains in ListFormActivities relies on to skip duplicates.
    ''' </summary>
    Public Class FormItem

        Public Property Title As String
        Public Property FormAlias As String
        Public Property AttAlias As String

        Public Overrides Function Equals(obj As Object) As Boolean
            Return DirectCast(obj, FormItem).AttAlias = AttAlias
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return AttAlias.GetHashCode()
        End Function
    End Class

End Class
