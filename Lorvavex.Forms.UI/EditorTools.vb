' Fills a forms drop-down once, with a localized placeholder item followed by forms whose title is
' shown and whose Apelido is stored as the value.
Imports System.Web.UI.WebControls
Imports DrataVia.Library
Imports Lorvavex.Forms.Interfaces
Imports Lorvavex.Forms.Management
Public Module EditorTools
    Public Sub UpdateFormsDropDownList(ddlForms As DropDownList, areaId As Integer)
        ' A list that already has items is left untouched, so calling this again never appends
        ' duplicate entries.
        If (ddlForms.Items.Count > 0) Then
            Return
        End If
        ddlForms.Items.Add(New ListItem(MngGlossary.GetText("selectform"), String.Empty))
        ' When the setting is on, area 0 is passed instead of areaId and the area-1 section below
        ' is skipped.
        If (Settings.GetSetting(Of Boolean)("Lorvavex.Forms.MakeAllFormsPublic", False)) Then
            For Each f As Objects.Formulario In FormManagement.List(0, 0, Nothing, True, 0, 0, Nothing, True)
                ddlForms.Items.Add(New ListItem(f.Titulo, f.Apelido))
            Next
        Else
            For Each f As Objects.Formulario In FormManagement.List(areaId, 0, Nothing, True, 0, 0, Nothing, True)
                ddlForms.Items.Add(New ListItem(f.Titulo, f.Apelido))
            Next
            ' Area 1 forms are appended after the area's own forms with an asterisk prefix, e.g.
            ' "*Contact", and are skipped when areaId is 1 so they are not listed twice.
            If (areaId <> 1) Then
                For Each f As Objects.Formulario In FormManagement.List(1, 0, Nothing, True, 0, 0, Nothing, True)
                    ddlForms.Items.Add(New ListItem($"*{f.Titulo}", f.Apelido))
                Next
            End If
        End If
    End Sub
End Module
