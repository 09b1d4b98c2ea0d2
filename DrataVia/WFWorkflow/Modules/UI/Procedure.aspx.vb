' Configures a workflow activity that runs a stored procedure: the user picks a connection, loads
' the procedure's parameters into a repeater, maps each one to a value and a test value, runs a
' test, and saves the mapping with an optional XML attachment description. Values that must
' survive postbacks sit in ViewState: the loaded connection and procedure name, the generated
' schema, the last test output, the alias used at test time, and, in manual mode, the editable
' parameter table. Parameters move as "name þ type þ" strings, with the test value appended when
' the procedure runs. Save stays disabled until a test run succeeds after the latest load.
Option Strict Off


Imports DrataVia.WFWorkflow.Modules.Objects
Imports DrataVia.WFWorkflow.Modules.Domain
Imports DrataVia.WFWorkflow.Services.Processo
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.DataAccess.Controls
Imports DrataVia.WFWorkflow.Services.UI
Imports Telerik.Web.UI
Imports DrataVia.Library
Imports System.Web.UI.WebControls

Namespace WFWorkflow.Modules.UI
Public Class Procedure
    Inherits WFWorkflow.Services.UI.ComponentEditorFactory

#Region "Properties"

    Public Overrides ReadOnly Property ModuloGuid As String
        Get
            Return "9B13B80D-2A64-4266-B023-9A9C48E88C54"
        End Get
    End Property

    ''' <summary>
    ''' Set only when a load succeeds. Test and save use this and LoadedConnection, not the text
    ''' boxes, so edits typed after loading have no effect until the procedure is loaded again.
    ''' </summary>
    Private Property LoadedProcedureName As String
        Get
            Return Me.ViewState("LoadedProcedureName")
        End Get
        Set(value As String)
            Me.ViewState.Add("LoadedProcedureName", value)
        End Set
    End Property

    Private Property LoadedConnection As String
        Get
            Return Me.ViewState("LoadedConnection")
        End Get
        Set(value As String)
            Me.ViewState.Add("LoadedConnection", value)
        End Set
    End Property

    ''' <summary>
    ''' Schema text built by TestProcedure or read from the activity's FormatoAnexo. It is cleared
    ''' when a procedure is reloaded, so a schema from a different procedure is not kept.
    ''' </summary>
    Private Property FileFormat As String
        Get
            Return Me.ViewState("FileFormat")
        End Get
        Set(value As String)
            Me.ViewState.Add("FileFormat", value)
        End Set
    End Property

    ''' <summary>
    ''' Editable parameter table used only in manual mode. It is stored in ViewState so added,
    ''' renamed or deleted rows survive postbacks; it stays Nothing when the procedure's parameters
    ''' were read directly.
    ''' </summary>
    Private Property DynamicParameters As DataTable
        Get
            If (Me.ViewState("DynamicParameters") Is Nothing) Then
                Return Nothing
            End If
            Return Me.ViewState("DynamicParameters")
        End Get
        Set(value As DataTable)
            Me.ViewState.Add("DynamicParameters", value)
        End Set
    End Property

    ''' <summary>
    ''' Export content from the last test run. It is empty when the run returned no columns or no
    ''' rows, and that state turns off the attachment option.
    ''' </summary>
    Private Property ExecResult As String
        Get
            Return Me.ViewState("ExecResult")
        End Get
        Set(value As String)
            Me.ViewState.Add("ExecResult", value)
        End Set
    End Property

    ''' <summary>
    ''' Root tag name actually written into FileFormat and ExecResult. Later renames search for this
    ''' value, so it must always match the text currently stored in those two properties.
    ''' </summary>
    Private Property AttAlias As String
        Get
            Return Me.ViewState("AttAlias")
        End Get
        Set(value As String)
            Me.ViewState.Add("AttAlias", value)
        End Set
    End Property

#End Region

#Region "Page Methods"

    ''' <summary>
    ''' LoadConnectionCombo must run before LoadConfiguration, because the saved connection is
    ''' selected by looking up its text in the filled list.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If (Not IsPostBack) Then
            Me.btnok.Enabled = False
            Me.TrataRegionalization()
            Me.TrataPrazos()
            Me.LoadConnectionCombo()
            Me.LoadConfiguration()
        End If
    End Sub

    Private Sub TrataRegionalization()
        Me.lblnome.Text = Globalization.Glossary.GetText("name", Nothing)
        Me.lblprocname.Text = MngGlossary.GetText("procname")
        Me.lblparam.Text = MngGlossary.GetText("param")
        Me.lblParamType.Text = WFWorkflow.Modules.Domain.MngGlossary.GetText("type")
        Me.lblrun.Text = MngGlossary.GetText("exec")
        Me.lbltst.Text = MngGlossary.GetText("test")
        Me.lblconnection.Text = MngGlossary.GetText("connection")
        Me.btnloadproc.Text = MngGlossary.GetText("loadproc")
        Me.btntestproc.Text = MngGlossary.GetText("testproc")
        Me.btnok.Text = Globalization.Glossary.GetText("ok", Nothing)
        Me.btncancel.Value = Globalization.Glossary.GetText("cancel", Nothing)
        Me.btncancel.Attributes.Add("onclick", "CancelEdit();")
        Me.obrnome.ErrorMessage = Globalization.Glossary.GetText("required", Nothing)
        Me.obrprocname.ErrorMessage = Globalization.Glossary.GetText("required", Nothing)
        Me.btnAddParam.Text = MngGlossary.GetText("procaddparam")
        Me.litResult.Text = MngGlossary.GetText("resultoutputs")
        Me.chkaddXML.Text = MngGlossary.GetText("addattachment")
        Me.litAttAlias.Text = MngGlossary.GetText("attalias")
        Me.vlalias.ErrorMessage = MngGlossary.GetText("erralias")
        Me.chkAllowEmpty.Text = MngGlossary.GetText("allowempty")
        Me.btnDownload.Text = MngGlossary.GetText("showtestres")
    End Sub

    ''' <summary>
    ''' When PrazoId is 1 or more, the result panel is hidden, the allow-empty option is cleared and
    ''' the name cannot be edited.
    ''' </summary>
    Private Sub TrataPrazos()
        If (MyBase.PrazoId >= 1) Then
            Me.phResult.Visible = False
            Me.chkAllowEmpty.Checked = False
            Me.txtnome.Enabled = False
        End If
    End Sub
