' Module that shows one configured menu, chosen by its alias. MetadataCollection offers the alias
' as a dropdown setting, filled from the menus returned by MenuConfig.List and headed by an empty
' option. OnInit reads the chosen alias and adds a Menu server control for it, or hides the module
' when no alias is set. Because the control is added during initialization, the menu joins the
' control tree before later page events run.
Imports System.Web.UI
Imports DrataVia.ValdaRex.ValueObjects

Partial Public Class MenuView
    Inherits BaseModulesFactory


    Public Overrides ReadOnly Property ModuleGUID As String
        Get
            Return "7F364369-12B2-4E36-AAD3-7DA889FB9D07"
        End Get
    End Property

    Public Overrides ReadOnly Property Interactive As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property ModuleName As String
        Get
            Return "Menu"
        End Get
    End Property

    Public Overrides ReadOnly Property MetadataCollection() As System.Collections.Generic.List(Of Modules.Metadata)
        Get
            Dim ls As New System.Collections.Generic.List(Of Modules.Metadata)
            ' When no menus exist, no menualias setting is offered, so no alias can be chosen and
            ' OnInit hides the module.
            Dim lsAlias As System.Collections.Generic.IEnumerable(Of DrataVia.Objects.Menu) = Menu.Management.MenuConfig.List(Nothing, Nothing, 0, 0, Nothing)

            If Not lsAlias Is Nothing AndAlso lsAlias.Any Then
                Dim oMetaalias As New Modules.Metadata()
                oMetaalias.DefaultValue = ""
                oMetaalias.InputType = ValdaRex.ValueObjects.Modules.Metadata.InputTypes.DropDownList
                oMetaalias.PropertyName = "menualias"
                oMetaalias.PropertyTitle = "msgalias"
                oMetaalias.Validation = String.Empty
                oMetaalias.ListItems = New System.Collections.Generic.List(Of System.Web.UI.WebControls.ListItem)
                With oMetaalias.ListItems
                    ' The first option's value is empty, and OnInit treats an empty value as "no
                    ' menu".
                    .Add(New System.Web.UI.WebControls.ListItem("-selecione-", String.Empty))
                    For Each menu As DrataVia.Objects.Menu In lsAlias
                        .Add(New System.Web.UI.WebControls.ListItem(menu.MenuAlias, menu.MenuAlias))
                    Next
                End With
                ls.Add(oMetaalias)
            End If
            Return ls
        End Get
    End Property

    Protected Overrides Sub OnInit(ByVal e As System.EventArgs)
        MyBase.OnInit(e)
        ' TryCast yields Nothing for a non-string value, and IsNullOrWhiteSpace treats that the
        ' same as an unset alias.
        Dim [alias] As String = TryCast(GetMetaValue("menualias"), String)
        If Not String.IsNullOrWhiteSpace([alias]) Then
            Dim menu As New DrataVia.ServerControls.Menu
            menu.MenuAlias = [alias]
            menu.NoSurroundingDiv = True
            Controls.Add(menu)
        Else
            Visible = False
        End If
    End Sub

End Class
