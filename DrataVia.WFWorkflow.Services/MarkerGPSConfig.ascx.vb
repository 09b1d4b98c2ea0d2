' Lets a user pick one marker for a process and choose an ordered set of that marker's values,
' then stores the choice as a serialized configuration string. LoadConfig restores a saved
' configuration. It fills the marker dropdown with markers that other views of the same provider
' have not already taken, then splits the saved marker's values between the ordered list and the
' remaining list. Changing the dropdown reloads both lists from the new marker. ReadConfig turns
' the dropdown and the ordered list back into configuration. The process id is kept in ViewState
' so that postbacks can reuse it.
Imports DrataVia.WFWorkflow.Domain
Imports DrataVia.Globalization
Imports System.Web.UI.WebControls
Imports DrataVia.WFWorkflow.Services.My.Resources
Imports System.Web.UI
Imports Telerik.Web.UI

Public Class MarkerGPSConfig
    Inherits GPSConfigurator

    Protected WithEvents lbLegend As Global.System.Web.UI.WebControls.Literal
    Protected WithEvents lbMarker As Global.System.Web.UI.WebControls.Label
    Protected WithEvents ddlMarkers As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents lbOrder As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lstMarkers As Global.Telerik.Web.UI.RadListBox
    Protected WithEvents lstHide As Global.Telerik.Web.UI.RadListBox

