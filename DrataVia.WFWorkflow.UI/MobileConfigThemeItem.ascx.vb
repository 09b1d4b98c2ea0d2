' Edits one theme part of type Color or Image. OnInit adds both types, then loads any item
' assigned before the controls existed. LoadItem shows the name, selects the type, paints the
' preview panel for colors and builds a tooltip. ReadItem copies back only the type, so Name and
' Value are unchanged. A type change round-trips the item to refresh the preview.
Imports DrataVia.WFWorkflow.Objects.MobileConfig

Public Class MobileConfigThemeItem
    Inherits System.Web.UI.UserControl
    Dim isInit As Boolean


    Protected Overrides Sub OnInit(ByVal e As EventArgs)
        ddlType.Items.Add(New ListItem("Cor", "Color"))
        ddlType.Items.Add(New ListItem("Imagem", "Image"))
        MyBase.OnInit(e)
        isInit = True
        If _item IsNot Nothing Then Call LoadItem(_item)
    End Sub
    Private _item As MobileThemePartDefinition
    Public Property Item As MobileThemePartDefinition
        Get
            Return ReadItem()
        End Get
        Set(value As MobileThemePartDefinition)
            LoadItem(value)
        End Set
    End Property
    Public Sub LoadItem(ByVal t As MobileThemePartDefinition)
        _item = t
        If isInit Then
            lblName.Text = t.Name
            ddlType.SelectedValue = t.Type.ToString
            If t.Type = MobileThemePartType.Color Then
                ' Value is used directly as the CSS color; Image types drop the background so no
                ' old color remains.
                pnContent.Style.Add("background-color", t.Value)
            Else
                pnContent.Style.Remove("background-color")
            End If
            pnTheme.ToolTip = $"{t.Name} ({t.Type.ToString}): {t.Value}"
        End If
    End Sub
    Public Function ReadItem() As MobileThemePartDefinition
        _item.Type = CType([Enum].Parse(GetType(MobileThemePartType), ddlType.SelectedValue), MobileThemePartType)
        Return _item
    End Function

    Protected Sub ddlType_SelectedIndexChanged(sender As Object, e As EventArgs)
        Call LoadItem(ReadItem())
    End Sub
End Class
