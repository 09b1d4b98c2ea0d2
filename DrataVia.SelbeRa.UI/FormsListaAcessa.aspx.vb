' Compiled only when Config is "Normal" or empty, this page edits one control's setting for one
' operation type in a form's XML UI config file. The setting is either a static value from
' listaacesso, stored encrypted in an element named after Tipo, or a data source plus return
' field, stored as DSName_ and DSField_ elements under DSDependent. Page_Load puts the form,
' control and type from the query string into ViewState and looks up the portal and area that
' every file path needs. On first load it sets texts, fills the data-source list and reads the
' saved setting back; chkDynamic switches panels, and Save rewrites the elements and writes the
' file.
#If Config = "Normal" Or Config = "" Then
Imports System.IO
Imports System.Xml
Imports System.Web
Imports DrataVia.SelbeRa.Management
Imports System.Web.UI
Imports DrataVia.SelbeRa.Structs
Imports DrataVia.SelbeRa.Management.MngGlossary
Imports DrataVia.SelbeRa.Management.Ferramentas

Namespace DrataVia.SelbeRa.UI
Public Class FormsListaAcessa
    Inherits System.Web.UI.Page

#Region " Atributos "

    ''' <summary>
    ''' Like PortalID and AreaID, kept as text in ViewState so it survives postbacks; when the key
    ''' is absent the getter returns 0.
    ''' </summary>
    Private Shadows Property FormID() As Integer
        Get
            Dim idForm As Integer
            If ViewState("FormID") IsNot Nothing Then
                idForm = Convert.ToInt32(ViewState("FormID"))
            End If

            Return idForm
        End Get
        Set(ByVal Value As Integer)
            ViewState.Add("FormID", Value.ToString())
        End Set
    End Property

    Private Shadows Property PortalID() As Integer
        Get
            Dim idPortal As Integer
            If ViewState("PortalID") IsNot Nothing Then
                idPortal = Convert.ToInt32(ViewState("PortalID"))
            End If

            Return idPortal
        End Get
        Set(ByVal value As Integer)
            ViewState.Add("PortalID", value.ToString())
        End Set
    End Property

    Private Shadows Property AreaID() As Integer
        Get
            Dim idArea As Integer
            If ViewState("AreaID") IsNot Nothing Then
                idArea = Convert.ToInt32(ViewState("AreaID"))
            End If

            Return idArea
        End Get
        Set(ByVal value As Integer)
            ViewState.Add("AreaID", value.ToString())
        End Set
    End Property

    ''' <summary>
    ''' Tag name of the control element looked up in the config file; empty when not yet set.
    ''' </summary>
    Private Shadows Property Controle() As String
        Get
            Dim controleid As String
            If ViewState("ControleID") IsNot Nothing Then
                controleid = ViewState("ControleID").ToString()
            Else
                controleid = ""
            End If
            Return controleid
        End Get
        Set(ByVal Value As String)
            ViewState.Add("ControleID", Value.ToString())
        End Set
    End Property

    ''' <summary>
    ''' Operation type from the query string; it names the static element and is the suffix of the
    ''' DSName_ and DSField_ elements.
    ''' </summary>
    Private Shadows Property Tipo() As String
        Get
            Dim tipoValue As String
            If ViewState("ControleID") IsNot Nothing Then
                tipoValue = ViewState("Tipo").ToString()
            Else
                tipoValue = ""
            End If

            Return tipoValue
        End Get
        Set(ByVal Value As String)
            ViewState.Add("Tipo", Value.ToString())
        End Set
    End Property


#End Region

#Region " Eventos "

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Re-read on every request, postbacks included; FormID and Controle arrive encrypted,
        ' while Tipo is taken as is.
        FormID = Library.Encryption.DecNumber(Request.QueryString("FormID"))
        Controle = Library.Encryption.DecQueryStr(Request.QueryString("Controle"))
        Tipo = Request.QueryString("Tipo")

        Dim dlForm As New DLFormulario
        Dim infoForm As New confFormulario
        ' Also runs on postbacks, so PortalID and AreaID are always set before any path is built
        ' from them.
        infoForm = dlForm.GetInfo_FormID(FormID, DataTools.CurrentUserId)
        PortalID = infoForm.PortalID
        AreaID = infoForm.AreaID

        ' Only the first load fills and selects controls; after that their state comes back from
        ' ViewState and is not overwritten.
        If Not Page.IsPostBack Then
            TrataRegionalization()
            CheckDynamic()
            LoadConfiguration()
        End If

        ' An expiry in the past plus no-store keeps the browser from showing a cached copy of the
        ' editor.
        Response.Cache.SetExpires(Date.Now.AddMinutes(-1))
        Response.Cache.SetCacheability(HttpCacheability.Private)
        Response.Cache.SetValidUntilExpires(False)
        Response.Cache.SetNoStore()
    End Sub

#End Region

#Region " Métodos Privados "

    Private Sub TrataRegionalization()

        ' Lower-cased, so the title choice ignores case; any type not listed gets the T13 title.
        Select Case Tipo.ToLower
            Case "acessa"
                Page.Title = MngGlossary.GetText("T19")
            Case "edita"
                Page.Title = MngGlossary.GetText("T23")
            Case "exclui"
                Page.Title = MngGlossary.GetText("T135")
            Case Else
                Page.Title = MngGlossary.GetText("T13")
        End Select

        btnSalvar.Text = MngGlossary.GetText("B4")
        btnCancela.Text = MngGlossary.GetText("B2")

        lblParamSel.Text = GetText("T33")
        lblProcSel.Text = GetText("T34")

        chkDynamic.Text = "Utilizar fonte de dados"
    End Sub

    Private Sub chkDynamic_CheckedChanged(sender As Object, e As EventArgs) Handles chkDynamic.CheckedChanged
        CheckDynamic()
    End Sub

    Private Sub dplProcSel_SelectedIndexChanged(sender As Object, e As EventArgs) Handles dplProcSel.SelectedIndexChanged
        PopulaComboParametros()
    End Sub

    Private Sub btnSalvar_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSalvar.Click
        SaveConfiguration()
        ' Both buttons register the same CancelEdit script under one key, so Save closes the
        ' editor the same way Cancel does, after writing the file.
        Page.ClientScript.RegisterStartupScript(Page.GetType(), "ClosePage", "CancelEdit();", True)
    End Sub

    Private Sub btnCancela_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancela.Click
        Page.ClientScript.RegisterStartupScript(Page.GetType(), "ClosePage", "CancelEdit();", True)
    End Sub

    Private Sub LoadConfiguration()
        Dim configPath As String = GetConfigPath()
        Dim configXML As XmlDocument = GetConfigXML(configPath)
        Dim controleElement As XmlElement = GetControlElement(configXML)

        If Not controleElement Is Nothing Then
            Dim tipoElement As XmlElement
            Dim dsDependentElement As XmlElement
            Dim dsNameElement As XmlElement
            Dim dsFieldElement As XmlElement
            ' For Tipo "edita" this looks for an element edita, and under DSDependent for
            ' DSName_edita and DSField_edita.
            tipoElement = GetChildElement(controleElement, Tipo)
            dsDependentElement = GetChildElement(controleElement, "DSDependent")
            dsNameElement = GetChildElement(dsDependentElement, String.Format("DSName_{0}", Tipo))
            dsFieldElement = GetChildElement(dsDependentElement, String.Format("DSField_{0}", Tipo))

            ' A non-empty static value wins over a saved data source; when neither has text the
            ' checkbox keeps its current state.
            If tipoElement IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(tipoElement.InnerText) Then
                chkDynamic.Checked = False
            ElseIf dsFieldElement IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(dsFieldElement.InnerText) Then
                chkDynamic.Checked = True
            End If

            ' Must run before the selections below, because it fills dplProcSel and sets which
            ' panel is visible.
            CheckDynamic()

            If Not chkDynamic.Checked Then
                If tipoElement IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(tipoElement.InnerText) Then
                    listaacesso.SelectedValues = Library.Encryption.DecQueryStr(tipoElement.InnerText)
                Else
                    listaacesso.SelectedValues = String.Empty
                End If
            Else
                ' The saved source is selected only if it is still in the list;
                ' PopulaComboParametros runs first because it refills dplParamSel before the saved
                ' field is matched.
                If dplProcSel.Items.FindByValue(dsNameElement.InnerText) IsNot Nothing Then
                    dplProcSel.ClearSelection()
                    dplProcSel.Items.FindByValue(dsNameElement.InnerText).Selected = True
                    PopulaComboParametros()

                    If dplParamSel.Items.FindByValue(dsFieldElement.InnerText) IsNot Nothing Then
                        dplParamSel.ClearSelection()
                        dplParamSel.Items.FindByValue(dsFieldElement.InnerText).Selected = True
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub SaveConfiguration()
        Dim configPath As String = GetConfigPath()
        Dim configXML As XmlDocument = GetConfigXML(configPath)
        Dim controleElement As XmlElement = GetControlElement(configXML)

        If Not controleElement Is Nothing Then
            Dim tipoElement As XmlElement
            Dim dsDependentElement As XmlElement
            Dim dsNameElement As XmlElement
            Dim dsFieldElement As XmlElement
            ' Old entries for this type are removed before writing, so a save replaces the
            ' setting, and an empty selection clears it.
            tipoElement = GetChildElement(controleElement, Tipo)

            If Not tipoElement Is Nothing Then
                controleElement.RemoveChild(tipoElement)
            End If

            dsDependentElement = GetChildElement(controleElement, "DSDependent")
            dsNameElement = GetChildElement(dsDependentElement, String.Format("DSName_{0}", Tipo))
            dsFieldElement = GetChildElement(dsDependentElement, String.Format("DSField_{0}", Tipo))

            If dsNameElement IsNot Nothing Then
                dsDependentElement.RemoveChild(dsNameElement)
            End If

            If dsFieldElement IsNot Nothing Then
                dsDependentElement.RemoveChild(dsFieldElement)
            End If

            ' When HasValue is False nothing is written back, leaving the type with no setting.
            If HasValue() Then
                If phDynamic.Visible Then
                    If dsDependentElement Is Nothing Then
                        dsDependentElement = configXML.CreateElement("DSDependent")
                    End If

                    dsNameElement = configXML.CreateElement(String.Format("DSName_{0}", Tipo))
                    dsNameElement.InnerText = dplProcSel.SelectedValue
                    dsDependentElement.AppendChild(dsNameElement)
                    dsFieldElement = configXML.CreateElement(String.Format("DSField_{0}", Tipo))
                    dsFieldElement.InnerText = dplParamSel.SelectedValue
                    dsDependentElement.AppendChild(dsFieldElement)
                    ' If DSDependent already existed, AppendChild moves it to the end of the
                    ' control element instead of duplicating it.
                    controleElement.AppendChild(dsDependentElement)
                Else
                    tipoElement = configXML.CreateElement(Tipo)
                    tipoElement.InnerText = Library.Encryption.EncQueryStr(listaacesso.SelectedValues)
                    controleElement.AppendChild(tipoElement)
                End If
            End If

            ' A DSDependent left with no children, for example after clearing the last type, is
            ' dropped.
            If dsDependentElement IsNot Nothing AndAlso dsDependentElement.ChildNodes.Count = 0 Then
                controleElement.RemoveChild(dsDependentElement)
            End If
        End If

        ' The file is written even when the control element was not found, in which case its
        ' content is unchanged.
        configXML.Save(configPath)
    End Sub

    Private Function GetConfigPath() As String
        Return Diretorios.GetPathName(PortalID, AreaID, FormID, DataTools.CurrentUserId(), Diretorios.TipoArquivo.ConfFormUI)
    End Function

    Private Function GetConfigXML(ByVal configPath As String) As XmlDocument
        Dim configXML As New XmlDocument()

        ' XmlDocument.Load throws if the file is missing or not well-formed; no check is made
        ' here.
        configXML.Load(configPath)

        Return configXML
    End Function

    Private Function GetControlElement(ByVal objXml As XmlDocument) As XmlElement
        ' GetElementsByTagName searches all descendants, not only direct children, and the first
        ' match in document order is used.
        Dim nodeList As XmlNodeList = objXml.DocumentElement.GetElementsByTagName(Controle)

        If nodeList.Count > 0 Then
            Return CType(nodeList(0), XmlElement)
        Else
            Return Nothing
        End If
    End Function

    Private Function GetChildElement(ByVal baseElement As XmlElement, ByVal searchName As String) As XmlElement
        ' Returning Nothing for a missing base lets lookups under an absent DSDependent chain
        ' without extra checks.
        If baseElement Is Nothing Then Return Nothing

        Dim nodeList As XmlNodeList = baseElement.GetElementsByTagName(searchName)

        If nodeList.Count > 0 Then
            Return CType(nodeList(0), XmlElement)
        Else
            Return Nothing
        End If
    End Function

    Private Function HasValue() As Boolean
        ' Index 0 holds the placeholder item in both lists, so a real choice is needed in each.
        If phDynamic.Visible Then
            Return dplProcSel.SelectedIndex > 0 AndAlso dplParamSel.SelectedIndex > 0 AndAlso Not String.IsNullOrWhiteSpace(dplProcSel.SelectedValue) AndAlso Not String.IsNullOrWhiteSpace(dplParamSel.SelectedValue)
        ElseIf Not String.IsNullOrWhiteSpace(listaacesso.SelectedValues) Then
            Return Not String.IsNullOrWhiteSpace(listaacesso.SelectedValues)
        Else
            ' Nothing in a Boolean function yields False, so an empty static selection counts as
            ' no value.
            Return Nothing
        End If
    End Function

    Public Sub CheckDynamic()
        PopulaComboProcs()
        ' phDynamic.Visible, not the checkbox, is what HasValue and SaveConfiguration read to pick
        ' the mode.
        phDynamic.Visible = chkDynamic.Checked
        phStatic.Visible = Not chkDynamic.Checked
    End Sub

    Private Sub PopulaComboProcs()
        ' The list is filled once; later calls from CheckDynamic keep the items restored from
        ' ViewState and add no duplicates.
        If dplProcSel.Items.Count <= 0 Then
            Dim dsPath As String
            dsPath = Diretorios.GetPathName(PortalID, AreaID, FormID, DataTools.CurrentUserId(), Diretorios.TipoArquivo.FormuDS)

            If File.Exists(dsPath) Then
                Dim dsXML As New XmlDocument()
                Dim dsList As XmlNodeList
                dsXML.Load(dsPath)

                ' inclui option Selecione
                Dim objRoot As XmlElement = dsXML.DocumentElement
                If objRoot.HasChildNodes Then
                    dsList = objRoot.GetElementsByTagName("DATASOURCE")
                    For i As Integer = 0 To dsList.Count - 1
                        dplProcSel.Items.Add(dsList.Item(i).Attributes("NAME").Value)
                    Next
                    ' The placeholder goes in front after the names are added, and only when the
                    ' root has children; with no data-source file the list stays empty.
                    dplProcSel.Items.Insert(0, MngGlossary.GetText("seldatasource"))
                    dplProcSel.SelectedIndex = 0
                End If

            End If

            ' The mode checkbox shows only when the list has items, so a form without data sources
            ' offers only the static panel.
            chkDynamic.Visible = dplProcSel.Items.Count > 0
        End If
    End Sub

    Private Sub PopulaComboParametros()
        Dim dsPath As String
        Dim objNode As XmlNode
        Dim objField As XmlNode
        Dim dsList As XmlNodeList

        dsPath = Diretorios.GetPathName(PortalID, AreaID, FormID, DataTools.CurrentUserId(), Diretorios.TipoArquivo.FormuDS)

        Dim dsXML As New XmlDocument()
        dsXML.Load(dsPath)

        ' inclui option Selecione
        Dim objRoot As XmlElement = dsXML.DocumentElement

        ' Cleared on every call so switching the source does not mix fields from two sources.
        dplParamSel.Items.Clear()
        Dim actionSelectedValue As String = dplProcSel.SelectedValue

        If objRoot.HasChildNodes Then
            dsList = objRoot.GetElementsByTagName("DATASOURCE")
            For i As Integer = 0 To dsList.Count - 1
                ' Only the first data source whose NAME matches the selected value is used.
                If dsList(i).Attributes("NAME").Value = actionSelectedValue Then
                    For Each objNode In dsList.Item(i).ChildNodes
                        If objNode.Name = "RETURNVALUES" Then
                            For Each objField In objNode.ChildNodes
                                dplParamSel.Items.Add(objField.Attributes("NAME").Value)
                            Next
                            dplParamSel.Items.Insert(0, MngGlossary.GetText("T44"))
                            dplParamSel.SelectedIndex = 0
                            ' Only the first RETURNVALUES element of the source supplies fields; a
                            ' source without one leaves the list empty with no placeholder.
                            Exit Sub
                        End If
                    Next
                    Exit For
                End If
            Next
        End If
    End Sub

#End Region

End Class

End Namespace
#End If