#Region "Properties"

    ''' <summary>
    ''' Returns 0 when ViewState has no entry, which is the case until LoadConfig has run.
    ''' </summary>
    Private Property CurrentProcessId As Integer
        Get
            If (ViewState("CurrentProcessId") Is Nothing) Then Return 0
            Return CType(ViewState("CurrentProcessId"), Integer)
        End Get
        Set(ByVal value As Integer)
            ViewState.Add("CurrentProcessId", value)
        End Set
    End Property

#End Region

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        Regionalize()
    End Sub

    Private Sub Regionalize()
        lbMarker.Text = MngGlossary.GetText("marker")
        lbOrder.Text = MngGlossary.GetText("order")

        lbLegend.Text = Glossary.GetText("settings", Nothing)

        ' Runs on every load, postbacks included, because header controls added in code are not
        ' rebuilt from ViewState.
        lstMarkers.Header.Controls.Add(New LiteralControl(GetListLabel("fixedvalues")))
        lstHide.Header.Controls.Add(New LiteralControl(GetListLabel("dynvalues")))
    End Sub

    Private Function GetListLabel(ByVal textKey As String) As String
        Return String.Format("<label class=""listtitle"">{0}</label>", MngGlossary.GetText(textKey))
    End Function

    Public Overrides Sub LoadConfig(ByVal vid As Integer, processId As Integer, config As String, providerIdentifier As String)

        CurrentProcessId = processId
        ' The result may be Nothing, hence the null-conditional access: then no marker is
        ' preselected and both value lists are left as they were.
        Dim configJson As MarkerGPSProviderBase.ViewMarkerConfig = MarkerGPSProviderBase.DeserializeConfiguration(config)

        LoadMarkers(vid, configJson?.Marker, providerIdentifier)

        If (configJson IsNot Nothing AndAlso configJson.Values?.Any()) Then
            ' Distinct keeps the first occurrence of each value in stored order, so a value saved
            ' twice appears once.
            LoadValues(configJson.Marker, configJson.Values.Select(Function(c) c.Value).Distinct())
        End If

    End Sub

    Private Sub LoadMarkers(ByVal vid As Integer, ByVal selected As String, provideridentifier As String)
        ddlMarkers.Items.Clear()

        Dim markersList As IEnumerable(Of String) = ListMarkers(vid, CurrentProcessId, provideridentifier)

        ' The placeholder's empty value is what IsValid rejects as "no marker chosen".
        ddlMarkers.Items.Add(New ListItem(MngGlossary.GetText("chooseanitem"), ""))

        For Each markerName As String In markersList
            Dim item = New ListItem(markerName)
            ddlMarkers.Items.Add(item)

            ' Matching ignores case, so a saved "Route" selects a listed "route".
            item.Selected = markerName.Equals(selected, StringComparison.InvariantCultureIgnoreCase)
        Next
    End Sub

    Public Function GetText(ByVal textKey As String) As String
        Return MngGlossary.GetText(textKey)
    End Function

    Private Sub LoadValues(markerName As String, Optional showValues As IEnumerable(Of String) = Nothing)
        lstHide.Items.Clear()
        lstMarkers.Items.Clear()

        Dim fixvalues As New List(Of String)

        ' If showValues is Nothing, the expression yields Nothing, which If treats as False, so
        ' the ordered list stays empty.
        If (showValues?.Any()) Then
            fixvalues = showValues.ToList()
        End If

        For Each value In fixvalues
            lstMarkers.Items.Add(value)
        Next

        Dim markerValues As IEnumerable(Of String) = Marker.ListValues(markerName, CurrentProcessId)

        ' Values already in the ordered list are skipped with a case-sensitive match. For example,
        ' marker values A, B and C with B saved give B in lstMarkers and A and C in lstHide.
        For Each value In markerValues.Where(Function(v) Not fixvalues.Contains(v)).Select(Function(v) v)
            lstHide.Items.Add(value)
        Next

    End Sub

    ''' <summary>
    ''' Drops any marker already used by another view (Id differs from vid) that has the same
    ''' provider identifier, so the view being edited keeps its own marker available. Names are
    ''' sorted and made unique first, so each Remove clears the name completely.
    ''' </summary>
    Private Function ListMarkers(ByVal vid As Integer, ByVal processId As Integer, ByVal identifier As String) As IEnumerable(Of String)
        'pegar provider atual (somente da mesma versao)
        Dim existingConfig As IEnumerable(Of Objects.ProcessGPSView) = ProcessGPSView.List(processId).Where(Function(v) v.Id <> vid AndAlso v.ProviderIdentifier.Equals(identifier, StringComparison.InvariantCultureIgnoreCase))
        Dim markersList As List(Of String) = Marker.List(processId).OrderBy(Function(m) m.Nome).Select(Function(m) m.Nome).Distinct().ToList()

        If (existingConfig IsNot Nothing AndAlso existingConfig.Any()) Then
            For Each config In existingConfig
                Dim arr As MarkerGPSProviderBase.ViewMarkerConfig = MarkerGPSProviderBase.DeserializeConfiguration(config.Configuration)
                Dim currentMarkerValue As String = arr?.Marker

                If (Not String.IsNullOrWhiteSpace(currentMarkerValue)) Then
                    'se item ja tiver marker, apagar da lista
                    If (markersList?.Contains(currentMarkerValue)) Then
                        markersList.Remove(currentMarkerValue)
                    End If
                End If
            Next
        End If

        Return markersList
    End Function

    Public Overrides Function ReadConfig() As String
        Dim newJson As New MarkerGPSProviderBase.ViewMarkerConfig() With {.Marker = ddlMarkers.SelectedValue}

        For Each item As RadListBoxItem In lstMarkers.Items
            ' Position is the 1-based index in lstMarkers, so the order the user arranged becomes
            ' the saved order: the first item gets Position 1.
            newJson.Values.Add(New MarkerGPSProviderBase.ViewMarkerConfigValue() With {.Position = item.Index + 1, .Value = item.Text})
        Next

        Return MarkerGPSProviderBase.SerializeConfiguration(newJson)
    End Function

    Public Overrides ReadOnly Property IsValid As Boolean
        Get
            Return (Not String.IsNullOrWhiteSpace(ddlMarkers?.SelectedValue)) AndAlso lstMarkers.Items.Count > 0
        End Get
    End Property

    Protected Sub ddlMarkers_SelectedIndexChanged(sender As Object, e As EventArgs)
        ' No saved values are passed, so every value of the new marker goes to lstHide and
        ' lstMarkers empties. IsValid stays false until the user moves at least one value over.
        LoadValues(ddlMarkers.SelectedValue)
    End Sub
End Class
