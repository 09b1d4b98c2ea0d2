' Configures a message built from a workflow form. Setting ProcessId lists the process's form
' activities in ddlForm, each keyed "formAlias|suffix". Choosing a form loads that form's DIV
' names into a checkbox list. MessageConfig reads the choice as a small tagged string with the
' alias, the attachment alias and the checked DIVs; assigning it parses that string and reselects
' them. ProcessId has to be set before MessageConfig is assigned, since reselection only finds
' items that are already listed.
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.SelbeRa.Structs
Imports DrataVia.SelbeRa.Management
Imports Telerik.Web.UI
Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.ValueObjects
Imports System.Web.UI.WebControls
Imports System.Text
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Objects.Execucao
Imports DrataVia.Monitoring
Imports DrataVia.Library
Partial Public Class SelbeRaMSG
    Inherits MessageModule
    Public Overrides Sub ShowMessage(messageConfig As String, itemParams As ItemParametro)

    End Sub

    ''' <summary>
    ''' The list is filled only while ddlForm is empty, so later assignments leave an existing list
    ''' untouched.
    ''' </summary>
    Public Overrides WriteOnly Property ProcessId As Integer
        Set(value As Integer)


            If ddlForm.Items.Count <= 0 Then
                Dim activities As IEnumerable(Of Atividade) = Tools.ListFormActivities(value)
                Dim cformlist = New List(Of String)
                For Each act In activities

                    Dim info = Tools.GetConfigFromActivity(act)
                    ' Activities with no configuration or a blank form alias are skipped.
                    If info IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(info.FormAlias) Then
                        Dim formvalues = String.Empty
                        ' Multiple forms are keyed by activity id, single ones by attachment
                        ' alias. Alias "PED" with activity 42 gives "PED|42"; otherwise it gives
                        ' something like "PED|PED_ANEXO".
                        If info.Multiplo Then
                            formvalues = $"{info.FormAlias}|{act.Id}"
                        Else
                            formvalues = $"{info.FormAlias}|{act.AliasAnexo}"
                        End If

                        If Not String.IsNullOrWhiteSpace(formvalues) Then
                            ' A repeated key is added once, keeping the first activity's name as
                            ' its text.
                            If Not cformlist.Contains(formvalues) Then
                                ddlForm.Items.Add(New ListItem(act.Nome, formvalues))
                                cformlist.Add(formvalues)
                            End If
                        End If
                    End If

                Next
                ' A DropDownList with items reports its first item as selected, so this loads the
                ' DIVs of the first listed form.
                LoadDIV()
            End If
        End Set

    End Property

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        lblformname.Text = MngGlossary.GetText("T92")
        lblseldiv.Text = MngGlossary.GetText("seldiv")
    End Sub

    ''' <summary>
    ''' Looks up the form from the alias before "|" for the current user and rebuilds cblDIV with
    ''' every DIV unchecked. The panel is hidden when the form has no DIVs. With no selection, the
    ''' list is left as it was.
    ''' </summary>
    Sub LoadDIV()

        If Not String.IsNullOrWhiteSpace(ddlForm.SelectedValue) Then

            Dim mngform As New DLFormulario
            Dim cform As New confFormulario
            cform = mngform.GetInfo_Apelido(ddlForm.SelectedValue.Split("|")(0), DataTools.CurrentUserId)
            Dim lstDiv As List(Of String) = Global.DrataVia.SelbeRa.Management.Tools.FormConfiguration.GetFormDIVs(cform.Id, True)

            ' Clearing drops the previous form's DIVs and their checked states.
            cblDIV.Items.Clear()

            If lstDiv.Count > 0 Then
                pnlDIV.Visible = True
            Else
                pnlDIV.Visible = False
                Exit Sub
            End If

            For Each r In lstDiv
                Dim li As New ListItem(r, r) With {
                    .Selected = False
                    }
                cblDIV.Items.Add(li)
            Next
        End If

    End Sub

    Private Sub ddlForm_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlForm.SelectedIndexChanged
        LoadDIV()
    End Sub

    Public Overrides Property MessageConfig As String
        Get
            Return GetFormConfig()
        End Get
        Set(value As String)
            SetFormValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Returns Nothing when nothing is selected or the value has no "|". For "PED|42" with DIVs A
    ''' and C checked it returns
    ''' &lt;FORM_MESSAGE&gt;&lt;ALIAS&gt;PED&lt;/ALIAS&gt;&lt;ATTALIAS&gt;42&lt;/ATTALIAS&gt;&lt;DIVS&gt;A;C;&lt;/DIVS&gt;&lt;/FORM_MESSAGE&gt;,
    ''' with a trailing semicolon.
    ''' </summary>
    Private Function GetFormConfig() As String
        If String.IsNullOrWhiteSpace(ddlForm.SelectedValue) Then
            Return Nothing
        Else
            Dim forminfo = ddlForm.SelectedValue.Split("|")
            If forminfo.Count < 2 Then
                Return Nothing
            Else
                Dim formconfig As New StringBuilder
                formconfig.Append("<FORM_MESSAGE>")
                formconfig.Append($"<ALIAS>{forminfo.ElementAt(0)}</ALIAS>")
                formconfig.Append($"<ATTALIAS>{forminfo.ElementAt(1)}</ATTALIAS>")
                formconfig.Append("<DIVS>")
                If cblDIV.Items.Count > 0 Then

                    For c = 0 To cblDIV.Items.Count - 1


                        If cblDIV.Items(c).Selected Then
                            formconfig.Append($"{cblDIV.Items(c).Value};")
                        End If
                    Next
                End If
                formconfig.Append("</DIVS>")
                formconfig.Append("</FORM_MESSAGE>")
                Return formconfig.ToString
            End If
        End If
    End Function
    Private Sub SetFormValue(formConfig As String)

        Dim formalias As String = Text.GetEnclosedContent(formConfig, "<ALIAS>", "</ALIAS>", 0, False)
        Dim attalias As String = formalias
        ' A config without ATTALIAS reuses the alias, so "PED" looks up "PED|PED".
        If formConfig.Contains("ATTALIAS") Then
            attalias = Text.GetEnclosedContent(formConfig, "<ATTALIAS>", "</ATTALIAS>", 0, False)
        End If
        Dim divs As String = Text.GetEnclosedContent(formConfig, "<DIVS>", "</DIVS>", 0, False)

        Dim ddlvalue = formalias & "|" & attalias

        If ddlForm.Items.FindByValue(ddlvalue) IsNot Nothing Then
            ddlForm.ClearSelection()
            ddlForm.Items.FindByValue(ddlvalue).Selected = True
            ' LoadDIV resets every checkbox, so saved DIVs must be checked after it, as below.
            LoadDIV()
        End If

        If Not String.IsNullOrWhiteSpace(divs) Then
            Dim lstdivs As New List(Of String)
            ' The trailing ";" gives an empty last entry, which matches no checkbox and is passed
            ' over.
            lstdivs.AddRange(divs.Split(";"))

            For Each itm In lstdivs
                If cblDIV.Items.FindByValue(itm) IsNot Nothing Then
                    cblDIV.Items.FindByValue(itm).Selected = True
                End If
            Next
        End If

    End Sub

End Class