#End Region

#Region "Auxiliar Functions"
    Private Sub LoadConnectionCombo()
        Dim myConnections = WFWorkflow.Services.Tools.ListConnectionStrings
        For i As Integer = 0 To myConnections.Count - 1
            Me.lstconnection.Items.Add(New ListItem(myConnections(i)))
        Next
    End Sub

    ''' <summary>
    ''' FileFormat is cleared after every load, so an attachment schema can come only from a new
    ''' test of the procedure now loaded.
    ''' </summary>
    Private Sub btnloadproc_Click(sender As Object, e As EventArgs) Handles btnloadproc.Click
        Me.LoadProcedure()
        Me.FileFormat = String.Empty
        For i = 0 To Me.repParams.Items.Count - 1
            Dim myLorvavexCxt As LorvavexContextList = repParams.Items(i).FindControl("ddlParValue")
            If (myLorvavexCxt.SelectedIndex = -1) Then
                myLorvavexCxt.SelectedValue = "NULL" 'como nao estamos vinculados ao banco de dados, a seleção não captura o primeiro item 
            End If
        Next
    End Sub

    Private Sub repParams_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles repParams.ItemDataBound
        If ((e.Item.ItemType = ListItemType.AlternatingItem) Or (e.Item.ItemType = ListItemType.Item)) Then
            Dim myDtRow As DataRowView = e.Item.DataItem

            Dim myHid As HiddenField = e.Item.FindControl("hidIdentifier")

            myHid.Value = String.Format("{0}{1}{2}{1}", myDtRow("Parameter_name"), "þ", myDtRow("Type"))

            Dim myLbl As Label = e.Item.FindControl("lblparname")
            myLbl.Text = GetDataStr(myDtRow("Parameter_name"))
            myLbl.Visible = Not (Me.btnAddParam.Visible)

            Dim myLblType As Label = e.Item.FindControl("lblpartype")
            myLblType.Text = GetDataStr(myDtRow("Type"))

            Dim myPName As TextBox = e.Item.FindControl("txtParamName")

            myPName.Visible = Me.btnAddParam.Visible

            Dim myDelButn As Button = e.Item.FindControl("btnDelParam")
            myDelButn.Visible = Me.btnAddParam.Visible
            myDelButn.CommandName = "DELPARAM"
            myDelButn.CommandArgument = myHid.Value

            Dim myLorvavexCxt As LorvavexContextList = e.Item.FindControl("ddlParValue")

            myLorvavexCxt.EmptyMessage = "NULL"
            myLorvavexCxt.ProcessId = MyBase.ProcessId
            myLorvavexCxt.SetSelectedValue(GetDataStr(myDtRow("Parameter_value")))

            Dim myTextStVar As TextBox = e.Item.FindControl("txtpartstvalue")

            myTextStVar.Text = GetDataStr(myDtRow("Parameter_testvalue"))

            If (myPName.Visible) Then
                myPName.Text = GetDataStr(myDtRow("Parameter_name"))
                ' Rows added with Add Parameter carry a "#DYNPARAM#" placeholder name, so the box
                ' is shown empty for the user to type the real name.
                If (myPName.Text.StartsWith("#DYNPARAM#")) Then
                    myPName.Text = String.Empty
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Deletes a manual-mode row by comparing the name part of the hidden field with
    ''' Parameter_name. This comparison is exact and case-sensitive, unlike GetDataRow.
    ''' </summary>
    Private Sub repParams_ItemCommand(source As Object, e As RepeaterCommandEventArgs) Handles repParams.ItemCommand
        If (e.CommandName = "DELPARAM") Then
            Dim myIdentifier As String = CType(e.Item.FindControl("hidIdentifier"), HiddenField).Value.Split("þ")(0)
            For Each dRow As DataRow In Me.DynamicParameters.Rows
                If (CStr(dRow("Parameter_name")) = myIdentifier) Then
                    Me.DynamicParameters.Rows.Remove(dRow)
                    Me.repParams.DataSource = Me.DynamicParameters
                    Me.repParams.DataBind()
                    ' Leaving the loop right after Remove keeps the enumeration from continuing
                    ' over a Rows collection that has just changed.
                    Exit For
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' SaveParams runs first so that values typed into existing rows are copied into the table;
    ''' without it, the DataBind below would redraw those rows from stale data.
    ''' </summary>
    Private Sub btnAddParam_Click(sender As Object, e As EventArgs) Handles btnAddParam.Click
        Me.SaveParams()

        Dim myRow = Me.DynamicParameters.NewRow()
        ' A GUID placeholder gives each new row a unique name, so it can be found and deleted
        ' before the user names it.
        myRow("Parameter_name") = String.Format("#DYNPARAM#{0}", Guid.NewGuid.ToString)
        myRow("Type") = DATypes.FreeText

        Me.DynamicParameters.Rows.Add(myRow)

        Me.ViewState.Add("myParameters", Me.DynamicParameters)

        Me.repParams.DataSource = Me.DynamicParameters
        Me.repParams.DataBind()
    End Sub

    Private Sub btntestproc_Click(sender As Object, e As EventArgs) Handles btntestproc.Click
        Me.TestProcedure()
    End Sub

    Protected Sub btnok_Click(sender As Object, e As System.EventArgs) Handles btnok.Click
        Me.SaveConfiguration()
    End Sub

    ''' <summary>
    ''' Sends the last test output to a popup window. If the alias text was changed after the test,
    ''' the opening and closing tags in the stored output are renamed first, and AttAlias is updated
    ''' so that later renames still find them.
    ''' </summary>
    Private Sub btnDownload_Click(sender As Object, e As EventArgs) Handles btnDownload.Click
        If (Not String.IsNullOrWhiteSpace(Me.ExecResult)) Then
            If (Not String.IsNullOrWhiteSpace(Me.txtAttachmentAlias.Text)) Then
                If (Me.txtAttachmentAlias.Text <> Me.AttAlias) Then
                    Me.txtAttachmentAlias.Text = Me.txtAttachmentAlias.Text.Trim
                    Me.ExecResult = Me.ExecResult.Replace(String.Format("<{0}", Me.AttAlias), String.Format("<{0}", Me.txtAttachmentAlias.Text)).Replace(String.Format("</{0}>", Me.AttAlias), String.Format("</{0}>", Me.txtAttachmentAlias.Text))
                    Me.AttAlias = Me.txtAttachmentAlias.Text
                End If
            End If
            If (Me.Session("WFPROCOUTPUT") IsNot Nothing) Then
                Me.Session.Remove("WFPROCOUTPUT")
            End If
            ' The output is handed over through the session key "WFPROCOUTPUT" to
            ' ProcedureOut.aspx, which the startup script opens in a 640×480 window.
            Me.Session.Add("WFPROCOUTPUT", Me.ExecResult)
            Dim fileLink As String = ValdaRex.Management.Settings.AppSettings.Paths.Admin & "WFWorkflow/Modules/ProcedureOut.aspx"
            Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "OpenOutput", String.Format("window.open('{0}', 'WFProcOutput', 'toolbar=1 ,status=0, scrollbars=1, width=640, height=480');", fileLink), True)
        End If
    End Sub

    ''' <summary>
    ''' Reads the parameter list for the selected connection and procedure name. The configuration
    ''' panel and test button are hidden first and shown again only on success, so a failed load
    ''' leaves them hidden. It returns the table, or Nothing after showing an alert, and
    ''' LoadConfiguration merges saved values into that table.
    ''' </summary>
    Private Function LoadProcedure() As DataTable
        procConfig.Visible = False
        btntestproc.Visible = False
        Try
            Dim listControls As DataTable = WFWorkflow.Services.Tools.GetProcedureParams(Me.lstconnection.SelectedValue, Me.txtprocname.Text)
            If (listControls Is Nothing) Then
                Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", "alert('" & WFWorkflow.Modules.Domain.MngGlossary.GetText("errprocload") & "');", True)
                Return Nothing
            End If
            ' The connection and procedure name are recorded only after the parameter query
            ' returned a table.
            Me.LoadedConnection = Me.lstconnection.SelectedValue
            Me.LoadedProcedureName = Me.txtprocname.Text

            Me.btnAddParam.Visible = False

            ' The value columns are added here only when at least one parameter row came back.
            ' Manual mode adds them below when they are missing.
            If (listControls.Rows.Count > 0) Then
                listControls.Columns.Add(New DataColumn("Parameter_value", GetType(String)))
                listControls.Columns.Add(New DataColumn("Parameter_testvalue", GetType(String)))
            End If

            ' Manual mode starts when the setting forces it, or when the only row returned is
            ' named "UNDEFINED". A first row named "UNDEFINED" is removed and the remaining table
            ' becomes the editable list. In this branch the repeater is not bound here.
            If (Settings.GetSetting(Of Boolean)("Lorvavex.ForceManualProcParams", False) OrElse (listControls.Rows.Count = 1 AndAlso CStr(listControls.Rows(0)("Parameter_name")) = "UNDEFINED")) Then
                If (listControls.Rows.Count > 0 AndAlso CStr(listControls.Rows(0)("Parameter_name")) = "UNDEFINED") Then
                    listControls.Rows.RemoveAt(0)
                End If
                If (Not listControls.Columns.Contains("Parameter_value")) Then
                    listControls.Columns.Add(New DataColumn("Parameter_value", GetType(String)))
                    listControls.Columns.Add(New DataColumn("Parameter_testvalue", GetType(String)))
                End If
                Me.DynamicParameters = listControls
                Me.btnAddParam.Visible = True
            Else
                Me.repParams.DataSource = listControls
                Me.repParams.DataBind()
            End If

            procConfig.Visible = True
            btntestproc.Visible = True
            ' Loading again requires a new test before saving, because the earlier test may have
            ' used another procedure.
            Me.btnok.Enabled = False

            Return listControls
        Catch ex As Exception
            Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", "alert('" & WFWorkflow.Modules.Domain.MngGlossary.GetText("errprocload") & "');", True)
        End Try
        Return Nothing
    End Function

    Private Sub SaveParams()
        For Each item As RepeaterItem In Me.repParams.Items
            Dim myHid As HiddenField = item.FindControl("hidIdentifier")
            Dim myLorvavexCxt As LorvavexContextList = item.FindControl("ddlParValue")
            Dim myTextStVar As TextBox = item.FindControl("txtpartstvalue")

            Dim myParamName As TextBox = item.FindControl("txtParamName")

            Dim myDtRow As DataRow = Me.GetDataRow(myHid.Value.Split("þ")(0), Me.DynamicParameters)
            If (myDtRow IsNot Nothing) Then
                If (Not String.IsNullOrWhiteSpace(myParamName.Text)) Then
                    myDtRow("Parameter_name") = myParamName.Text
                    myHid.Value = String.Format("{0}{1}{2}{1}", myParamName.Text, "þ", myHid.Value.Split("þ")(1))
                End If
                myDtRow("Parameter_value") = myLorvavexCxt.GetSelectedValue
                myDtRow("Parameter_testvalue") = myTextStVar.Text
            End If

        Next item
    End Sub

    ''' <summary>
    ''' Returns the first row whose Parameter_name equals the identifier, ignoring case, or Nothing
    ''' when the table is Nothing or has no match.
    ''' </summary>
    Private Function GetDataRow(ByVal identifier As String, ByVal paramSource As DataTable) As DataRow
        Return paramSource?.Rows.Cast(Of Object).Where(Function(d) Me.IsSelectedRow(d, identifier)).Select(Function(d) CType(d, DataRow)).FirstOrDefault()
    End Function

    ''' <summary>
    ''' A blank identifier never matches anything. Only the identifier is trimmed, so a stored name
    ''' with surrounding spaces does not match.
    ''' </summary>
    Private Function IsSelectedRow(ByVal dRow As Object, ByVal identifier As String) As Boolean
        If (String.IsNullOrWhiteSpace(identifier)) Then
            Return False
        End If
        identifier = identifier.Trim

        Dim myParamName As String = CType(dRow, DataRow)("Parameter_name")

        Return (Not String.IsNullOrWhiteSpace(myParamName)) AndAlso (myParamName.Equals(identifier, StringComparison.InvariantCultureIgnoreCase))
    End Function

    ''' <summary>
    ''' DBNull becomes an empty string. Any other value is returned and converted to String through
    ''' late binding, which Option Strict Off permits.
    ''' </summary>
    Private Function GetDataStr(ByVal dataValue As Object) As String
        If (IsDBNull(dataValue)) Then
            Return String.Empty
        End If

        Return dataValue


    End Function

    Private Sub TestProcedure()
        Dim myParamArray As New ArrayList

        If (Me.btnAddParam.Visible) Then
            'aqui precisamos pegar os dados via Datasource
            Me.SaveParams()
            For Each dRow As DataRow In Me.DynamicParameters.Rows
                Dim myParamGroup As String = $"{dRow("Parameter_name")}{"þ"}{dRow("Type")}{"þ"}"
                If (Not (myParamGroup.StartsWith("#DYNPARAM#"))) Then
                    myParamArray.Add(myParamGroup & GetDataStr(dRow("Parameter_testvalue")))
                End If
            Next
        Else

            For Each item As RepeaterItem In Me.repParams.Items
                Dim myHid As HiddenField = item.FindControl("hidIdentifier")
                Dim myTextStVar As TextBox = item.FindControl("txtpartstvalue")
                If (Not (myHid.Value.StartsWith("#DYNPARAM#"))) Then
                    myParamArray.Add(myHid.Value & myTextStVar.Text)
                End If
            Next item
        End If

        Try
            ' The default alias is the cleaned activity name in upper case. If that is still
            ' blank, the procedure name in upper case is used after the run.
            If (String.IsNullOrWhiteSpace(Me.txtAttachmentAlias.Text)) Then
                Me.txtAttachmentAlias.Text = Library.Text.ClearString(Me.txtnome.Text).ToUpper
            End If
            Dim myOutput As DataTable = WFWorkflow.Services.Tools.ExecuteProcedure(Me.LoadedConnection, Me.LoadedProcedureName, myParamArray, Nothing)

            Me.ExecResult = String.Empty
            ' A schema is built only when the result has columns. Each column becomes one element.
            ' The type is N when the lower-cased .NET type name contains "int", "double" or
            ' "single", D when it contains "date", and A otherwise, so Int32 gives N, DateTime
            ' gives D, and Decimal or String give A.
            If (myOutput.Columns.Count > 0) Then
                Dim formatoXML As New System.Text.StringBuilder
                'Gera Schema
                Me.AttAlias = String.Format("PROCEXEC_{0}", Me.AtividadeId)
                If (Not String.IsNullOrWhiteSpace(Me.txtAttachmentAlias.Text)) Then
                    Me.AttAlias = Me.txtAttachmentAlias.Text.Trim
                End If

                formatoXML.AppendFormat("<{0}>", Me.AttAlias)
                formatoXML.AppendLine()

                Dim myTipo As String

                For i As Integer = 0 To myOutput.Columns.Count - 1
                    formatoXML.AppendFormat("<{0} type=""", myOutput.Columns(i).ColumnName)
                    myTipo = myOutput.Columns(i).DataType.Name.ToLower
                    If (myTipo.IndexOf("int") <> -1) Then
                        formatoXML.Append("N")
                    ElseIf (myTipo.IndexOf("double") <> -1) Then
                        formatoXML.Append("N")
                    ElseIf (myTipo.IndexOf("single") <> -1) Then
                        formatoXML.Append("N")
                    ElseIf (myTipo.IndexOf("date") <> -1) Then
                        formatoXML.Append("D")
                    Else
                        formatoXML.Append("A")
                    End If
                    ' For example, a non-unique Int32 column "Id" under alias "ORDERS" is written
                    ' as <Id type="N" pkey="0" sourcepath="ORDERS/ITEM/@Id"/>.
                    If (myOutput.Columns(i).Unique) Then
                        formatoXML.Append(""" pkey=""1"" sourcepath=""")
                    Else
                        formatoXML.Append(""" pkey=""0"" sourcepath=""")
                    End If
                    formatoXML.AppendFormat("{0}/ITEM/@{1}""/>", Me.AttAlias, myOutput.Columns(i).ColumnName)
                    formatoXML.AppendLine()
                Next

                formatoXML.AppendFormat("</{0}>", Me.AttAlias)
                formatoXML.AppendLine()

                Me.FileFormat = formatoXML.ToString

                ' A result with columns but no rows still produces a schema, but ExecResult stays
                ' empty, so the attachment option below is turned off.
                If (myOutput.Rows.Count > 0) Then
                    Me.ExecResult = Procedure1.GetExportContent(Me.AtividadeId, myOutput, Me.AttAlias)
                End If
            Else
                Me.FileFormat = String.Empty
            End If

            ' The attachment can be checked, and its output viewed, only when this run produced
            ' content.
            Me.chkaddXML.Checked = Not String.IsNullOrWhiteSpace(Me.ExecResult)
            Me.btnDownload.Visible = Me.chkaddXML.Checked
            Me.chkaddXML.Enabled = Me.chkaddXML.Checked

            If (String.IsNullOrWhiteSpace(Me.txtAttachmentAlias.Text)) Then
                Me.txtAttachmentAlias.Text = Me.LoadedProcedureName.ToUpper.Trim
            End If
            Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", "alert('" & WFWorkflow.Modules.Domain.MngGlossary.GetText("procloadok") & "');", True)
            Me.phResult.Visible = True
            ' Reaching this point is the only way Save becomes enabled.
            Me.btnok.Enabled = True
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Erro, "Lorvavex Procedure", ex.ToString, Monitoring.EventCodes.Default, Nothing)
            Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", "alert('" & WFWorkflow.Modules.Domain.MngGlossary.GetText("errprocload") & "');", True)
        End Try
    End Sub

    ''' <summary>
    ''' Updates the activity's name and attachment format first. If that fails, an alert is shown
    ''' and the procedure record is not touched.
    ''' </summary>
    Private Sub SaveConfiguration()
        Dim myAtividade As WFWorkflow.Objects.Atividade
        Try
            myAtividade = Processo.Configuration.Atividade.GetInfo(MyBase.ItemId)
            If (myAtividade Is Nothing OrElse myAtividade.Id < 1) Then
                MyBase.CancelWindow()
            End If

            myAtividade.Nome = Me.txtnome.Text

            If (chkaddXML.Checked) Then
                ' With the attachment checked but no test-time alias, the format is assumed to use
                ' the PROCEXEC_ default, the same default TestProcedure writes.
                If (String.IsNullOrWhiteSpace(Me.AttAlias)) Then
                    Me.AttAlias = String.Format("PROCEXEC_{0}", Me.AtividadeId)
                End If
                ' AttAlias holds the alias used at test time. The root tags and sourcepath values
                ' written with it are renamed to the current alias.
                myAtividade.FormatoAnexo = Me.FileFormat.Replace(String.Format("<{0}>", Me.AttAlias), String.Format("<{0}>", Me.txtAttachmentAlias.Text)).Replace(String.Format("</{0}>", Me.AttAlias), String.Format("</{0}>", Me.txtAttachmentAlias.Text)).Replace(String.Format("sourcepath=""{0}/", Me.AttAlias), String.Format("sourcepath=""{0}/", Me.txtAttachmentAlias.Text))
                myAtividade.AliasAnexo = Me.txtAttachmentAlias.Text
            Else
                myAtividade.FormatoAnexo = String.Empty
                myAtividade.AliasAnexo = String.Empty
            End If

            Processo.Configuration.Atividade.Update(myAtividade)
        Catch ex As Exception
            Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", "alert('" & String.Format(Globalization.Glossary.GetText("errupdatem", Nothing), Domain.MngGlossary.GetText("procedure")) & "');", True)
            Exit Sub
        End Try

        ' A procedure record is created when none exists for ItemId or its AtividadeId is below 1;
        ' otherwise the existing record is updated.
        Dim myProcedure As Objects.Procedure = Domain.Procedure.GetInfo(MyBase.ItemId)
        Dim NewProc As Boolean = False
        If (myProcedure Is Nothing OrElse myProcedure.AtividadeId < 1) Then
            myProcedure = New Objects.Procedure
            NewProc = True
        End If

        Dim myConfig As New List(Of ProcedureConfig)

        ' Parameters are read from the repeater, not from DynamicParameters, and rows still named
        ' with a placeholder are left out. If the typed name differs from the hidden name, the
        ' hidden value is rebuilt: "@Oldþintþ" with "@New" typed becomes "@Newþintþ".
        For Each item As RepeaterItem In Me.repParams.Items
            Dim myHid As HiddenField = item.FindControl("hidIdentifier")
            Dim myLorvavexCxt As LorvavexContextList = item.FindControl("ddlParValue")
            Dim myTextStVar As TextBox = item.FindControl("txtpartstvalue")

            Dim myParamName As TextBox = item.FindControl("txtParamName")

            If (Not (myHid.Value.StartsWith("#DYNPARAM#"))) Then
                If (Not (String.IsNullOrWhiteSpace(myParamName.Text)) AndAlso Not (myHid.Value.StartsWith($"{myParamName.Text.Trim}{"þ"}"))) Then
                    myHid.Value = $"{myParamName.Text.Trim}{"þ"}{myHid.Value.Split("þ")(1)}{"þ"}"
                End If
                myConfig.Add(New ProcedureConfig With {.ParamName = myHid.Value, .ParamValue = myLorvavexCxt.GetSelectedValue, .ParamTestValue = myTextStVar.Text})
            End If
        Next item
        With myProcedure
            .AtividadeId = MyBase.ItemId
            .ConnectionAlias = Me.LoadedConnection
            .AliasAnexo = Me.txtAttachmentAlias.Text.Trim
            .ExportXML = chkaddXML.Checked
            ' The access list is always written as empty.
            .ListaAcesso = String.Empty
            .AllowEmpty = Me.chkAllowEmpty.Checked
            .NomeProcedure = Me.LoadedProcedureName
            .Parametros = Domain.Procedure.GetParameters(myConfig)
        End With

        ' For a new record, a Create result above zero counts as success. Update below signals
        ' failure only by throwing.
        If (NewProc) Then

            If (Domain.Procedure.Create(myProcedure) > 0) Then
                MyBase.CloseAndRefresh()
            Else
                Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", "alert('" & String.Format(Globalization.Glossary.GetText("errupdatem", Nothing), Domain.MngGlossary.GetText("procedure")) & "');", True)
            End If
            Exit Sub
        End If

        Try
            Domain.Procedure.Update(myProcedure)
            MyBase.CloseAndRefresh()
        Catch ex As Exception
            Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", "alert('" & String.Format(Globalization.Glossary.GetText("errupdatem", Nothing), Domain.MngGlossary.GetText("procedure")) & "');", True)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the form from the saved activity and procedure. With no procedure record, only the
    ''' name and schema are filled. When the saved connection is not in the list, an alert is shown
    ''' and loading stops before the procedure is queried.
    ''' </summary>
    Private Sub LoadConfiguration()
        Dim myAtividade As WFWorkflow.Objects.Atividade

        myAtividade = Processo.Configuration.Atividade.GetInfo(MyBase.ItemId)
        If (myAtividade Is Nothing OrElse myAtividade.Id < 1) Then
            MyBase.CancelWindow()
        End If

        Me.txtnome.Text = myAtividade.Nome

        Me.FileFormat = myAtividade.FormatoAnexo

        Dim myProcedure As Objects.Procedure = Domain.Procedure.GetInfo(MyBase.ItemId)

        If (myProcedure Is Nothing OrElse myProcedure.AtividadeId < 1) Then
            Exit Sub
        End If


        Me.chkAllowEmpty.Checked = myProcedure.AllowEmpty
        Me.chkaddXML.Checked = myProcedure.ExportXML
        Me.LoadedConnection = myProcedure.ConnectionAlias
        Me.lstconnection.ClearSelection()
        If (Me.lstconnection.Items.FindByText(Me.LoadedConnection) Is Nothing) Then
            Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", "alert('" & WFWorkflow.Modules.Domain.MngGlossary.GetText("errconnection") & "');", True)
            Exit Sub
        End If
        Me.lstconnection.ClearSelection()
        Me.lstconnection.Items.FindByText(Me.LoadedConnection).Selected = True


        Me.LoadedProcedureName = myProcedure.NomeProcedure
        Me.txtprocname.Text = myProcedure.NomeProcedure
        Me.txtAttachmentAlias.Text = myProcedure.AliasAnexo

        ' The parameter list is read again from the database, and saved values are then merged
        ' into it.
        Dim procParams As DataTable = Me.LoadProcedure

        Dim myConfig As List(Of ProcedureConfig) = Domain.Procedure.SetParameters(myProcedure.Parametros)

        If (myConfig Is Nothing) Then
            myConfig = New List(Of ProcedureConfig)
        End If

        Library.Trace.Write("PROCEDURE", $"Parametros Retornados : {myConfig.Count}")

        If (myConfig IsNot Nothing AndAlso myConfig.Any) Then
            For Each dConfig As ProcedureConfig In myConfig
                ' In manual mode every saved parameter is added as a new row, with its name and
                ' type split from "name þ type þ". Otherwise the values go onto the matching row,
                ' and saved parameters the procedure no longer has are dropped.
                If (Me.btnAddParam.Visible) Then
                    Dim myRow = procParams.NewRow
                    myRow("Parameter_name") = dConfig.ParamName.Split("þ")(0)
                    myRow("Type") = dConfig.ParamName.Split("þ")(1)
                    myRow("Parameter_value") = dConfig.ParamValue
                    myRow("Parameter_testvalue") = dConfig.ParamTestValue
                    procParams.Rows.Add(myRow)
                Else
                    Dim myDataRow = Me.GetDataRow(dConfig.ParamName.Split("þ")(0), procParams)
                    If (myDataRow IsNot Nothing) Then
                        myDataRow("Parameter_value") = dConfig.ParamValue
                        myDataRow("Parameter_testvalue") = dConfig.ParamTestValue
                    End If
                End If
            Next
        End If

        ' In manual mode the merged table becomes the editable source, so that later adds and
        ' deletes work on it.
        If (Me.btnAddParam.Visible) Then
            Me.DynamicParameters = procParams
        End If

        ' The table is bound again even when LoadProcedure already bound it, so the merged values
        ' appear in the repeater.
        Me.repParams.DataSource = procParams
        Me.repParams.DataBind()

    End Sub


#End Region

End Class
End Namespace
