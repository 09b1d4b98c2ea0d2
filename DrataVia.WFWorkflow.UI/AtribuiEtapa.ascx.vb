' Lets a person choose who a workflow step is assigned to, then hands that choice back through the
' ReturnItem event. Initialize stores the item and the step in ViewState, then sets the labels and
' fills the choice controls. If the step's access group has users, a sorted drop-down list is
' shown; if the group is empty, a free user picker is shown instead. If the step has no access
' group, Erro is raised at once. Otherwise the OK click raises Continua with the chosen user id.
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.Globalization

Partial Class AtribuiEtapa
    Inherits DrataVia.WFWorkflow.Services.UI.LorvavexComponentFactory
    Implements Interfaces.IWFLModule


    ''' <summary>
    ''' Held in ViewState so the item passed to Initialize survives the postback caused by the OK
    ''' button.
    ''' </summary>
    Public Property ItemParams() As Execucao.ItemParametro
        Get
            Return CType(ViewState("ItemParams"), Execucao.ItemParametro)
        End Get
        Set(ByVal value As Execucao.ItemParametro)
            ViewState.Add("ItemParams", value)
        End Set
    End Property

    ''' <summary>
    ''' Loaded in Initialize and kept in ViewState because btnok_Click reads AtribuicaoObrigatoria
    ''' on the later postback.
    ''' </summary>
    Public Property Etapa() As EtapaProcesso
        Get
            Return CType(ViewState("Etapa"), EtapaProcesso)
        End Get
        Set(ByVal value As EtapaProcesso)
            ViewState.Add("Etapa", value)
        End Set
    End Property

#Region "INTERFACE PARAMETROS"


    Public ReadOnly Property IsInteractive() As Boolean Implements IWFLModule.IsInteractive
        Get
            Return True
        End Get

    End Property

    Public ReadOnly Property ModuleGuid() As String Implements IWFLModule.ModuleGuid
        Get
            Return "B407BA38-9DCB-44f9-B8D1-F227C76C0097"
        End Get
    End Property

    Public Function DeleteItem(AtividadeId As Integer) As Boolean Implements IWFLModule.DeleteItem
        Return True
    End Function

    Public Function RecuperaConfig(AtividadeId As Integer) As String Implements IWFLModule.RecuperaConfig
        Return String.Empty
    End Function

    Public Function RelatedItems(atividadeId As Integer) As IEnumerable(Of Objects.RelatedItemsInfo) Implements IWFLModule.RelatedItems
        Return Nothing
    End Function

    Public Sub GravaConfig(ImportIdentifier As String, ProcessoId As Integer, AtividadeId As Integer, Configuracao As String, UpdateValue As Boolean) Implements IWFLModule.GravaConfig

    End Sub


    Public Event ReturnItem As IWFLModule.ReturnItemEventHandler Implements IWFLModule.ReturnItem

    ''' <summary>
    ''' Etapa must be assigned first, because TrataRegionalization and LoadCombo both read it.
    ''' </summary>
    Public Sub Initialize(Item As Execucao.ItemParametro, ParamId As Integer) Implements IWFLModule.Initialize
        Me.ItemParams = Item
        Me.Etapa = Services.Processo.Configuration.Etapa.GetInfo(ParamId)
        TrataRegionalization()
        LoadCombo()
    End Sub

#End Region

    Private Sub TrataRegionalization()
        lblattrib.Text = String.Format(MngGlossary.GetText("selectattach"), Etapa.Nome)
        btnok.Text = Glossary.GetText("ok")
    End Sub

    Private Sub LoadCombo()

        ' A step without an access group has no pool of users, so Erro is raised with an empty
        ' list and no control is filled.
        If Etapa.Acesso = "" Then
            Monitoring.Events.Raise(Monitoring.EventTypes.EventError, "WFWorkflow - Interface", "The selected step does not have an access group attached so it can't be attached to a user -" & Etapa.Nome, Monitoring.EventCodes.WFWorkflowControlError)
            RaiseEvent ReturnItem(RetornoAtividade.Erro, New List(Of Integer))
            Exit Sub
        End If

        Dim dicUsers As Dictionary(Of Integer, String) = Services.Tools.GetAllUsers(Etapa.Acesso)
        ' Exactly one of the two controls ends up visible, and btnok_Click relies on
        ' lstuser.Visible to know which one holds the choice.
        If dicUsers.Count = 0 Then
            lstuser.Visible = False
            userPkr.Visible = True
            userPkr.Initialize()
        Else

            lstuser.Visible = True
            userPkr.Visible = False

            Dim listItemsList As New List(Of ListItem)

            ' Each user id becomes the item value as text and the name becomes the display text;
            ' for example {7:"Zoe", 3:"Ana"} becomes Ana/"3", Zoe/"7" after the sort below.
            For Each usuario As Integer In dicUsers.Keys
                listItemsList.Add(New ListItem(dicUsers(usuario), CStr(usuario)))
            Next

            lstuser.Items.AddRange((From i In listItemsList Select i Order By i.Text).ToArray)

            ' For an optional assignment, a placeholder with value "0" is placed first, so
            ' choosing it sends 0 in the returned list.
            If Not Etapa.AtribuicaoObrigatoria Then
                lstuser.Items.Insert(0, New ListItem(Glossary.GetText("msgselect"), "0"))
            End If
        End If
    End Sub

    Private Sub btnok_Click(sender As Object, e As EventArgs) Handles btnok.Click
        ' The picker value is parsed on every click but is only used when the list is hidden.
        Dim UserId As Integer = CInt(userPkr.SelectedValue)

        ' If the picker is showing and no id of 1 or more was chosen, only an alert is shown and
        ' no event is raised, so the step stays open.
        If Not lstuser.Visible And UserId < 1 Then
            SetModuleStartupScript("USERMissing", "alert('" & MngGlossary.GetText("selectuser") & "');")
        Else
            Dim userList As New List(Of Integer)
            If lstuser.Visible Then userList.Add(CInt(lstuser.SelectedValue))
            If Not lstuser.Visible Then
                If Not Etapa.AtribuicaoObrigatoria Then
                    userList.Add(UserId)
                Else
                    If UserId < 1 Then
                        SetModuleStartupScript("Erro", "alert('" & MngGlossary.GetText("selectuser") & "');")
                        Exit Sub
                    Else
                        userList.Add(UserId)
                    End If
                End If
            End If
            ' Each path that reaches here has added one user id.
            RaiseEvent ReturnItem(RetornoAtividade.Continua, userList)
        End If
    End Sub


End Class
