' Refreshes and clears the cached values behind a report configuration. Fields whose identifier
' starts with "MKR" are reduced to distinct marker names and passed to MarkersUpdate. The other
' selection or autocomplete fields have their distinct values refreshed through Values.
' UpdateValues and ClearCacheValues both end by calling UpdateReportFilters, so the filter values
' are checked after the marker step.
Imports DrataVia.WFWorkflow.Objects.MarkerList

Namespace Markers
    Public Class ReportUpdate

        Private configuration As Configuracao

        Private Shared UpdateLock As New Object


        Public Sub New(ByVal markerConfig As Configuracao)
            Me.configuration = markerConfig
        End Sub

        Public Function HasOnlineUpdate() As Boolean
            ' Several identifiers can yield the same marker name, so Distinct runs before the
            ' online check, and Any returns True as soon as one marker qualifies.
            Return Me.configuration.Campos.Where(Function(m) m.Identificador.StartsWith("MKR")).Select(Function(m) MarkerListTools.GetMarkerName(m.Identificador)).Distinct().Where(Function(m) MarkersUpdate.IsMarkerOnlineUpdated(m)).Select(Function(m) m).Any()
        End Function

        Public Sub UpdateValues()

            Dim markers = Me.configuration.Campos.Where(Function(m) m.Identificador.StartsWith("MKR")).Select(Function(m) MarkerListTools.GetMarkerName(m.Identificador)).Distinct()
            ' Only markers that are online-updated and also report NeedsUpdate are refreshed, and
            ' each name is handled once.
            For Each m In markers.Where(Function(m2) MarkersUpdate.IsMarkerOnlineUpdated(m2)).Select(Function(m2) m2).Distinct()
                If MarkersUpdate.NeedsUpdate(m) Then
                    MarkersUpdate.UpdateMarkerValues(m, False)
                End If
            Next

            UpdateReportFilters()

            ' And values used as filters on the report configuration page
        End Sub

        ''' <summary>
        ''' Marker fields are excluded. The query is lazy, so it reflects Campos at the moment it is
        ''' enumerated.
        ''' </summary>
        Public Function GetReportFilters() As IEnumerable(Of CampoListagem)
            ' Values used as filters on the report configuration page
            Return Me.configuration.Campos.Where(Function(c) Not c.Identificador.StartsWith("MKR") AndAlso (c.Busca = TipoBusca.BuscaSelecao OrElse c.Busca = TipoBusca.BuscaAutoCompleting))
        End Function

        Public Sub ClearCacheValues()


            Dim markerList = Me.configuration.Campos.Where(Function(m) m.Identificador.StartsWith("MKR")).Select(Function(m) MarkerListTools.GetMarkerName(m.Identificador)).Distinct()
            ' Unlike UpdateValues, this resets every marker name, whether it is online-updated or
            ' not.
            For Each m In markerList.Select(Function(m2) m2).Distinct()
                MarkersUpdate.ResetMarkerValues(m)
            Next

            UpdateReportFilters()

            ' And values used as filters on the report configuration page
        End Sub

        Private Sub UpdateReportFilters()
            Dim reportFilters As IEnumerable(Of CampoListagem) = GetReportFilters()

            If reportFilters IsNot Nothing Then
                Dim updatedFields As New List(Of String)

                For Each field In reportFilters
                    ' If two entries share an identifier, the first is checked and updated and the
                    ' second is skipped.
                    If Not updatedFields.Contains(field.Identificador) Then
                        updatedFields.Add(field.Identificador)

                        ' Verifica se os valores precisam de atualização
                        If MarkersUpdate.NeedsUpdate(field.Identificador) Then
                            Values.UpdateDistinctValues(field.Identificador)
                        End If
                    End If
                Next
            End If
        End Sub

    End Class
End Namespace
