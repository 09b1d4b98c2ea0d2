' Edits the setup of one workflow activity, Me.ItemId, which ties a child control of a parent form
' to the form that control shows. On the first request the parent combo is filled from the form
' list and from the process's attachment activities, and any saved FORMCHILD record for the item
' is selected again. Choosing a parent then fills the child combo from that parent's XML
' configuration. Each child option value joins the parent alias, an optional activity id, the
' control node name and the Facade text with underscores, and btnok_Click splits it back apart to
' save the FORMCHILD record. After saving, the child form's attachment format XML is built by
' reflection and written to this activity and to the activities of the other FORMCHILD records for
' the same child form.
Imports System.Linq
Imports System.Reflection
Imports System.Xml
Imports System.Web.UI.WebControls
Imports Telerik.Web.UI
Imports DrataVia.Monitoring
Imports DrataVia.Providers
Imports DrataVia.SelbeRa.Management
Imports DrataVia.SelbeRa.Toolbox
Imports DrataVia.SelbeRa.Toolbox.Entity
Imports DrataVia.SelbeRa.Toolbox.Web.UI
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services.UI
Imports ActivityConfiguration = DrataVia.WFWorkflow.Services.Processo.Configuration
Imports ModuleConfiguration = DrataVia.WFWorkflow.Services.Configuration


Partial Public Class WFFormChild
    Inherits ComponentEditorFactory

#Region "Members"

#Region "Objects"

    ''' <summary>
    ''' One entry of the parent combo, kept in ViewState and so marked Serializable. Value is a form
    ''' alias or alias_activityId. IsContext is true when the item carried the FormContext icon, and
    ''' that hides the automatic code field.
    ''' </summary>
    <Serializable()>
    Private Class FormItem
        Public Property Text As String
        Public Property Value As String
        Public Property IsContext As Boolean
    End Class

    ''' <summary>
    ''' Child combo entry: Text is the node's Apelido and Value is the composite
    ''' parentAlias_nodeName_facade string that btnok_Click parses.
    ''' </summary>
    <Serializable()>
    Private Class ChildItem
        Public Property Text As String
        Public Property Value As String

        Public Sub New(text As String, value As String)
            Me.Text = text
            Me.Value = value
        End Sub
    End Class

#End Region

#End Region

#Region "Properties"

#Region "IComponentEditor"

    ''' <summary>
    ''' Fixed identifier of the module this editor belongs to, exposed through the base
    ''' ComponentEditorFactory.
    ''' </summary>
    Public Overrides ReadOnly Property ModuloGuid As String
        Get
            Return "E3DFBF27-FD95-48E1-869B-5221974E70A8" 'WorkFlow
        End Get
    End Property

#End Region

#Region "Parent"

    ''' <summary>
    ''' Module GUID passed to Atividade.List in GetFormsListRad to pick the process activities whose
    ''' attachment aliases mark parent forms.
    ''' </summary>
    Private ReadOnly Property ParentFormModuleGuid As String
        Get
            Return "3AAA48DC-9426-4270-9B3B-407C8C094769"
        End Get
    End Property

    ''' <summary>
    ''' Cached for the current request only and not kept in ViewState, so each request that reads
    ''' ParentFormModuleId fetches the module once.
    ''' </summary>
    Private Property ParentFormModule As Modulo = Nothing

    ''' <summary>
    ''' Loads the module on first use; if GetInfo returns Nothing, reading Id throws.
    ''' </summary>
    Private ReadOnly Property ParentFormModuleId As Integer
        Get
            If ParentFormModule Is Nothing Then ParentFormModule = ModuleConfiguration.Modulo.GetInfo(Me.ParentFormModuleGuid)
            Return ParentFormModule.Id
        End Get
    End Property

    ''' <summary>
    ''' Request-level cache for AllChildForms; Nothing means ViewState has not been read yet in this
    ''' request.
    ''' </summary>
    Private Property _allChildForms As List(Of ChildItem) = Nothing

    ''' <summary>
    ''' The getter never returns Nothing: a missing ViewState entry becomes a new empty list, which
    ''' is not written back until the setter runs.
    ''' </summary>
    Private Property AllChildForms() As List(Of ChildItem)
        Get
            If Me._allChildForms Is Nothing Then
                Me._allChildForms = Me.ViewState("AllChildForms")
                If Me._allChildForms Is Nothing Then
                    Me._allChildForms = New List(Of ChildItem)
                End If
            End If
            Return Me._allChildForms
        End Get
        Set(ByVal value As List(Of ChildItem))
            Me._allChildForms = value
            Me.ViewState.Add("AllChildForms", value)
        End Set
    End Property

    Private Property _childAlias As String = Nothing

    ''' <summary>
    ''' Read from ViewState once per request; a missing or whitespace-only value becomes
    ''' String.Empty, so callers never see Nothing.
    ''' </summary>
    Private Property ChildAlias() As String
        Get
            If Me._childAlias Is Nothing Then
                Me._childAlias = Me.ViewState("ChildAlias")
                If String.IsNullOrWhiteSpace(Me._childAlias) Then
                    Me._childAlias = String.Empty
                End If
            End If
            Return Me._childAlias
        End Get
        Set(ByVal value As String)
            Me._childAlias = value
            Me.ViewState.Add("ChildAlias", value)
        End Set
    End Property

    ''' <summary>
    ''' Request cache for AllForms; GetFormsListRad fills it directly and then assigns it through
    ''' the setter so the list reaches ViewState.
    ''' </summary>
    Private Property _allForms As List(Of FormItem) = Nothing

    ''' <summary>
    ''' Survives postbacks through ViewState, which is how ddlFormRad_SelectedIndexChanged and
    ''' GetItem find IsContext for a combo value without rebuilding the list.
    ''' </summary>
    Private Property AllForms() As List(Of FormItem)
        Get
            If Me._allForms Is Nothing Then
                Me._allForms = Me.ViewState("AllForms")
                If Me._allForms Is Nothing Then
                    Me._allForms = New List(Of FormItem)
                End If
            End If
            Return Me._allForms
        End Get
        Set(ByVal value As List(Of FormItem))
            Me._allForms = value
            Me.ViewState.Add("AllForms", value)
        End Set
    End Property

