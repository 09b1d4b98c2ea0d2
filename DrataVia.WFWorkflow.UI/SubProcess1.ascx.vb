' Edits an activity that calls another subprocess, and saves the settings of that call. On first
' load, Page_Load runs four steps in a fixed order, because each step reads controls filled by the
' one before. The order is: localize labels, fill the subprocess, attachment and parameter lists,
' restore the saved item, then show the option panel that fits the attachment. Parameter values
' are kept as one string of "nameþvalue" entries, which GetParamStr writes and FillParameters
' reads back; the IDTEXT entry holds the title. Choosing an attachment switches the controls
' between loop options and execution options, and offers subpaths taken from process context data.
Imports DrataVia.WFWorkflow.Domain
Imports System.Web.UI.WebControls
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Services.UI
Imports DrataVia.WFWorkflow.Services.Processo
Imports DrataVia.WFWorkflow.Services.Processo.Configuration
Imports AppLibrary = DrataVia.Library

Partial Public Class SubProcess1
    Inherits Global.DrataVia.WFWorkflow.Services.UI.ComponentEditorFactory

    ''' <summary>
    ''' Constant identifier handed to the base editor factory; every call returns the same string.
    ''' </summary>
    Public Overrides ReadOnly Property ModuloGuid As String
        Get
            Return "1D6755CE-6FDB-423F-9DB4-897662DA1BD5"
        End Get
    End Property

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Lists and saved values are loaded only on the first request, so values the user changes
        ' on a postback are not overwritten by the stored ones.
        If Not IsPostBack Then
            TrataRegionalization()
            LoadListValues()
            RecuperaItem()
            CheckAttType()
        End If
    End Sub

    ''' <summary>
    ''' Treat Regionalization information
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub TrataRegionalization()
        lblnome.Text = Services.MngGlossary.GetText("subprocess")
        btnok.Text = Globalization.Glossary.GetText("ok")
        btncancel.Value = Globalization.Glossary.GetText("cancel")
        btncancel.Attributes.Add("onclick", "CancelEdit();")
        lblFields.Text = Services.MngGlossary.GetText("callparams")

        lblparam.Text = Services.MngGlossary.GetText("msgparam")
        lblrun.Text = Services.MngGlossary.GetText("msgvalues")
        lblLoop.Text = Services.MngGlossary.GetText("msgloop")
        lblAttachment.Text = Services.MngGlossary.GetText("attachment")
        chkParallel.Text = Services.MngGlossary.GetText("parallelexec")
        lblTitle.Text = Services.MngGlossary.GetText("sptitle")
        chkAddIteration.Text = Services.MngGlossary.GetText("newiteration")
        chkAddItemsToLoop.Text = Services.MngGlossary.GetText("additemstoloop")
    End Sub

    ''' <summary>
    ''' Loads the existing situation values
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub LoadListValues()
        ' Subprocess entries whose activity no longer exists are deleted. The list is read again
        ' only if at least one entry was removed.
        Dim rmChanges As Boolean = False
        Dim lstInfo = Services.Processo.Configuration.SubProcess.List(ProcessId)
        For Each item In lstInfo
            If Services.Processo.Configuration.Atividade.GetInfo(item.AtividadeId) Is Nothing Then
                Services.Processo.Configuration.SubProcess.Delete(item.AtividadeId)
                rmChanges = True
            End If
        Next
        If rmChanges Then lstInfo = Services.Processo.Configuration.SubProcess.List(ProcessId)

        lstSubProcess.DataSource = lstInfo
        lstSubProcess.DataTextField = "Titulo"
        lstSubProcess.DataValueField = "AtividadeId"
        lstSubProcess.DataBind()

        ' With no subprocess to call, saving is disabled and the attachment list and parameter
        ' rows stay empty.
        If lstSubProcess.Items.Count = 0 Then
            btnok.Enabled = False
            Exit Sub
        End If


        'Get attachments list
        Dim lstAtt = Tools.ListAttachmentsWithValue(ProcessId)
        For Each attval In lstAtt.Keys
            ddlAttachment.Items.Add(New ListItem(lstAtt(attval), attval))
        Next
        ' The placeholder has an empty value at index 0, so it is the default. An empty value
        ' means "no attachment" in CheckAttType, CheckAttPaths and btnok_Click.
        ddlAttachment.Items.Insert(0, New ListItem(Globalization.Glossary.GetText("msgselect"), String.Empty))

        'Get parameters values
        LoadParameters()
     End Sub

    ''' <summary>
    ''' Retrieve the current object information
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RecuperaItem()
        Dim info = Services.Processo.Configuration.SubProcess.GetInfo(ItemId)
        Dim objBase = Services.Processo.Configuration.Atividade.GetInfo(ItemId)
        If info Is Nothing Then Exit Sub

        ' If the saved target is no longer in the list, only the parameter rows of the default
        ' selection are built, and saved values are not restored.
        If lstSubProcess.Items.FindByValue(CStr(info.CallAtividade)) Is Nothing Then
            LoadParameters()
            Exit Sub
        End If

        lstSubProcess.ClearSelection()
        lstSubProcess.Items.FindByValue(CStr(info.CallAtividade)).Selected = True

        ' A stored attachment is either a name or a name plus subpath, split at the first slash.
        ' For example, "docs/a/b/" gives attachment "docs" and subpath "/a/b/", while "docs" alone
        ' gives subpath ".".
        If Not String.IsNullOrWhiteSpace(info.Attachment) Then
            Dim attachvalue = info.Attachment
            Dim subpath = "."
            If attachvalue.Contains("/") Then
                subpath = attachvalue.Substring(attachvalue.IndexOf("/"))
                attachvalue = attachvalue.Substring(0, attachvalue.IndexOf("/"))
            End If

            If ddlAttachment.Items.FindByValue(attachvalue) IsNot Nothing Then
                ddlAttachment.ClearSelection()
                ddlAttachment.Items.FindByValue(attachvalue).Selected = True
            End If
            ' The path list must be bound for the chosen attachment before the saved subpath can
            ' be selected in it.
            CheckAttPaths()

            If ddlAttPath.Items.FindByValue(subpath) IsNot Nothing Then
                ddlAttPath.ClearSelection()
                ddlAttPath.Items.FindByValue(subpath).Selected = True
            End If

            ' Loop options and the new-iteration option exclude each other, matching how
            ' btnok_Click saves them.
            chkParallel.Checked = info.Parallel
            chkAddItemsToLoop.Checked = objBase.LeConfiguracao(Of Boolean)("additemstoloop", False)
            chkAddIteration.Checked = False
        Else
            chkParallel.Checked = False
            chkAddItemsToLoop.Checked = False
            chkAddIteration.Checked = objBase.LeConfiguracao(Of Boolean)("additeration", False)

        End If
        'Get parameters values
        LoadParameters()

        'Get parameters
        FillParameters(info.Parameters)


        Dim objAtiv = Services.Processo.Configuration.Atividade.GetInfo(ItemId)
        If objAtiv Is Nothing Then Exit Sub

        Dim iid = objAtiv.Id

    End Sub

    ''' <summary>
    ''' Get the parameters to fill
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub LoadParameters()
        ' The selected item's value is the called activity's id. Its Parameters string is split on
        ' ';', blanks and IDTEXT are dropped, and the rest are sorted. For example, "b;IDTEXT;a;"
        ' gives the rows a and b.
        Dim subproc = Services.Processo.Configuration.SubProcess.GetInfo(CInt(lstSubProcess.SelectedValue))
        If subproc Is Nothing Then Exit Sub

        Dim lstPars As New List(Of String)
        lstPars.AddRange(subproc.Parameters.Split(";"c))

        'evolution: remove id param
        repParams.DataSource = From p As String In lstPars
                         Where Not String.IsNullOrWhiteSpace(p) AndAlso p <> "IDTEXT"
                         Select p Order By p
        repParams.DataBind()
    End Sub

    Private Sub repParams_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles repParams.ItemDataBound
        ' Header, footer and separator rows have no parameter controls.
        If e.Item.ItemType <> ListItemType.AlternatingItem And e.Item.ItemType <> ListItemType.Item Then Exit Sub

        CType(e.Item.FindControl("lblparname"), Label).Text = CStr(e.Item.DataItem)
        ' Each value picker gets the current process so it can offer that process's context
        ' values.
        CType(e.Item.FindControl("ddlParValue"), LorvavexContextList).ProcessId = ProcessId
    End Sub

    Private Sub FillParameters(paramValues As String)
        If String.IsNullOrWhiteSpace(paramValues) Then Exit Sub

        Dim lstPlValues As New List(Of String)
        ' Entries are split with ParameterEntryEnd as a regular expression. Each entry's name is
        ' the text before the first þ and its value is the text after it. Blank names are skipped,
        ' and if a name appears twice, the first one wins.
        lstPlValues.AddRange(Text.RegularExpressions.Regex.Split(paramValues, SubProcess.ParameterEntryEnd))
        Dim htParams As New Dictionary(Of String, String)
        For Each item In lstPlValues
            If String.IsNullOrWhiteSpace(item) Then Continue For
            Dim Parname = item.Split("þ"c)(0)
            If String.IsNullOrWhiteSpace(Parname) OrElse htParams.ContainsKey(Parname) Then Continue For
            htParams.Add(Parname, item.Split("þ"c)(1))
        Next

        For pitem As Integer = 0 To repParams.Items.Count - 1
            Dim lblParamName As Label = CType(repParams.Items(pitem).FindControl("lblparname"), Label)
            Dim ddlParValue As LorvavexContextList = CType(repParams.Items(pitem).FindControl("ddlParValue"), LorvavexContextList)
            ' Rows with no saved value keep the picker's default selection.
            If Not htParams.ContainsKey(lblParamName.Text) Then Continue For

            ddlParValue.SetSelectedValue(htParams(lblParamName.Text))
        Next
        ' IDTEXT never becomes a row, because LoadParameters filters it out, so its value goes
        ' back into the title box.
        If htParams.ContainsKey("IDTEXT") Then
            txtTitle.Text = htParams("IDTEXT")
        End If
    End Sub


    Protected Sub btnok_Click(sender As Object, e As System.EventArgs) Handles btnok.Click
        Try
            Dim objBase = Services.Processo.Configuration.Atividade.GetInfo(ItemId)
            ' When the activity cannot be found or has no positive id, the window closes and
            ' nothing is saved.
            If objBase Is Nothing OrElse objBase.Id < 1 Then
                CancelWindow()
                Exit Sub
            End If

            ' Both the activity name and the subprocess title are the selected text in brackets,
            ' for example "[Approval]".
            objBase.Nome = String.Format("[{0}]", lstSubProcess.SelectedItem.Text)
            objBase.FormatoAnexo = String.Empty
            Dim info As New Objects.SubProcess
            With info
                .CallAtividade = CInt(lstSubProcess.SelectedValue)
                .AtividadeId = ItemId
                .ProcessoId = ProcessId
                .Titulo = String.Format("[{0}]", lstSubProcess.SelectedItem.Text)
                ' GetParamStr can throw noIdValue here. Because Update and Create run later,
                ' nothing is stored when it does.
                .Parameters = GetParamStr()

                If Not String.IsNullOrWhiteSpace(ddlAttachment.SelectedValue) Then
                    info.Attachment = ddlAttachment.SelectedValue
                    ' "." stands for the attachment root and is not stored. Any other subpath is
                    ' appended, for example "docs" + "/a/b/" = "docs/a/b/", which RecuperaItem
                    ' splits back apart.
                    If ddlAttPath.SelectedValue <> "." Then
                        info.Attachment += ddlAttPath.SelectedValue
                    End If
                    info.Parallel = chkParallel.Checked
                    objBase.GravaConfiguracao("additeration", False)
                    objBase.GravaConfiguracao("additemstoloop", chkAddItemsToLoop.Checked)
                Else
                    info.Attachment = String.Empty
                    info.Parallel = False
                    objBase.GravaConfiguracao("additeration", chkAddIteration.Checked)
                    objBase.GravaConfiguracao("additemstoloop", False)
                End If
            End With
            Services.Processo.Configuration.Atividade.Update(objBase)

            ' Whether a subprocess record already exists for this activity decides between
            ' updating it and creating it.
            If Services.Processo.Configuration.SubProcess.GetInfo(ItemId) IsNot Nothing Then
                Services.Processo.Configuration.SubProcess.Update(info)
            Else
                Services.Processo.Configuration.SubProcess.Create(info)
            End If
            CloseAndRefresh()
        Catch noid As noIdValue
            ' A missing id value gets its own message. Any other failure shows a general update
            ' error.
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", String.Format("alert('{0}!');", Services.MngGlossary.GetText("errnoid")), True)
        Catch ex As Exception
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & String.Format(Globalization.Glossary.GetText("errupdatem"), Services.MngGlossary.GetText("subprocess")) & "');", True)
        End Try
    End Sub

    Private Function GetParamStr() As String
        Dim sb As New Text.StringBuilder
        ' The title always comes first as IDTEXT, followed by one "nameþvalue;" entry per row. For
        ' example, title "T" and row id=5 give "IDTEXTþT;idþ5;".
        sb.Append(String.Format("IDTEXTþ{0};", txtTitle.Text))

        For pitem As Integer = 0 To repParams.Items.Count - 1
            Dim lblname As Label = CType(repParams.Items(pitem).FindControl("lblparname"), Label)
            Dim strVal = CType(repParams.Items(pitem).FindControl("ddlParValue"), LorvavexContextList).GetSelectedValue
            sb.AppendFormat("{0}þ{1};", lblname.Text, strVal)

            ' A row named "id" in any letter case must have a value, or saving is stopped.
            If lblname.Text.ToLower = "id" AndAlso String.IsNullOrWhiteSpace(strVal) Then
                Throw New noIdValue
            End If
        Next
        Return sb.ToString
    End Function

    Private Function ClearStr(itemText As String) As String
        ' Upper-cases the result of ClearString.
        Return AppLibrary.Text.ClearString(itemText).ToUpper
    End Function

    ''' <summary>
    ''' Changing the target rebuilds the parameter rows, so values already chosen in the old rows
    ''' are discarded.
    ''' </summary>
    Private Sub lstSubProcess_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstSubProcess.SelectedIndexChanged
        LoadParameters()
    End Sub

    ''' <summary>
    ''' Exactly one panel ends up visible: loop options when an attachment is chosen, execution
    ''' options otherwise.
    ''' </summary>
    Private Sub CheckAttType()
        phLoopDefs.Visible = False
        phExecDefs.Visible = False
        If Not String.IsNullOrWhiteSpace(ddlAttachment.SelectedValue) Then
            phLoopDefs.Visible = True
            Exit Sub
        End If
        phExecDefs.Visible = True

    End Sub

    Private Sub ddlAttachment_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlAttachment.SelectedIndexChanged
        CheckAttType()
        CheckAttPaths()
    End Sub

    ''' <summary>
    ''' The path list is shown only when an attachment is chosen. GetSubPaths always returns at
    ''' least ".", so the root can always be picked.
    ''' </summary>
    Private Sub CheckAttPaths()
        If String.IsNullOrWhiteSpace(ddlAttachment.SelectedValue) Then
            ddlAttPath.Visible = False
            Exit Sub
        End If

        Dim lstPaths = GetSubPaths(ddlAttachment.SelectedValue)
        If lstPaths IsNot Nothing AndAlso lstPaths.Any Then
            ddlAttPath.Visible = True
            ddlAttPath.DataSource = lstPaths
            ddlAttPath.DataBind()
            Exit Sub
        End If

        ddlAttPath.Visible = False
    End Sub

    ''' <summary>
    ''' Returns a list of available subpaths for a given path
    ''' </summary>
    ''' <param name="basepath"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetSubPaths(basepath As String) As List(Of String)
        ' "." is always the first entry and stands for the attachment root.
        Dim lstPaths As New List(Of String) From {"."}
        Dim lstprocessData = Tools.ListProcessContextData(ProcessId)
        If lstprocessData IsNot Nothing AndAlso lstprocessData.Any Then
            ' Only context variables whose path contains "]basepath/" belong to the chosen
            ' attachment.
            Dim lstPathData = lstprocessData.Where(Function(c As AppLibrary.ContextManagement.ContextVariable) c.Path.Contains(String.Format("]{0}/", basepath)))
            If lstPathData IsNot Nothing AndAlso lstPathData.Any Then
                For Each item In lstPathData
                    ' The text after the first "]" is taken, "%%" is removed, and the rest is
                    ' split on slashes. Paths with two or fewer fragments add nothing.
                    Dim fragments = item.Path.Substring(item.Path.IndexOf("]") + 1).Replace("%%", String.Empty).Split(CChar("/"))
                    If fragments.Count <= 2 Then Continue For
                    Dim newpath = "/"
                    Dim bt As Integer = 0
                    If fragments.Last.StartsWith("@") Then
                        'att value is not subpath
                        bt = 1
                    End If
                    ' Fragments from index 2 on are joined into cumulative paths, leaving out a
                    ' trailing "@" fragment. For example, "docs/a/b/c" adds "/b/" and "/b/c/", and
                    ' "docs/a/b/@n" adds only "/b/". Paths already present are skipped.
                    For i As Integer = 2 To UBound(fragments) - bt
                        newpath = $"{newpath}{fragments(i)}/"
                        If lstPaths.Contains(newpath) Then Continue For
                        lstPaths.Add(newpath)
                    Next
                Next
            End If
        End If
        Return lstPaths
    End Function

    ''' <summary>
    ''' Thrown by GetParamStr when an "id" row has no value, and caught in btnok_Click to show the
    ''' missing-id message.
    ''' </summary>
    Public Class noIdValue
        Inherits Exception
    End Class

End Class
