' Produces the upload file extensions a form accepts: an explicit list given in extList takes
' priority, and otherwise the extensions of configured readers that allow upload are used.
Imports DrataVia.ValdaRex.ValueObjects
Imports Lorvavex.Forms.Toolbox.ServerControls

Public Module ControlTools

    Public Function GetAllowedExtentions(extList As String) As List(Of String)
        If Not String.IsNullOrWhiteSpace(extList) Then
            Dim extensions As New List(Of String)
            For Each ext As String In extList.GetValuesList(True, ",")
                ' Every asterisk and dot is removed, so "*.pdf" becomes "pdf" and "tar.gz" becomes
                ' "targz".
                extensions.Add(ext.Replace("*", String.Empty).Replace(".", String.Empty))
            Next
            If extensions.Any Then Return extensions
        End If

        ' If the list yields no entries, the reader settings decide, and the result is empty but
        ' never Nothing.
        Dim readers As Dictionary(Of String, Reader) = DrataVia.ValdaRex.Management.Settings.Readers.GetReaders()
        If readers IsNot Nothing AndAlso readers.Any Then
            Return readers.Where(Function(r) r.Value.AllowUpload).Select(Function(r) r.Value.Extention).Distinct.ToList
        Else
            Return New List(Of String)
        End If
    End Function

End Module
