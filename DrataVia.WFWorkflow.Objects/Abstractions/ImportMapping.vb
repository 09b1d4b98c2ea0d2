' Records how ids from an import source map to newly created ids, one mapping type at a time.
' Every pair sits in a single dictionary whose key joins a per-type prefix with the old id.
' Integer overloads convert to strings and reuse the string versions. Lookups return fallbacks
' instead of failing when no mapping exists, and ListAllKeys rebuilds one type's view by filtering
' on the prefix.
Imports DrataVia.WFWorkflow.Objects

Namespace Abstractions

    <Serializable()>
    Public Class ImportMapping

        ''' <summary>
        ''' Holds the mappings for every type together, from a prefixed old id to the new id kept as
        ''' a string.
        ''' </summary>
        Private Property ImportedIds As Dictionary(Of String, String)

        Sub New()
            Me.ImportedIds = New Dictionary(Of String, String)()
        End Sub

        Public Sub AddMappedValue(ByVal itemType As Constantes.Importacao.TipoMapeamento, ByVal oldValue As Integer, ByVal newValue As Integer)
            Me.AddMappedValue(itemType, oldValue.ToString(), newValue.ToString())
        End Sub

        Public Sub AddMappedValue(ByVal itemType As Constantes.Importacao.TipoMapeamento, ByVal oldValue As String, ByVal newValue As String)
            Dim key = GetItemKey(itemType, oldValue)
            ' A repeated old id for the same type is ignored, so the first mapping recorded wins.
            If Not Me.ImportedIds.ContainsKey(key) Then
                Me.ImportedIds.Add(key, newValue)
            End If
        End Sub

        Public Function ExistsMappedValue(ByVal itemType As Constantes.Importacao.TipoMapeamento, ByVal oldValue As Integer) As Boolean
            Return Me.ExistsMappedValue(itemType, oldValue.ToString())
        End Function

        Public Function ExistsMappedValue(ByVal itemType As Constantes.Importacao.TipoMapeamento, ByVal oldValue As String) As Boolean
            Dim key = Me.GetItemKey(itemType, oldValue)
            Return Me.ImportedIds.ContainsKey(key)
        End Function

        Public Function GetMappedValue(ByVal itemType As Constantes.Importacao.TipoMapeamento, ByVal oldValue As Integer) As Integer
            Dim itemkey = GetItemKey(itemType, oldValue.ToString())
            ' A missing key or a blank stored value gives 0. A stored value that isn't numeric
            ' makes CInt throw.
            If Not Me.ImportedIds.ContainsKey(itemkey) OrElse String.IsNullOrWhiteSpace(Me.ImportedIds(itemkey)) Then
                Return 0
            Else
                Return CInt(Me.ImportedIds(itemkey))
            End If
        End Function


        Public Function GetMappedValue(ByVal itemType As Constantes.Importacao.TipoMapeamento, ByVal oldValue As String) As String
            Dim key = Me.GetItemKey(itemType, oldValue.ToString())
            If Not Me.ImportedIds.ContainsKey(key) Then
                ' With no mapping, CodDestino gets "-1" while every other type gets an empty
                ' string.
                If itemType = Constantes.Importacao.TipoMapeamento.CodDestino Then
                    Return (-1).ToString()
                Else
                    Return String.Empty
                End If
            End If

            Return Me.ImportedIds(key)
        End Function

        Private Function GetItemKey(ByVal itemType As Constantes.Importacao.TipoMapeamento, ByVal itemId As String) As String
            ' The prefix already ends in "_", so type 3 with id "42" gives the key "IMP_3_42".
            Return String.Format("{0}{1}", GetItemPrefix(itemType), itemId)
        End Function

        Private Function GetItemPrefix(ByVal tipo As Constantes.Importacao.TipoMapeamento) As String
            ' The trailing underscore keeps type 1's prefix "IMP_1_" from matching type 10's keys
            ' such as "IMP_10_5".
            Return String.Format("IMP_{0}_", CInt(tipo))
        End Function

        Public Function ListAllKeys(ByVal tipo As Constantes.Importacao.TipoMapeamento) As Dictionary(Of String, String)
            Dim dic = New Dictionary(Of String, String)

            Dim itemPrefix = GetItemPrefix(tipo)
            For Each key As String In Me.ImportedIds.Keys
                If key.StartsWith(itemPrefix) Then
                    ' Stripping the prefix from "IMP_3_42" leaves the old id "42".
                    dic.Add(key.Replace(itemPrefix, String.Empty), Me.ImportedIds(key))
                End If
            Next

            Return dic
        End Function


    End Class

End Namespace
