' Moves a form between installations as a password-protected zip archive. GetExportedFormFiles
' starts with ExportForm, which turns the form, its fields and its data sources into XML. It
' writes that XML, plus each data source's attachments, into a temporary Export folder, zips the
' folder to MobileForm{id}.fex and returns a slash-separated path to the archive. ImportForm
' extracts such an archive into a fresh GUID-named folder and passes FormConfiguration.xml to
' ImportFormInfo, which creates or updates the records; it then copies the extracted files into
' the form's folder. PrepareImport extracts the same way but only returns the deserialized Form
' and creates nothing. Both import paths skip entries that IsInsideFolder places outside the
' extraction folder, and both delete that folder in a Finally block.
Imports Ionic.Zip
Imports SELVILOR.Alvitix.Management
Imports SELVILOR.Alvitix.Objects
Imports DrataVia
Imports DrataVia.Library
Imports DrataVia.Monitoring

Public Module Export

  ''' <summary>
  ''' Returns a path built from Form.GetPath, or Nothing when the form has no physical path,
  ''' ExportForm yields nothing, or any step throws.
  ''' </summary>
  Public Function GetExportedFormFiles(formId as Integer) as string
    Try
      Dim formPath = Management.Form.GetPhysicalPath(formId)
      If String.IsNullOrWhiteSpace(formPath) Then
        return Nothing
      End If
      ' The trailing backslash lets the plain concatenations below build paths inside the form
      ' folder.
      If ( Not formPath.EndsWith("\") ) Then
        formPath += "\"
      End If

      Dim exportPath = formPath + "Export\"
      Dim filename = exportPath + "FormConfiguration.xml"
      Folders.Create(exportPath, Nothing)

      ' Any FormConfiguration.xml left from an earlier export is removed before the new one is
      ' written.
      Library.Files.DeleteFile(filename, Nothing)
      Dim formInfoContents = ExportForm(formId)
      If String.IsNullOrWhiteSpace(formInfoContents) Then
        Return Nothing
      End If
      Library.Files.WriteFile(filename, formInfoContents, Nothing, Nothing)

      'Now, export the data source files
      Management.DataSource.List(formId, True, Nothing, True)
      For Each ds In (Management.DataSource.List(formId, True, Nothing, True))
        If ds.GetAttachments IsNot Nothing Then
          For Each attachFile In ds.GetAttachments
            ' A leading backslash is dropped, e.g. "\files\a.csv" becomes "files\a.csv", and
            ' GetFileName then gives "a.csv".
            If attachFile.StartsWith("\") Then
              attachFile = attachFile.Substring(1)
            End If
            ' Keeps the file name after its last folder separator, and it is copied from the form
            ' folder into the export folder.
            Dim attachFileNoFolder = IO.Path.GetFileName(attachFile)
            Dim toCopy = formPath + attachFileNoFolder
            Dim newLoc = exportPath + attachFileNoFolder
            ' Overwrite is on, so two attachments with the same file name in different folders
            ' leave only the last one copied in the export folder.
            IO.File.Copy(toCopy, newLoc, True)
          Next
        End If
      Next
      ' For formPath "C:\forms\7\" and formId 7 this gives "C:\forms\7\MobileForm7.fex", which
      ' sits beside the Export folder rather than inside it, so AddDirectory does not pick it up.
      Dim exportFile = String.Format("{0}MobileForm{1}.fex", formPath, formId)
      Files.DeleteFile(exportFile, Nothing)
      Using zip As ZipFile = New ZipFile(exportFile)
        ' This password must match the one PrepareImport and ImportForm set when reading the
        ' archive.
        zip.Password = "ZIP_PASSWORD"
        zip.UseUnicodeAsNecessary = True
        ' The Export folder's contents go to the archive root, so FormConfiguration.xml extracts
        ' directly into the import folder where the import methods look for it.
        zip.AddDirectory(exportPath, "")
        zip.Save()
      End Using

      ' Only the .fex archive remains after this; the staging folder is removed.
      Folders.Delete(exportPath, Nothing)
      ' Replace collapses the double slash when GetPath already ends in "/", e.g. "/forms/7/"
      ' yields "/forms/7/MobileForm7.fex".
      Return String.Format("{0}/MobileForm{1}.fex", Management.Form.GetPath(formId), formId).Replace("//", "/")
    Catch ex As Exception
      ' Failures are reported as error events and turned into a Nothing result.
      Events.Raise(EventTypes.Err, "Alvitix.Engine.Export", ex.ToString, EventCodes.Alvitix, Nothing)
      Return Nothing
    End Try
  End Function
  ''' <summary>
  ''' Builds a ALVITIX root holding Form, Fields and DataSources, with each object serialized inside
  ''' CDATA. Returns Nothing when the form is missing or has Id 0.
  ''' </summary>
  Private Function ExportForm(formId as Integer) As String
    Dim retVal As New System.Text.StringBuilder
    Dim thisForm = Management.Form.GetInfo(formId)
    If thisForm Is Nothing OrElse thisForm.Id = 0 Then Return Nothing

    retVal.AppendLine("<?xml version=""1.0"" encoding=""utf-8"" ?>")
    retVal.AppendLine("<ALVITIX>")

    retVal.AppendLine("    <Form>")
    retVal.Append("        <![CDATA[")
    ' Each object is written before its Fields and DataSources siblings; ImportFormInfo relies on
    ' reading the Form element first.
    retVal.Append(Tools.SerializeInfo(thisForm))
    retVal.AppendLine("]]>")
    retVal.AppendLine("    </Form>")

    'Now the fields
    Dim fields = Management.FormField.List(formId, True, Nothing, True)
    ' When List returns Nothing, the Fields element is left out, and ImportFormInfo then neither
    ' creates nor deletes fields for the target form.
    If fields IsNot Nothing Then
      retVal.AppendLine("    <Fields>")
      For Each fld In fields
        retVal.AppendLine("        <FormField>")
        retVal.Append("            <![CDATA[")
        retVal.Append(Tools.SerializeInfo(fld))
        retVal.AppendLine("]]>")
        retVal.AppendLine("        </FormField>")
      Next
      retVal.AppendLine("    </Fields>")
    End If

    'Now the data sources
    If Management.DataSource.List(formId, True, Nothing, True) IsNot Nothing Then
      retVal.AppendLine("    <DataSources>")
      For Each ds In Management.DataSource.List(formId, True, Nothing, True)
        retVal.AppendLine("        <DataSource>")
        retVal.Append("            <![CDATA[")
        retVal.Append(Tools.SerializeInfo(ds))
        retVal.AppendLine("]]>")
        retVal.AppendLine("        </DataSource>")
      Next
      retVal.AppendLine("    </DataSources>")
    End If
    retVal.AppendLine("</ALVITIX>")

    Return retVal.ToString
  End Function

  ''' <summary>
  ''' Returns the archive's Form object without creating records, or Nothing for a blank file name
  ''' or when the root holds no Form element.
  ''' </summary>
  Public Function PrepareImport(filename as String) as Objects.Form
    If String.IsNullOrWhiteSpace(filename) Then Return Nothing

    Dim basePath = Management.Form.GetBasePath
    If ( Not basePath.EndsWith("\") ) Then
      basePath += "\"
    End If

    ' A new GUID folder per call keeps separate imports from extracting into the same place.
    Dim importPath As String = String.Format("{0}Import\{1}\", basePath, Guid.NewGuid)
    Try
      Folders.Create(importPath, Nothing)
      Using zip As ZipFile = ZipFile.Read(filename)
        zip.UseUnicodeAsNecessary = True
        zip.Password = "ZIP_PASSWORD"
        For Each e As ZipEntry In zip
          ' Entries whose path resolves outside importPath, such as "..\x.dll", are skipped
          ' instead of extracted.
          If Not IsInsideFolder(importPath, e.FileName) Then Continue For
          e.Extract(importPath, ExtractExistingFileAction.OverwriteSilently)
        Next
        zip.Dispose()
      End Using

      Dim xmlFile As String = importPath + "FormConfiguration.xml"
      Dim importFile As String = Files.ReadFile(xmlFile, Nothing, Nothing)

      Dim configdoc As New Xml.XmlDocument
      configdoc.LoadXml(importFile)
      ' ChildNodes(0) is the XML declaration, so ChildNodes(1) is the ALVITIX root written by
      ' ExportForm.
      For Each file As Xml.XmlNode In configdoc.ChildNodes(1).ChildNodes
        If file.Name = "Form" Then
          ' Returns on the first Form element; the Finally block still deletes the import folder.
          Return Tools.DeserializeInfo(Of Objects.Form)(file.InnerText.Replace("<![CDATA[", String.Empty).Replace("]]>", String.Empty))
        End If
      Next

      Return Nothing

    Finally
      ' Runs on every exit, including exceptions from reading the archive or parsing the XML,
      ' which are not caught here and reach the caller.
      Folders.Delete(importPath, Nothing)
    End Try

  End Function

  ''' <summary>
  ''' Returns the created or updated form id, or 0 when ImportFormInfo fails; archive and copy
  ''' exceptions propagate after the temporary folder is removed.
  ''' </summary>
  Public Function ImportForm(filename As String, updateFormId As integer, newTableName As String, _
                             newFormTitle as String, areaId as Integer) As Integer
    Dim basePath = Management.Form.GetBasePath
    If ( Not basePath.EndsWith("\") ) Then
      basePath += "\"
    End If

    Dim importPath As String = String.Format("{0}Import\{1}\", basePath, Guid.NewGuid)
    Dim formPath As String
    Try
      Folders.Create(importPath, Nothing)
      Using zip As ZipFile = ZipFile.Read(filename)
        zip.UseUnicodeAsNecessary = True
        zip.Password = "ZIP_PASSWORD"
        For Each e As ZipEntry In zip
          If Not IsInsideFolder(importPath, e.FileName) Then Continue For
          e.Extract(importPath, ExtractExistingFileAction.OverwriteSilently)
        Next
        zip.Dispose()
      End Using

      Dim xmlFile As String = importPath + "FormConfiguration.xml"
      ' The records must be written first because the destination folder is looked up from the id
      ' this returns.
      Dim formId = ImportFormInfo(Files.ReadFile(xmlFile, Nothing, Nothing), updateFormId, newTableName, newFormTitle, areaId)
      If formId = 0 Then Return 0

      formPath = Management.Form.GetPhysicalPath(formId)
      If ( Not formPath.EndsWith("\") ) Then
        formPath += "\"
      End If
      ' Every extracted file, FormConfiguration.xml included, is copied into the form folder, so
      ' attachments land where the export took them from.
      Folders.Copy(importPath, formPath, False, Nothing)

      Return formId
    Finally
      Folders.Delete(importPath, Nothing)
    End Try

  End Function

  ''' <summary>
  ''' Form must precede Fields and DataSources, since they take formId and compatible from it. With
  ''' updateFormId 0 everything is created afresh with ids cleared; otherwise records are matched by
  ''' GUID and updated, deleted when absent from the file, or created when new.
  ''' </summary>
  Private Function ImportFormInfo(formInfo As String, updateFormId As Integer, newTableName As String, _
                                  newFormTitle as String, areaId as Integer) As Integer
    Try
      Dim configdoc As New Xml.XmlDocument
      configdoc.LoadXml(formInfo)
      Dim formId As Integer = 0
      Dim compatible As boolean = false
      For Each file As Xml.XmlNode In configdoc.ChildNodes(1).ChildNodes
        If file.Name = "Form" Then
          Dim formObj As Objects.Form = Tools.DeserializeInfo(Of Objects.Form)(file.InnerText.Replace("<![CDATA[", String.Empty).Replace("]]>", String.Empty))
          formObj.AreaId = areaId
          If Not String.IsNullOrWhiteSpace(newTableName) Then
            formObj.TableName = newTableName
          End If
          If Not String.IsNullOrWhiteSpace(newFormTitle) Then
            formObj.Title = newFormTitle
          End If
          If updateFormId = 0 Then
            ' A fresh GUID is assigned to the created form, and formId is read back from formObj
            ' after Create.
            formObj.GUID = Guid.NewGuid.ToString
            Management.Form.Create(formObj, False)
            formId = formObj.Id
          Else
            formObj.Id = updateFormId
            Management.Form.Update(formObj)
            formId = updateFormId
          End If
          ' This flag is passed to every FormField Create and Update call that follows.
          compatible = formObj.CompatibleFormat
        ElseIf file.Name = "Fields" Then
          Dim fields As New List(Of Objects.FormField)
          For Each fld As Xml.XmlNode In file.ChildNodes
            Dim fldTxt As String = fld.InnerText.Replace("<![CDATA[", String.Empty).Replace("]]>", String.Empty)
            ' The text is deserialized once as a base FormField so TypeConverter can pick the
            ' concrete type, then again as that runtime type so subtype data is kept.
            Dim fldTypes = TypeConverter.GetTypedObj(Tools.DeserializeInfo(Of Objects.FormField)(fldTxt))
            Dim fldObj As Objects.FormField = CType(Tools.DeserializeInfo(fldTxt, fldTypes.GetType), Objects.FormField)
            fldObj.FormId = formId
            If fldObj.DataFields IsNot Nothing Then
              For Each fd As FieldDataConfig In fldObj.DataFields
                ' Each data config is pointed back at its parent field object before saving.
                fd.Field = fldObj
              Next
            End If
            fields.Add(fldObj)
          Next
          If updateFormId = 0 Then
            If fields.Count Then
              For Each fld In fields
                ' Clearing ids makes Create insert new rows instead of reusing the source
                ' installation's ids.
                fld.Id = 0
                If fld.DataFields IsNot Nothing Then
                  For Each fd As FieldDataConfig In fld.DataFields
                    fd.Id = 0
                  Next
                End If
                Management.FormField.Create(fld, compatible)
              Next
            End If
          Else
            'Go through the existing fields.  If it still exists, update.  If not, delete
            Dim existingFields = Management.FormField.List(formId, True, Nothing, True)
            For Each existingField In existingFields
              Dim eFld = existingField
              ' An existing field whose GUID is absent from the file is deleted; a matching one
              ' takes over the existing Id.
              Dim fldCheck = (From f In fields Where (f.GUID = eFld.GUID)).Select(Function(f) f).FirstOrDefault
              If fldCheck Is Nothing Then
                Management.FormField.Delete(eFld.Id)
              Else
                fldCheck.Id = eFld.Id
                If fldCheck.DataFields IsNot Nothing Then
                  For Each fd In fldCheck.DataFields
                    Dim fdKey = fd.NameKey
                    ' Data configs are matched within the field by NameKey; unmatched ones get Id
                    ' 0 so they are created.
                    Dim eFdCheck = If(eFld.DataFields Is Nothing, Nothing, (From f In eFld.DataFields Where (f.NameKey = fdKey)).FirstOrDefault)
                    If eFdCheck IsNot Nothing Then
                      fd.Id = eFdCheck.Id
                    Else
                      fd.Id = 0
                    End If
                  Next
                End If
                Management.FormField.Update(fldCheck, compatible)
                ' Removing matched fields leaves only new ones for the create loop below.
                fields.Remove(fldCheck)
              End If
            Next
            For Each fld In fields
              fld.Id = 0
              If fld.DataFields IsNot Nothing Then
                For Each fd As FieldDataConfig In fld.DataFields
                  fd.Id = 0
                Next
              End If
              Management.FormField.Create(fld, compatible)
            Next
          End If
        ElseIf file.Name = "DataSources" Then
          Dim datasources As New List(Of Objects.DataSource)
          For Each ds As Xml.XmlNode In file.ChildNodes
            Dim dsObj As Objects.DataSource = Tools.DeserializeInfo(Of Objects.DataSource)(ds.InnerText.Replace("<![CDATA[", String.Empty).Replace("]]>", String.Empty))
            dsObj.FormId = formId
            datasources.Add(dsObj)
          Next
          If updateFormId = 0 Then
            If datasources.Count Then
              For Each ds In datasources
                ds.Id = 0
                Management.DataSource.Create(ds)
              Next
            End If
          Else
            'Check the existing data sources
            Dim existingDSs = Management.DataSource.List(formId, True, Nothing, True)
            For Each existingDS In existingDSs
              Dim eDS = existingDS
              ' Data sources follow the same GUID matching as fields: delete, update, or create.
              Dim dsCheck = (From ds In datasources Where (ds.GUID = eDS.GUID)).Select(Function(ds) ds).FirstOrDefault
              If dsCheck Is Nothing Then
                Management.DataSource.Delete(eDS.Id)
              Else
                dsCheck.Id = eDS.Id
                Management.DataSource.Update(dsCheck)
                datasources.Remove(dsCheck)
              End If
            Next
            For Each ds In datasources
              ds.Id = 0
              Management.DataSource.Create(ds)
            Next
          End If
        End If
      Next

      Return formId
    Catch ex As Exception
      Events.Raise(EventTypes.Err, "Mobile.Import", ex.ToString, EventCodes.Alvitix, Nothing)
      Return 0
    End Try
  End Function

  ''' <summary>
  ''' Resolves the entry against the normalized base and requires the result to start with it; e.g.
  ''' base "C:\imp\a\" and entry "..\b\x.xml" gives "C:\imp\b\x.xml", which fails. The trailing
  ''' separator stops a sibling such as "C:\imp\a2\" from passing.
  ''' </summary>
  Private Function IsInsideFolder(baseFolder As String, entryName As String) As Boolean
    Dim fullBase = IO.Path.GetFullPath(baseFolder)
    If Not fullBase.EndsWith(IO.Path.DirectorySeparatorChar.ToString()) Then
      fullBase += IO.Path.DirectorySeparatorChar
    End If
    Dim target = IO.Path.GetFullPath(IO.Path.Combine(fullBase, entryName))
    Return target.StartsWith(fullBase, StringComparison.OrdinalIgnoreCase)
  End Function

End Module
