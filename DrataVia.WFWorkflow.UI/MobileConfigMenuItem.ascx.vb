' Edits one mobile menu definition. OnInit fills the type list, offering Map only when map
' providers exist and StartItem only when processes exist, then pushes the stored item into the
' controls. Before init, LoadItem only keeps the object, and OnInit loads it later. The Item
' getter writes control values back into that same object through ReadItem. A type change reads
' the item, clears Info and reloads it so the value list is rebuilt. The remove button only raises
' ClickRemove for the host page.
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.MobileConfig

Public Class MobileConfigMenuItem
    Inherits System.Web.UI.UserControl

    Dim isInit As Boolean

    ''' <summary>
    ''' Guards the shared provider list, which all instances of the control use, so concurrent
    ''' requests fetch it once.
    ''' </summary>
    Private Shared mapLock As New Object
    Private Shared Property MapProviders As IEnumerable(Of KeyValuePair(Of String, String))

    Protected Overrides Sub OnInit(ByVal e As EventArgs)
        ddlType.Items.Add(New ListItem("Itens", "Inbox"))
        SyncLock mapLock
            If MapProviders Is Nothing Then
                ' Fetched only while still Nothing, so a list fetched once is reused for the life
                ' of the application.
                MapProviders = Services.MobileConfig.ListProviders
            End If

            If MapProviders IsNot Nothing AndAlso MapProviders.Any Then
                ddlType.Items.Add(New ListItem("Mapa", "Map"))
            End If
        End SyncLock

        ddlType.Items.Add(New ListItem("Página Web", "WebView"))
        ddlType.Items.Add(New ListItem("Formulários Offline", "OfflineForms"))
        ' Kept for LoadItem, which lists these processes as choices for Inbox and OfflineForms
        ' items.
        procs = Services.Processo.List(0, True)
        If procs IsNot Nothing AndAlso procs.Any Then
            ddlType.Items.Add(New ListItem("Início de Processo", "StartItem"))

        End If
        MyBase.OnInit(e)
        isInit = True
        Call LoadItem(_item)
    End Sub
    Dim procs As IEnumerable(Of Objects.Processo)

    Private _item As Objects.MobileConfig.MenuDefinition
    Public Property Item As Objects.MobileConfig.MenuDefinition
        Get
            Return ReadItem()
        End Get
        Set(value As Objects.MobileConfig.MenuDefinition)
            LoadItem(value)
        End Set
    End Property
    ''' <summary>
    ''' Changes the held object in place and returns it, so callers get the same instance that
    ''' LoadItem stored. Info is left alone for types other than WebView, Map, Inbox and
    ''' OfflineForms.
    ''' </summary>
    Private Function ReadItem() As Objects.MobileConfig.MenuDefinition
        _item.Name = txtName.Text
        _item.Type = CType([Enum].Parse(GetType(Objects.MobileConfig.MenuDefinitionType), ddlType.SelectedValue), Objects.MobileConfig.MenuDefinitionType)
        If _item.Type = MenuDefinitionType.WebView Then
            _item.Info = txtValue.Text
        ElseIf _item.Type = MenuDefinitionType.Map OrElse
            _item.Type = MenuDefinitionType.Inbox OrElse
            _item.Type = MenuDefinitionType.OfflineForms Then
            _item.Info = ddlValue.SelectedValue
        End If
        Return _item
    End Function
    Private Sub LoadItem(ByVal m As Objects.MobileConfig.MenuDefinition)
        _item = m
        If isInit Then
            txtName.Text = m.Name
            If m.Type = MenuDefinitionType.Processes Then
                ' Processes is not among the OnInit choices, so it is added here before the
                ' selection below can match it. The type list is then locked and removal hidden.
                ddlType.Items.Insert(0, New ListItem("Processos", "Processes"))
                bntRemove.Visible = False
                bntRemove.Enabled = bntRemove.Visible
            End If
            If m.Type = MenuDefinitionType.WebView Then
                txtValue.Text = m.Info
            End If
            ddlType.SelectedValue = m.Type.ToString()
            ddlType.Enabled = m.Type <> MenuDefinitionType.Processes
            ddlValue.Visible = m.Type = MenuDefinitionType.Inbox OrElse
                m.Type = MenuDefinitionType.Map OrElse
                m.Type = MenuDefinitionType.OfflineForms
            If ddlValue.Visible Then
                ddlValue.Items.Clear()
                If m.Type = MenuDefinitionType.Map Then
                    ddlValue.ToolTip = "Selecione um serviço de pontos de mapa."
                    For Each info As KeyValuePair(Of String, String) In MapProviders
                        ddlValue.Items.Add(New ListItem(info.Value, info.Key))
                    Next
                Else
                    ddlValue.ToolTip = "Selecione um processo."
                    ' Inbox gets an extra entry with an empty value at the top, so an empty Info
                    ' selects it.
                    If m.Type = MenuDefinitionType.Inbox Then ddlValue.Items.Add(New ListItem("-todos-", String.Empty))
                    For Each p As Objects.Processo In procs
                        ddlValue.Items.Add(New ListItem(p.Nome, p.Id.ToString))
                    Next
                End If
                ' Setting a value missing from the list throws, so an unknown Info falls back to
                ' the list's default selection.
                Try
                    ddlValue.SelectedValue = m.Info
                Catch
                End Try
            End If
            txtValue.Visible = (m.Type = MenuDefinitionType.WebView)
            reqUrl.Enabled = txtValue.Visible
        End If
    End Sub
    Protected Sub ddlType_SelectedIndexChanged(sender As Object, e As EventArgs)
        Dim m As Objects.MobileConfig.MenuDefinition = ReadItem()
        ' Clearing Info keeps the previous type's value from being selected in the new type's
        ' list.
        m.Info = String.Empty
        Call LoadItem(m)
    End Sub

    Public Event ClickRemove As EventHandler
    Protected Sub bntRemove_Click(sender As Object, e As EventArgs)
        RaiseEvent ClickRemove(Me, e)
    End Sub

End Class
