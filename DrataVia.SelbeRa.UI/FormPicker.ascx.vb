' A user control that offers three linked drop-downs, portal then area then form, and reports the
' chosen ids. On the first request it sets localized labels and fills the portal list, leaving
' area and form with only a "select" placeholder. On postback it reads the posted form id and,
' when the server-side form list has no real selection, rebuilds all three lists around that form
' through Inicializa. Each list's placeholder has value 0, and the Sel properties return 0 when
' nothing real is chosen.
Imports System.Collections.Generic
Imports System.Web
Imports System.Web.UI.WebControls
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.ServerControls
Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.SelbeRa.Structs
Imports DrataVia.SelbeRa.Management
Imports DrataVia.Globalization
Imports DrataVia.DataMapper

Namespace DrataVia.SelbeRa.UI
Partial Public Class FormPicker
    Inherits System.Web.UI.UserControl
    Public Delegate Sub FormSelectedEventHandler()
    Public Event FormSelected As FormSelectedEventHandler

    Public Function GetText(textKey As String) As String
        Return Glossary.GetText(textKey, Nothing)
    End Function
    Public ReadOnly Property PortalSel As Integer
        Get
            ' After LoadPortals the placeholder is always at index 0, so a single item means no
            ' portals were listed and the result is 0; with more items the selection may still be
            ' the placeholder, which also yields 0.
            If Me.lstportal.Items.Count = 1 Then
                Return Me.lstportal.Items(0).Value
            ElseIf Me.lstportal.Items.Count > 1 Then
                Return Me.lstportal.SelectedValue
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property AreaSel As Integer
        Get
            ' Index 0 holds the placeholder, so a real area needs SelectedIndex above 0; the
            ' single-item branch accepts that item only when its value is non-empty.
            If Me.lstarea.Items.Count = 1 AndAlso Me.lstarea.Items(0).Value <> "" Then
                Return Me.lstarea.Items(0).Value
            ElseIf Me.lstarea.Items.Count > 1 And Me.lstarea.SelectedIndex > 0 Then
                Return Me.lstarea.SelectedValue
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property FormSel As Integer
        Get
            If Me.lstform.Items.Count = 1 AndAlso Me.lstform.Items(0).Value <> "" Then
                Return Me.lstform.Items(0).Value
            ElseIf Me.lstform.Items.Count > 1 And Me.lstform.SelectedIndex > 0 Then
                Return Me.lstform.SelectedValue
            Else
                Return 0
            End If
        End Get
    End Property

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not Page.IsPostBack Then
            TrataRegionalization()
            LoadPortals()
        Else
            ' A non-zero posted form id rebuilds the portal, area and form lists so that the
            ' posted choice is selected again.
            If GetAjaxValue() <> 0 Then
                Inicializa(GetAjaxValue())
            End If

        End If

        ' The script function names include the control ID, so several pickers on one page each
        ' call their own functions.
        lstportal.Attributes.Add("onchange", String.Format("GetAreaList{0}()", ID))
        lstarea.Attributes.Add("onchange", String.Format("GetFormsList{0}()", ID))

    End Sub

    Private Function GetAjaxValue() As Integer
        ' A non-zero server-side selection already holds the form, so 0 is returned and nothing is
        ' rebuilt; otherwise the raw request value is read under UniqueID, the name the select is
        ' posted with. For example, a list holding only the placeholder with "42" posted returns
        ' 42.
        If Not String.IsNullOrWhiteSpace(lstform.SelectedValue) AndAlso CInt(lstform.SelectedValue) <> 0 Then
            Return 0
        Else
            If String.IsNullOrWhiteSpace(HttpContext.Current.Request.Params(lstform.UniqueID)) Then
                Return 0
            Else
                Return CInt(HttpContext.Current.Request.Params(lstform.UniqueID))
            End If
        End If
    End Function

    Private Sub TrataRegionalization()
        Me.lblportal.Text = DrataVia.SelbeRa.Management.MngGlossary.GetText("P1")
        Me.lblarea.Text = DrataVia.SelbeRa.Management.MngGlossary.GetText("P2")
        Me.lblform.Text = DrataVia.SelbeRa.Management.MngGlossary.GetText("T92")
    End Sub

    Private Sub LoadPortals()
        ' Filling only while empty lets Inicializa call this on every postback without duplicating
        ' portals.
        If Me.lstportal.Items.Count = 0 Then
            Dim portales As ArrayList = Global.DrataVia.ValdaRex.Management.Portal.List(Sort.CreateSortList("Name", True), Nothing)
            Dim i As Int16
            For i = 0 To portales.Count - 1
                Me.lstportal.Items.Add(New ListItem(CType(portales(i), Global.DrataVia.ValdaRex.ValueObjects.Portal).Name, CType(portales(i), Global.DrataVia.ValdaRex.ValueObjects.Portal).Id))
            Next
            Me.lstportal.Items.Insert(0, New ListItem(Glossary.GetText("msgselect", Nothing), 0))
            ' One item here is only the placeholder, meaning no portals were returned.
            If Me.lstportal.Items.Count = 1 Then
                Me.lstportal.Enabled = False
            End If
            ' Resets the dependent lists so no stale area or form stays after the portals are
            ' reloaded.
            ClearLists()
        End If
    End Sub

    Public Sub Inicializa(ByVal FormId As Integer)
        LoadPortals()
        ' Ids below 1 only ensure that the portals are loaded.
        If FormId >= 1 Then
            Dim formulario As confFormulario
            Dim tmp As New DLFormulario
            formulario = tmp.GetInfo_FormID(FormId, DataTools.CurrentUserId)

            ' A form whose portal is not offered resets all lists to their placeholders.
            If Me.lstportal.Items.FindByValue(formulario.PortalID) Is Nothing Then
                ClearLists()
                Exit Sub
            End If

            Me.lstportal.ClearSelection()
            Me.lstportal.Items.FindByValue(formulario.PortalID).Selected = True

            LoadAreas(formulario.PortalID, formulario.AreaID, FormId)
        End If
    End Sub

    Private Sub ClearLists()
        ' Selecting index 0 picks the placeholder; this needs the portal list to have at least one
        ' item, which LoadPortals provides.
        Me.lstportal.SelectedIndex = 0
        Me.lstarea.Items.Clear()
        Me.lstarea.Items.Add(New ListItem(Glossary.GetText("msgselect", Nothing), 0))
        Me.lstform.Items.Clear()
        Me.lstform.Items.Add(New ListItem(Glossary.GetText("msgselect", Nothing), 0))
    End Sub

    Private Sub ClearForms()
        Me.lstform.Items.Clear()
        Me.lstform.Items.Add(New ListItem(Glossary.GetText("msgselect", Nothing), 0))
    End Sub

    Private Sub LoadAreas(ByVal portalId As Integer, ByVal areaId As Integer, ByVal formId As Integer)
        Dim FormPickerServ As New FormPickerService
        Me.lstarea.Items.Clear()
        Me.lstarea.Items.Add(New ListItem(Glossary.GetText("msgselect", Nothing), 0))
        For Each item As FormPickerService.PickerListItem In FormPickerServ.ListAreas(portalId)
            Me.lstarea.Items.Add(New ListItem(item.Name, item.Id))
        Next
        ' If the form's area is not under this portal, the areas stay listed with nothing chosen
        ' and the form list is reduced to its placeholder.
        If Me.lstarea.Items.FindByValue(areaId) Is Nothing Then
            ClearForms()
            Exit Sub
        End If
        Me.lstarea.ClearSelection()
        Me.lstarea.Items.FindByValue(areaId).Selected = True
        'load forms
        Me.lstform.Items.Clear()
        Me.lstform.Items.Add(New ListItem(Glossary.GetText("msgselect", Nothing), 0))
        For Each form As FormPickerService.PickerListItem In FormPickerServ.ListForms(areaId)
            Me.lstform.Items.Add(New ListItem(form.Name, form.Id))
        Next
        ' When the form is missing from the area's forms, the placeholder stays selected and
        ' FormSel returns 0.
        If Me.lstform.Items.FindByValue(formId) IsNot Nothing Then
            Me.lstform.ClearSelection()
            Me.lstform.Items.FindByValue(formId).Selected = True
        End If
    End Sub

    Private Sub lstform_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstform.SelectedIndexChanged
        ' The event has no arguments; handlers read FormSel and the other properties to get the
        ' selection.
        RaiseEvent FormSelected()
    End Sub
End Class
End Namespace
