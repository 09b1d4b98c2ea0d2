' Edits the name and call parameters of a subprocess step in a workflow process, identified by the
' page's ItemId. On first load it fills labels from the glossary and loads the stored subprocess,
' listing its semicolon-separated parameters sorted and without IDTEXT. The add and delete
' handlers change only the list box across postbacks, and nothing is stored until OK. On OK the
' list becomes a parameter string that starts with IDTEXT, the subprocess is created or updated,
' and the matching activity gets the same name, an upper-cased alias and an XML-like attachment
' format built from the parameters.
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Objects

Public Class SubProcessStart1
    Inherits DrataVia.WFWorkflow.Services.UI.ComponentEditorFactory

    Public Overrides ReadOnly Property ModuloGuid As String
        Get
            Return "E673CA71-CA02-48F4-9FAF-701B880E39E2"
        End Get
    End Property

    ''' <summary>
    ''' This runs only on the first request, because reloading on a postback would overwrite list
    ''' edits the user has not saved yet.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not Me.IsPostBack Then
            TrataRegionalization()
            RecuperaItem()
        End If
    End Sub

    Private Sub TrataRegionalization()
        lblnome1.Text = DrataVia.Globalization.Glossary.GetText("name", Nothing)
        btnok.Text = DrataVia.Globalization.Glossary.GetText("ok", Nothing)
        btncancel.Value = DrataVia.Globalization.Glossary.GetText("cancel", Nothing)
        btncancel.Attributes.Add("onclick", "CancelEdit();")

        lblFields1.Text = MngGlossary.GetText("callparams")

        obrnome.ErrorMessage = DrataVia.Globalization.Glossary.GetText("required", Nothing)
        vlField.ErrorMessage = MngGlossary.GetText("paramfmt")
    End Sub

    Private Sub RecuperaItem()
        Dim component As Objects.SubProcess
        component = DrataVia.WFWorkflow.Services.Processo.Configuration.SubProcess.GetInfo(Me.ItemId)

        If component IsNot Nothing Then
            txtnome.Text = component.Titulo
            If Not String.IsNullOrWhiteSpace(component.Parameters) Then
                Dim lst As New List(Of String)()
                lst.AddRange(component.Parameters.Split(";"c))
                ' IDTEXT is hidden because GetParamStr always puts it first when saving, so the
                ' user can neither remove it nor add it twice. For example, "IDTEXT;b;a;" shows as
                ' a, b.
                lstFields.DataSource = From p In lst Where Not String.IsNullOrWhiteSpace(p.ToString) AndAlso p.ToUpper <> "IDTEXT" Select p Order By p.ToString
                lstFields.DataBind()
            End If
        End If
    End Sub

    Protected Sub btnok_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnok.Click
        Try

            Dim component As New Objects.SubProcess
            With component
                .CallAtividade = 0
                .AtividadeId = Me.ItemId
                .ProcessoId = Me.ProcessId
                .Titulo = txtnome.Text
                .Parameters = GetParamStr()
            End With

            ' A fresh object is always built, and whether a stored record exists for this ItemId
            ' decides between Update and Create.
            If DrataVia.WFWorkflow.Services.Processo.Configuration.SubProcess.GetInfo(Me.ItemId) IsNot Nothing Then
                DrataVia.WFWorkflow.Services.Processo.Configuration.SubProcess.Update(component)
            Else
                DrataVia.WFWorkflow.Services.Processo.Configuration.SubProcess.Create(component)
            End If

            Dim activity As Atividade = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(Me.ItemId)
            ' If no activity is found, the subprocess stays saved but the window closes without
            ' updating any activity.
            If activity Is Nothing OrElse activity.Id < 1 Then
                CancelWindow()
                Exit Sub
            End If
            activity.Nome = txtnome.Text
            activity.FormatoAnexo = GetFormatoAnexo(component)
            activity.AliasAnexo = ClearStr(txtnome.Text)
            DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.Update(activity)

            CloseAndRefresh()
        Catch dupalias As Objects.SubProcess.DuplicateAlias
            ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", String.Format("alert('{0}');", MngGlossary.GetText("errdupsubp")), True)
        Catch ex As Exception
            ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", "alert('" & String.Format(Globalization.Glossary.GetText("errupdatem", Nothing), MngGlossary.GetText("subprocess")) & "');", True)
        End Try
    End Sub

    Private Function GetParamStr() As String
        Dim s As New System.Text.StringBuilder
        ' With the list a, b this returns "IDTEXT;a;b;", including a trailing semicolon. With an
        ' empty list it returns "IDTEXT;".
        s.Append("IDTEXT;")
        For i As Integer = 0 To lstFields.Items.Count - 1
            s.AppendFormat("{0};", lstFields.Items(i).Text)
        Next

        Return s.ToString
    End Function

    Private Function ClearStr(ByVal itemText As String) As String
        Return DrataVia.Library.Text.ClearString(itemText).ToUpper
    End Function

    Private Function GetFormatoAnexo(ByVal callInfo As Objects.SubProcess) As String
        If callInfo Is Nothing Then Return String.Empty

        Dim sb As New System.Text.StringBuilder()
        ' The root element is named after the cleaned, upper-cased title, and SPID is added ahead
        ' of the stored parameters. For Parameters "IDTEXT;a;" the children are SPID, IDTEXT and
        ' A, each with sourcepath TITLE/ITEM/@NAME.
        sb.AppendFormat("<{0}>", ClearStr(callInfo.Titulo))
        sb.AppendLine()

        Dim listparams As New List(Of String)
        listparams.Add("SPID")
        listparams.AddRange(callInfo.Parameters.Split(";"c))

        For i As Integer = 0 To listparams.Count - 1
            ' This check skips the empty entry that the trailing semicolon leaves after Split.
            If Not String.IsNullOrWhiteSpace(listparams(i)) Then
                sb.AppendFormat("<{0} type=""A"" pkey=""0"" sourcepath=""{1}/ITEM/@{2}"" />", ClearStr(listparams(i)), ClearStr(callInfo.Titulo), ClearStr(listparams(i)))
                sb.AppendLine()
            End If
        Next
        sb.AppendFormat("</{0}>", DrataVia.Library.Text.ClearString(callInfo.Titulo).ToUpper)

        Return sb.ToString
    End Function

    Private Sub imgDelField_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles imgDelField.Click
        ' The loop walks backwards so that removing an item does not shift the indexes of items it
        ' has not visited yet.
        For i As Integer = lstFields.Items.Count - 1 To 0 Step -1
            If lstFields.Items(i).Selected AndAlso lstFields.Items(i).Text <> "IDTEXT" Then
                lstFields.Items.RemoveAt(i)
            End If
        Next
    End Sub

    Private Sub imgAddField_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles imgAddField.Click
        If Not String.IsNullOrWhiteSpace(txtfield.Text) Then
            ' The text is cleaned and upper-cased before comparing, so variants that clean to
            ' IDTEXT are rejected as well.
            If ClearStr(txtfield.Text) = "IDTEXT" Then
                ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", String.Format("alert('{0}');", MngGlossary.GetText("errdupparam")), True)
                Return
            End If
            For i As Integer = 0 To lstFields.Items.Count - 1
                ' Both sides go through ClearString before comparing, so entries that differ only
                ' in what ClearString removes count as duplicates.
                If DrataVia.Library.Text.ClearString(lstFields.Items(i).Text) = DrataVia.Library.Text.ClearString(txtfield.Text) Then
                    ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", String.Format("alert('{0}');", MngGlossary.GetText("errdupparam")), True)
                    Return
                End If
            Next

            Dim added As Boolean = False
            For i As Integer = 0 To lstFields.Items.Count - 1
                ' The new text goes in before the first item that compares greater, which keeps
                ' the list sorted; if there is none, it is appended. For example, with items a, c
                ' the new b is inserted at index 1.
                If lstFields.Items(i).Text > txtfield.Text Then
                    lstFields.Items.Insert(i, txtfield.Text)
                    added = True
                    Exit For
                End If
            Next
            If Not added Then
                lstFields.Items.Add(txtfield.Text)
            End If

            txtfield.Text = String.Empty
        End If
    End Sub
End Class
