' Shared helpers for WebControls add CSS classes, set attributes, hide a control by default and
' set a panel tooltip. A string extension splits a delimited value into trimmed, non-blank items.
Imports System.Web.UI.WebControls
Imports Lorvavex.Forms.Toolbox.ControlDefinitions
Imports DrataVia.Library.ContextManagement

Namespace ServerControls

    Public Module WebControlExtensions

        <Runtime.CompilerServices.Extension()>
        Public Sub SetControlCSS(baseControl As WebControl, cssClass As String)
            ' Contains is a substring test, so "btn" is skipped when "btn-primary" is already
            ' present.
            If Not String.IsNullOrWhiteSpace(cssClass) AndAlso Not baseControl.CssClass.Contains(cssClass) Then
                baseControl.CssClass += String.Format(" {0}", cssClass)
            End If
        End Sub

        <Runtime.CompilerServices.Extension()>
        Public Sub SetControlAtt(baseControl As WebControl, attributeName As String, attributeValue As String)
            ' The attribute indexer returns Nothing for a missing key, which decides between
            ' replacing and adding.
            If baseControl.Attributes(attributeName) IsNot Nothing Then
                baseControl.Attributes(attributeName) = attributeValue
            Else
                baseControl.Attributes.Add(attributeName, attributeValue)
            End If
        End Sub

        <Runtime.CompilerServices.Extension()>
        Public Sub CheckDefaultVisibility(baseControl As WebControl, isVisible As Boolean)
            ' Passing True does nothing and does not remove an earlier display:none.
            If Not isVisible Then
                baseControl.Attributes.Add("style", "display:none;")
            End If
        End Sub

        <Runtime.CompilerServices.Extension()>
        Public Sub SetTooltip(baselist As Panel, ttpText As String)
            If Not String.IsNullOrWhiteSpace(ttpText) Then
                baselist.Attributes.Add("title", ttpText)
            End If
        End Sub

        ''' <summary>
        ''' Only one separator is used: sepChar if it occurs, otherwise the first of þ, ";" or "|"
        ''' that occurs. CChar keeps only sepChar's first character. With distinct, "a; b;;a" gives
        ''' "a","b".
        ''' </summary>
        <Runtime.CompilerServices.Extension()>
        Public Function GetValuesList(baseValue As String, Optional distinct As Boolean = False, Optional sepChar As String = Nothing) As String()
            Dim resultList As New List(Of String)
            If String.IsNullOrWhiteSpace(baseValue) Then
                Return resultList.ToArray
            Else
                If Not String.IsNullOrWhiteSpace(sepChar) AndAlso baseValue.Contains(sepChar) Then
                    resultList.AddRange(baseValue.Split(CChar(sepChar)))
                ElseIf baseValue.Contains("þ") Then
                    resultList.AddRange(baseValue.Split(CChar("þ")))
                ElseIf baseValue.Contains(";") Then
                    resultList.AddRange(baseValue.Split(CChar(";")))
                ElseIf baseValue.Contains("|") Then
                    resultList.AddRange(baseValue.Split(CChar("|")))
                Else
                    resultList.Add(baseValue)
                End If
                If distinct Then
                    Return resultList.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).Select(Function(x) x.Trim).Distinct.ToArray
                Else
                    Return resultList.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).Select(Function(x) x.Trim).ToArray
                End If
            End If
        End Function

    End Module

End Namespace