#End Region

#End Region

#Region "Methods"

    ''' <summary>
    ''' All loading happens on the first request; later postbacks rely on ViewState for the combos
    ''' and AllForms. GetItem runs only when the parent list was built without an exception.
    ''' </summary>
    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        If Page.IsPostBack = False Then
            TrataRegionalization()
            If GetFormsListRad() Then
                GetItem()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Common labels come from Globalization.Glossary and form-specific ones from the glossary
    ''' wrapper GetText below; the cancel button only gets a client onclick that calls CancelEdit().
    ''' </summary>
    Private Sub TrataRegionalization()
        btnok.Text = Globalization.Glossary.GetText("ok", Nothing)
        btncancel.Value = Globalization.Glossary.GetText("cancel", Nothing)
        btncancel.Attributes.Add("onclick", "CancelEdit();")

        lblFormName.Text = Me.GetText("T92") 'Formulário Pai
        lblChild.Text = Me.GetText("childform") 'Form Filho

    End Sub

    ''' <summary>
    ''' Looks the selected value up in AllForms to learn IsContext. The automatic code box is
    ''' cleared on every change and is shown only for a non-blank, non-context parent.
    ''' </summary>
    Protected Sub ddlFormRad_SelectedIndexChanged(ByVal sender As Object, ByVal e As RadComboBoxSelectedIndexChangedEventArgs) Handles ddlFormRad.SelectedIndexChanged
        Dim info As FormItem = (From l In AllForms Where l.Value.Equals(e.Value) Select l).FirstOrDefault()
        txtFormCodAutomatico.Text = String.Empty
        If info Is Nothing Then
            phFormCodAutomatico.Visible = False
            phChildForm.Visible = False
            PopulateChildCombo(String.Empty)
        Else
            ' PopulateChildCombo sets phChildForm.Visible itself, so its result, not this line,
            ' decides whether the child panel ends up shown; a blank value leaves the panel
            ' hidden.
            phChildForm.Visible = True
            If (String.IsNullOrWhiteSpace(info.Value)) Then
                phFormCodAutomatico.Visible = False
            Else
                phFormCodAutomatico.Visible = Not info.IsContext
            End If
            PopulateChildCombo(info.Value)
        End If
    End Sub

    ''' <summary>
    ''' Saves only when the child panel is visible and a real child is chosen, since "0" is the
    ''' placeholder inserted by PopulateChildCombo; otherwise the window is cancelled.
    ''' </summary>
    Private Sub btnok_Click(sender As Object, e As EventArgs) Handles btnok.Click

        If phChildForm.Visible AndAlso ddlChild.SelectedValue.Equals("0") = False Then
            Dim codigoAutomatico As String = String.Empty
            ' The automatic code is required only when its panel is shown, that is for non-context
            ' parents; an empty code raises a browser alert and leaves the window open.
            If phFormCodAutomatico.Visible Then
                codigoAutomatico = txtFormCodAutomatico.Text
                If String.IsNullOrWhiteSpace(codigoAutomatico) Then
                    Page.ClientScript.RegisterStartupScript(Me.GetType(), "alerta", "alert('Indicar o código automático do formulário principal');", True)
                    Return
                End If
            End If
            'ControlAlias: FMT_fmtfrmItem_3_Form_Rodape
            Dim parentControlName As String = ddlChild.SelectedValue
            'ControlAlias: FMT_fmtfrmItem_3_Form_Rodape
            Dim childFormAlias As String = parentControlName.Substring(parentControlName.LastIndexOf("_") + 1)
            ' Parsing runs from the right. For FMT_3_ChildRodape_Rodape, built from parent FMT_3,
            ' node ChildRodape and Facade Rodape, the last segment Rodape is the child form alias,
            ' then ChildRodape the control name, then 3 the parent activity and FMT the parent
            ' form alias. This relies on the node name and the Facade text holding no underscore.
            parentControlName = parentControlName.Substring(0, parentControlName.LastIndexOf("_"))
            'ControlAlias: FMT_fmtfrmItem_3
            Dim parentFacadeName As String = parentControlName.Substring(parentControlName.LastIndexOf("_") + 1)
            parentControlName = parentControlName.Substring(0, parentControlName.LastIndexOf("_"))
            'ControlAlias: FMT
            Dim pos As Integer = parentControlName.LastIndexOf("_")
            Dim parentFormAlias As String = String.Empty
            Dim parentActivity As String = String.Empty
            ' With no underscore left, the parent is a plain form alias without an activity, which
            ' matches the non-multiple case below.
            If pos > -1 Then
                parentActivity = parentControlName.Substring(pos + 1)
                parentFormAlias = parentControlName.Substring(0, pos)
            Else
                parentFormAlias = parentControlName
            End If

            ' FORMCHILD records use the activity's ItemId as their key; a missing record, or one
            ' with Id 0, is replaced by a new one and inserted below with Id set to ItemId.
            Dim info As SelbeRa.Structs.FORMCHILD = Management.FormChildWorkflow.GetInfo(Me.ItemId)
            If info Is Nothing OrElse info.Id = 0 Then
                info = New SelbeRa.Structs.FORMCHILD
            End If

            info.ParentFormAlias = parentFormAlias
            ' Activity 0, or no activity, marks a single parent form. Any other value must be
            ' numeric or CInt throws, and it marks a multiple parent, which GetItem turns back
            ' into alias_activity.
            If String.IsNullOrWhiteSpace(parentActivity) OrElse parentActivity.Equals("0") Then
                info.ParentFormActivity = 0
                info.IsParentMultiple = False
            Else
                info.ParentFormActivity = CInt(parentActivity)
                info.IsParentMultiple = True
            End If
            info.ParentControlName = parentFacadeName
            info.ChildFormAlias = childFormAlias
            ' The attachment alias is CHILD_ plus the child form alias, for example CHILD_Rodape;
            ' the activity below gets the same string, cut to 50 characters.
            info.AttachAlias = String.Format("CHILD_{0}", childFormAlias)

            If info.Id > 0 Then
                Management.FormChildWorkflow.Update(info)
            Else
                info.Id = Me.ItemId
                Management.FormChildWorkflow.Add(info)
            End If

            ' The FORMCHILD record is already saved at this point, so the returns below that skip
            ' CloseAndRefresh keep that save.
            Dim FormInfo As SelbeRa.Structs.ValueObjects.Formulario = Management.ORMForm.GetInfobyAlias(childFormAlias)
            If FormInfo IsNot Nothing Then
                If FormInfo.Id >= 1 Then
                    ' The whole composite child value becomes the root element name of the format
                    ' XML.
                    Dim AttFormatoAnexo As String = Me.GetFormatoAnexo(FormInfo, ddlChild.SelectedValue)
                    If String.IsNullOrEmpty(AttFormatoAnexo) Then
                        Return
                    End If

                    Dim inf As Atividade = ActivityConfiguration.Atividade.GetInfo(Me.ItemId)
                    ' A missing activity cancels the window even though the FORMCHILD row was
                    ' written above.
                    If inf Is Nothing OrElse inf.Id < 1 Then
                        MyBase.CancelWindow()
                        Return
                    End If
                    ' Stored under CodigoAutomatico, the key GetItem reads back with
                    ' LeConfiguracao; for context parents an empty string is stored.
                    inf.GravaConfiguracao("CodigoAutomatico", codigoAutomatico)
                    inf.AliasAnexo = info.AttachAlias
                    If inf.AliasAnexo.Length > 50 Then
                        inf.AliasAnexo = inf.AliasAnexo.Substring(0, 50)
                    End If
                    inf.FormatoAnexo = AttFormatoAnexo
                    ' The name is SubForm plus the child's display text, cut to 30 characters, so
                    ' at most 22 characters of the text remain after the 8-character prefix.
                    inf.Nome = String.Format("SubForm {0}", ddlChild.SelectedItem.Text)
                    If inf.Nome.Length > 30 Then
                        inf.Nome = inf.Nome.Substring(0, 30)
                    End If

                    ActivityConfiguration.Atividade.Update(inf)

                    ' Each FORMCHILD record listed for the same child form alias whose activity
                    ' exists gets the new format, so those sub-form activities share one
                    ' attachment layout.
                    Dim Children = Management.FormChildWorkflow.List(childFormAlias)
                    If Children IsNot Nothing AndAlso Children.Any() Then
                        For i As Integer = 0 To Children.Count - 1
                            Dim inf2 As Atividade = ActivityConfiguration.Atividade.GetInfo(Children(i).Id)
                            If inf2 IsNot Nothing AndAlso inf2.Id > 0 Then
                                inf2.FormatoAnexo = AttFormatoAnexo
                                ActivityConfiguration.Atividade.Update(inf2)
                            End If
                        Next
                    End If
                    ' The window closes only when the child form is found with Id of 1 or more
                    ' and its attachment format is built.
                    ' Otherwise it stays open with no message.
                    MyBase.CloseAndRefresh()
                End If
            End If
        Else
            MyBase.CancelWindow()
        End If

    End Sub

    ''' <summary>
    ''' Clears the child combo and hides its panel. For a non-blank parent it then lists the
    ''' children of the first Objetos element whose names contain CHILD and whose Facade is not
    ''' blank. The placeholder "0" is inserted at the top in every case, including a blank parent.
    ''' </summary>
    Private Sub PopulateChildCombo(parentAlias As String)
        ddlChild.Items.Clear()
        ddlChild.ClearSelection()
        phChildForm.Visible = False
        If String.IsNullOrWhiteSpace(parentAlias) = False Then
            Dim allChildren As New List(Of ChildItem)
            ' Only the text before the first underscore is used to load the XML config, so FMT_3
            ' reads FMT's configuration while the option values keep the full FMT_3.
            Dim pos As Integer = parentAlias.IndexOf("_")
            Dim parentFormAlias As String = parentAlias
            If pos > -1 Then
                parentFormAlias = parentAlias.Substring(0, pos)
            End If
            Try
                Dim xmlDoc As XmlDocument = Management.Tools.FormConfiguration.GetXmlConfig(parentFormAlias)
                If xmlDoc IsNot Nothing Then
                    Dim lstObjetos As XmlNodeList = xmlDoc.SelectNodes("*/Objetos")
                    If lstObjetos IsNot Nothing AndAlso lstObjetos.Count > 0 Then
                        For Each child As XmlNode In lstObjetos(0).ChildNodes
                            If child.Name.ToUpper.Contains("CHILD") Then
                                If child.Item("Facade") IsNot Nothing Then
                                    If String.IsNullOrWhiteSpace(child.Item("Facade").InnerText) = False Then
                                        '"FMT_fmtfrmItem_3_Form_Rodape"
                                        Dim displayText As String = String.Format("{0}_{1}_{2}", parentAlias, child.Name, child.Item("Facade").InnerText)
                                        ' A matching node without an Apelido element throws here;
                                        ' the catch logs it, and the children gathered before it
                                        ' are still listed.
                                        allChildren.Add(New ChildItem(child.Item("Apelido").InnerText, displayText))
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
            Catch ex As Exception
                Monitoring.Events.Raise(Monitoring.EventTypes.ErrorEvent, "WFFormChild.PopulateChildCombo()", ex.ToString, EventCodes.ImportException, Nothing)
            End Try
            Dim listItems As ListItem() = (From child In allChildren
                                           Select New ListItem() With {.Text = child.Text, .Value = child.Value}).ToArray
            If listItems IsNot Nothing AndAlso listItems.Any Then
                ddlChild.Items.AddRange(listItems)
            End If
            ' The panel is shown even when no child was found, leaving only the placeholder.
            phChildForm.Visible = True
        End If
        ddlChild.Items.Insert(0, New ListItem(Globalization.Glossary.GetText("msgselect", Nothing), "0"))
    End Sub

    Private Function GetText(ByVal itemAlias As String) As String
        Return Management.MngGlossary.GetText(itemAlias)
    End Function

    ''' <summary>
    ''' Builds the parent combo in two passes. Any exception returns False without logging, which
    ''' makes Page_Load skip GetItem. auxOptionValues holds the values already added, and
    ''' contextOptionValues holds the aliases whose configuration has no child control, so either
    ''' pass skips those at once.
    ''' </summary>
    Private Function GetFormsListRad() As Boolean
        Try

            Dim itemsCollection As New RadComboBoxItemCollection(ddlFormRad)
            Dim lstItems As New List(Of RadComboBoxItem)
            Dim auxOptionValues = New List(Of String)
            Dim contextOptionValues = New List(Of String)
            Dim newItem As RadComboBoxItem
            Dim listaFormularios = Management.ORMForm.List
            ' Activities of the current process in the parent form module; their AliasAnexo values
            ' decide which forms get the context icon.
            Dim listAnexos As IEnumerable(Of Atividade) = ActivityConfiguration.Atividade.List(Me.ProcessId, "", Me.ParentFormModuleGuid, Nothing)

            If listaFormularios IsNot Nothing Then

                For it As Integer = 0 To listaFormularios.Count - 1
                    Dim tempFormValue As String = listaFormularios.ElementAt(it).Apelido
                    ' Each alias is checked once; ExistsChildControl reads the XML config, so
                    ' skipping known aliases avoids repeated reads.
                    If auxOptionValues.Contains(tempFormValue) = False AndAlso contextOptionValues.Contains(tempFormValue) = False Then

                        If ExistsChildControl(tempFormValue) = False Then
                            contextOptionValues.Add(tempFormValue)
                            Continue For
                        End If

                        ' A form gets FormContext when some activity's AliasAnexo equals its
                        ' alias, ignoring case, and FormNonContext otherwise; that icon later
                        ' becomes FormItem.IsContext.
                        Dim icon As String = "/WFResources/Common/Images/icons/FormContext.png"
                        Dim FormTitle As String = listaFormularios.ElementAt(it).Titulo

                        Dim activityFound As Atividade = Nothing
                        If listAnexos IsNot Nothing Then
                            activityFound = (From l In listAnexos
                                             Where l.AliasAnexo IsNot Nothing AndAlso l.AliasAnexo.Equals(tempFormValue, StringComparison.InvariantCultureIgnoreCase)
                                             Select l).FirstOrDefault
                        End If
                        If activityFound Is Nothing Then
                            icon = "/WFResources/Common/Images/icons/FormNonContext.png"
                        End If

                        newItem = New RadComboBoxItem(FormTitle, tempFormValue)
                        newItem.ImageUrl = icon

                        auxOptionValues.Add(tempFormValue)
                        lstItems.Add(newItem)

                    End If
                Next
            End If

            If listAnexos IsNot Nothing Then

                ' Second pass: activities with a blank AliasAnexo are added as alias_AtividadeId
                ' entries, titled with the activity name and always given the context icon; for
                ' example form FMT on activity 3 gives FMT_3.
                Dim sublist = (From l In listAnexos
                               Where l.AliasAnexo Is Nothing OrElse String.IsNullOrWhiteSpace(l.AliasAnexo)
                               Select l)
                For it As Integer = 0 To sublist.Count - 1
                    ' The form configuration is fetched by activity Id with 0 as the second
                    ' argument; a Nothing result skips the activity.
                    Dim inf As SelbeRa.Structs.confFormularioWorkFlow = New SelbeRa.Management.DLFormularioWorkFlow().GetInfo(sublist.ElementAt(it).Id, 0)
                    If inf IsNot Nothing Then

                        If contextOptionValues.Contains(inf.Apelido) Then
                            Continue For
                        End If

                        If ExistsChildControl(inf.Apelido) = False Then
                            contextOptionValues.Add(inf.Apelido)
                            Continue For
                        End If

                        Dim tempFormValue As String = String.Format("{0}_{1}", inf.Apelido, inf.AtividadeId)
                        Dim icon As String = "/WFResources/Common/Images/icons/FormContext.png"
                        Dim FormTitle As String = sublist.ElementAt(it).Nome

                        If auxOptionValues.Contains(tempFormValue) = False Then
                            newItem = New RadComboBoxItem(FormTitle, tempFormValue)
                            newItem.ImageUrl = icon

                            auxOptionValues.Add(tempFormValue)
                            lstItems.Add(newItem)
                        End If

                    End If
                Next
            End If
            ' The placeholder with value "" goes first and the other items are sorted by title.
            ' AllForms gets entries only when at least one form was found, so with none it stays
            ' empty and lacks the placeholder.
            Me._allForms = New List(Of FormItem)
            itemsCollection.Add(New RadComboBoxItem(Globalization.Glossary.GetText("msgselect", Nothing), ""))
            If lstItems.Any Then
                itemsCollection.AddRange((From x As RadComboBoxItem In lstItems Order By x.Text).ToList)
                For indexRad As Integer = 0 To itemsCollection.Count - 1
                    ' The substring test tells the icons apart because FormNonContext.png does not
                    ' contain FormContext.png.
                    Me._allForms.Add(New FormItem() With {.IsContext = itemsCollection.ElementAt(indexRad).ImageUrl.Contains("FormContext.png"),
                                                          .Text = itemsCollection.ElementAt(indexRad).Text,
                                                          .Value = itemsCollection.ElementAt(indexRad).Value})
                Next
            End If
            ' Assigning through the setter stores the list in ViewState for later postbacks.
            Me.AllForms = Me._allForms
            ddlFormRad.DataTextField = "Text"
            ddlFormRad.DataValueField = "Value"
            ' The combo is bound to the prepared item collection, using its Text and Value as the
            ' display and value fields.
            ddlFormRad.DataSource = itemsCollection
            ddlFormRad.DataBind()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True as soon as any child of the first Objetos element has a name containing CHILD,
    ''' in any case. A missing config, a missing Objetos element or any exception, which is logged,
    ''' gives False, and that keeps the form out of the parent list.
    ''' </summary>
    Private Function ExistsChildControl(ByVal formAlias As String) As Boolean
        Try
            Dim xmlDoc As XmlDocument = Management.Tools.FormConfiguration.GetXmlConfig(formAlias)
            If xmlDoc IsNot Nothing Then
                Dim lstObjetos As XmlNodeList = xmlDoc.SelectNodes("*/Objetos")
                If lstObjetos IsNot Nothing AndAlso lstObjetos.Count > 0 Then
                    For Each child As XmlNode In lstObjetos(0).ChildNodes
                        If child.Name.ToUpper.Contains("CHILD") Then
                            Return True
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.ErrorEvent, "WFFormChild.GetFormsList()", ex.ToString, EventCodes.ImportException, Nothing)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Restores the saved configuration for ItemId into the controls. It must run after
    ''' GetFormsListRad, since it selects from ddlFormRad and looks up AllForms. With no saved
    ''' FORMCHILD it leaves everything unselected and still returns True; exceptions are logged as
    ''' warnings and return False.
    ''' </summary>
    Private Function GetItem() As Boolean
        Try
            ddlFormRad.ClearSelection()
            ddlChild.ClearSelection()
            phChildForm.Visible = False

            Dim active As FormItem = Nothing

            Dim parentAlias As String

            Dim inf As SelbeRa.Structs.FORMCHILD = SelbeRa.Management.FormChildWorkflow.GetInfo(Me.ItemId)
            Dim formWk As Atividade = ActivityConfiguration.Atividade.GetInfo(Me.ItemId)
            If inf Is Nothing Then Return True
            parentAlias = inf.ParentFormAlias
            ' Rebuilds the combo value: a multiple parent FMT with activity 3 becomes FMT_3, the
            ' same format that btnok_Click splits apart.
            If inf.IsParentMultiple Then
                parentAlias = parentAlias & String.Concat("_", inf.ParentFormActivity)
            End If
            If ddlFormRad.Items.FindItemByValue(parentAlias) IsNot Nothing Then
                active = (From l In AllForms Where l.Value.Equals(parentAlias) Select l).FirstOrDefault
                ddlFormRad.Items.FindItemByValue(parentAlias).Selected = True
            End If

            ' The child combo is rebuilt for the restored parent. The saved option is then rebuilt
            ' as parentAlias_ParentControlName_ChildFormAlias and is selected only if the parent's
            ' config still lists it.
            If active IsNot Nothing Then
                PopulateChildCombo(parentAlias)

                Dim childOption As String = String.Format("{0}_{1}_{2}", parentAlias, inf.ParentControlName, inf.ChildFormAlias)
                If ddlChild.Items.FindByValue(childOption) IsNot Nothing Then
                    ddlChild.Items.FindByValue(childOption).Selected = True
                    phChildForm.Visible = True

                    ' The saved automatic code is shown only for non-context parents and only when
                    ' the activity exists; when the setting is absent the box is left empty.
                    If active.IsContext = False AndAlso formWk IsNot Nothing Then
                        txtFormCodAutomatico.Text = formWk.LeConfiguracao(Of String)("CodigoAutomatico", String.Empty)
                        phFormCodAutomatico.Visible = True
                    End If

                End If

            End If

            Return True

        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.WarningEvent, "WFFormChild.GetItem()", ex.ToString, EventCodes.ImportException, Nothing)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds the attachment format XML for the child form: a root element named rootXmlElement
    ''' holds one element per public property of the form's value object, each with type, pkey,
    ''' sourcepath and controltype attributes. Any failure is logged and returns String.Empty, which
    ''' btnok_Click treats as a reason to stop without closing.
    ''' </summary>
    Private Function GetFormatoAnexo(FormInfo As SelbeRa.Structs.ValueObjects.Formulario, rootXmlElement As String) As String
        Try
            Dim document As New XmlDocument()
            Dim ValueType As String = String.Empty
            Dim ControlSrcType As String = String.Empty
            ' Path of the form's ProtoType.ascx, loaded below only to get its value object type;
            ' the config file comes from the same directory helper called with True as its last
            ' argument.
            Dim formPath As String = Ferramentas.Diretorios.GetPathName(FormInfo.PortalId, FormInfo.AreaId, FormInfo.Id, DataTools.CurrentUserId(), False) & FormInfo.Apelido & "ProtoType.ascx"
            Dim FormatoElemento As String = rootXmlElement

            ' Node root
            document.AppendChild(document.CreateElement(FormatoElemento))

            Dim DocConfig As XmlDocument = New XmlDocument()
            DocConfig.Load(Ferramentas.Diretorios.GetPathName(FormInfo.PortalId, FormInfo.AreaId, FormInfo.Id, DataTools.CurrentUserId(), True) & "XmlConfig.xml")
            'Carrega controle.... Seria interessante se tivéssemos o RawValueObject aqui... logo.... estou carregando o valueobject para poder pegar a classe por reflection.
            Dim pInfos As PropertyInfo() = CObj(MyBase.LoadControl(formPath)).CloneValueObject.GetType.GetProperties

            For Each pInfo As PropertyInfo In pInfos
                ControlSrcType = String.Empty
                Dim propName As String = pInfo.Name
                ' Finds the Objetos child whose Apelido equals the property name, comparing with
                ' case; a node lacking Apelido throws and ends the whole method through the catch.
                Dim lstXmlConfig As XmlNodeList = DocConfig.SelectSingleNode("//Objetos").ChildNodes
                Dim actualNode As XmlNode = Nothing
                For i As Integer = 0 To lstXmlConfig.Count - 1
                    Dim aliasNode As String = lstXmlConfig(i)("Apelido").InnerText
                    If propName = aliasNode Then
                        actualNode = lstXmlConfig(i)
                        Exit For
                    End If
                Next
                ' On Oracle providers the sourcepath attribute uses the upper-cased property name,
                ' while the element name keeps its original case.
                Select Case DataTools.GetProviderType
                    Case Providers.ConnectionStringProvider.ProviderTypes.Oracle, Providers.ConnectionStringProvider.ProviderTypes.OracleOdbc
                        propName = propName.ToUpper
                    Case Else
                End Select

                ' Upload controls are text with controltype FILEUPLOAD, and PARENTGUID, in any
                ' case, is text. Other properties are typed by TypeCode, with Boolean counted as a
                ' number. ControlSrcType is reset for each property, and every branch overwrites
                ' ValueType.
                If actualNode IsNot Nothing AndAlso actualNode.Name.ToUpper.StartsWith("UPLOAD") Then
                    ControlSrcType = "FILEUPLOAD"
                    ValueType = "A"
                ElseIf pInfo.Name.ToUpper.Equals("PARENTGUID") Then
                    ValueType = "A"
                Else
                    Select Case Type.GetTypeCode(pInfo.PropertyType)
                        Case TypeCode.DateTime
                            ValueType = "D" 'Date
                        Case TypeCode.Boolean, TypeCode.Decimal, TypeCode.Double, TypeCode.Int16, TypeCode.Int32, TypeCode.Int64, TypeCode.UInt16, TypeCode.UInt32, TypeCode.UInt64
                            ValueType = "N" 'Number
                        Case Else
                            ValueType = "A"
                    End Select
                End If

                ' Node field
                document(FormatoElemento).AppendChild(document.CreateElement(pInfo.Name))
                document(FormatoElemento)(pInfo.Name).Attributes.Append(document.CreateAttribute("type"))
                document(FormatoElemento)(pInfo.Name).Attributes("type").Value = ValueType
                ' A property counts as a key when it carries the Entity IsPK attribute, inherited
                ' ones included.
                Dim IsPk As Boolean = (pInfo.GetCustomAttributes(GetType(Entity.Attribute.IsPK), True).Length > 0)
                ' Node field
                document(FormatoElemento)(pInfo.Name).Attributes.Append(document.CreateAttribute("pkey"))
                document(FormatoElemento)(pInfo.Name).Attributes("pkey").Value = IIf(IsPk, "1", "0")
                ' Node field
                document(FormatoElemento)(pInfo.Name).Attributes.Append(document.CreateAttribute("sourcepath"))
                document(FormatoElemento)(pInfo.Name).Attributes("sourcepath").Value = FormatoElemento & "/Item/@" & propName

                ' Node field
                document(FormatoElemento)(pInfo.Name).Attributes.Append(document.CreateAttribute("controltype"))
                document(FormatoElemento)(pInfo.Name).Attributes("controltype").Value = ControlSrcType

            Next

            Return document.OuterXml

        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.ErrorEvent, "WFFormChild.GetFormatoAnexo()", ex.ToString, EventCodes.ImportException, Nothing)
            Return String.Empty
        End Try

    End Function

#End Region

End Class
