' Generates Visual Basic source for a published form from embedded text templates and the form's
' field configuration. It compiles that source into a library at run time and hands the assembly
' to ClassManagement for caching. BuildForm drives the flow: it reuses stored source or has
' GetFullScript assemble it, compiles it through CompileObject, and writes the form record back
' whether or not the build succeeded. GetFullScript fills a base template with four generated
' sections (data class, management, services and UI), each built by its own helper from the same
' field list. Templates are read once from manifest resources and kept in a shared dictionary
' guarded by a lock.
Imports System.IO
Imports System.CodeDom.Compiler
Imports System.Text

Public Module Build
    ''' <summary>
    ''' Cache of template text keyed by manifest resource name, filled lazily by GetTemplateCode and
    ''' shared by all callers, so every access goes through SyncLock on this instance.
    ''' </summary>
    Private _templateCodes As New Dictionary(Of String, String)

    ''' <summary>
    ''' Builds and caches the compiled class for one published form. When no published form is found
    ''' for publishId the call does nothing. Generation and compile failures are thrown as
    ''' exceptions after their message is written into the stored source.
    ''' </summary>
    Public Sub BuildForm(formId As Integer, publishId As Integer)
        Dim fd As Alvitix.Objects.PublishedForm = SELVILOR.Alvitix.Management.PublishedForm.GetInfo(publishId)
        If fd IsNot Nothing Then
            Try
                DrataVia.Library.Trace.Write("Alvitix.ObjectCompile", "Object compile start.")
                'form info 1st
                Dim className = Alvitix.Management.Tools.GetClassName(formId, publishId)
                'create script
                If String.IsNullOrWhiteSpace(fd.Source) Then
                    ' Source is generated only when the stored source is blank, so a source saved
                    ' by an earlier run, including one that failed to compile, is compiled again
                    ' as it stands.
                    Dim s As String = GetFullScript(formId, publishId)
                    fd.Source = s
                End If
                DrataVia.Library.Trace.Write("Alvitix.ObjectCompile", fd.Source)

                If (String.IsNullOrWhiteSpace(fd.Source)) Then
                    Dim message As String = String.Format("Error creating control script for {0}!", className)
                    ' The leading apostrophe turns the message into a VB comment line, so the
                    ' saved source stays compilable and records why this build failed.
                    fd.Source = "'" & message & vbNewLine & fd.Source
                    Throw New Exception(message)
                End If
                'compile
                Dim result = CompileObject(fd.Source, className)
                ' CompileObject has already raised a monitoring event for each compiler error, so
                ' only a summary message is thrown here.
                If Not result.Success Then
                    Dim message As String = String.Format("Could not compile {0}!", className)
                    fd.Source = "'" & message & vbNewLine & fd.Source
                    Throw New Exception(message)
                End If
                'cache
                ClassManagement.CacheCompiledAssembly(result.CompiledAssembly, className, publishId)
            Finally
                ' Runs on success and on every exception above, so the generated or
                ' error-annotated source is always persisted.
                SELVILOR.Alvitix.Management.PublishedForm.Update(fd)
                DrataVia.Library.Trace.Write("Alvitix.ObjectCompile", "Object compile end.")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Assembles the complete source for one form and publication. A publishId of 0 resolves to the
    ''' last published configuration. It throws when the form record is missing or has Id 0, and
    ''' when the published configuration has no fields.
    ''' </summary>
    Private Function GetFullScript(formId As Integer, Optional publishId As Integer = 0) As String
        Dim formInfo As Alvitix.Objects.Form = SELVILOR.Alvitix.Management.Form.GetInfo(formId)
        If formInfo Is Nothing OrElse formInfo.Id = 0 Then Throw New Exception(String.Format("Cannot fetch form configuration information for {0}.", formId))
        ' The resolved id feeds both the class name and the %%PUBLISHID%% placeholder, so both
        ' refer to the same publication.
        If publishId = 0 Then
            publishId = SELVILOR.Alvitix.Management.PublishedForm.GetLastPublishedConfigId(formId)
        End If
        Dim fieldsInfo As IEnumerable(Of SELVILOR.Alvitix.Objects.FormField) = SELVILOR.Alvitix.Management.PublishedForm.GetPublishedConfig(formId, publishId).Fields
        If fieldsInfo Is Nothing OrElse fieldsInfo.Count = 0 Then Throw New Exception(String.Format("Cannot fetch fields configuration for {0}.", formInfo.Title))
        Dim mainClassName As String = Alvitix.Management.Tools.GetClassName(formId, publishId)
        Dim objectScript = Engine.Build.GetObjectScript(formInfo, mainClassName, fieldsInfo, publishId)
        Dim managementScript = Engine.Build.GetManagementScript(formInfo, mainClassName, fieldsInfo)
        Dim servicesScript = Engine.Build.GetServicesScript(formInfo, mainClassName, fieldsInfo)
        Dim uiScript = Engine.Build.GetInterfaceScript(formInfo, mainClassName, fieldsInfo)
        ' %%CLASSNAME%% is replaced before the sections are inserted, so any placeholder left
        ' inside a section would survive. Each helper therefore resolves its own class name first.
        Return GetTemplateCode("SELVILOR.Alvitix.Engine.BaseTemplate.txt").Replace("%%CLASSNAME%%", mainClassName).
            Replace("%%PUBLISHID%%", CStr(publishId)).
            Replace("%%FORMOBJECT%%", objectScript).
            Replace("%%MANAGEMENTCODE%%", managementScript).
            Replace("%%SERVICESCODE%%", servicesScript).
            Replace("%%UICODE%%", uiScript)
    End Function

    ''' <summary>
    ''' Emits the serializable data class deriving from DBBaseObject, with one auto-property per
    ''' data field and a constructor that seeds the identifier field.
    ''' </summary>
    Private Function GetObjectScript(formInfo As Alvitix.Objects.Form, mainClassName As String, fieldsInfo As IEnumerable(Of Alvitix.Objects.FormField), publishId As Integer) As String
        Dim fields As IEnumerable(Of Alvitix.Objects.DataField) = Alvitix.Management.DataFields.GetDataFields(fieldsInfo)
        Dim ret As New StringBuilder
        ret.AppendLine("                     <Serializable()>")
        ret.AppendFormat("                     Public Class {0}", mainClassName)
        ret.AppendLine()
        ret.AppendLine("                         Inherits SELVILOR.Alvitix.Objects.DBBaseObject")
        For Each f In fields
            ' The primary key column is always typed Integer, whatever its configured type, so
            ' that the pkValue comparisons in the generated code work on it. Every other field
            ' takes its type from GetPropertyType.
            If f.ColumnName.Equals(Alvitix.Objects.Defaults.GetPKFieldName(formInfo.CompatibleFormat), StringComparison.OrdinalIgnoreCase) Then
                ret.AppendFormat("                         Public Property {0} As Integer", f.Name)
            ElseIf f.FieldSize > 0 AndAlso f.FieldSize < 4000 AndAlso f.FieldType = Alvitix.Objects.Constants.FieldTypeValues.TEXT Then
                ret.AppendFormat("                         Public Property {0} As {1}", f.Name, GetPropertyType(f))
            Else
                ret.AppendFormat("                         Public Property {0} As {1}", f.Name, GetPropertyType(f))
            End If
            ret.AppendLine()
        Next
        ' Every new instance gets a fresh GUID string in the identifier field. GetDefaults does
        ' the same on the UI side for new items.
        ret.AppendLine("                           Public Sub New()")
        'set guid value when first creating the object (guid fieldname is aka 'identifier' )
        ret.AppendFormat("                             Me.{0} = System.Guid.NewGuid().ToString()", Alvitix.Objects.Defaults.GetIdentifierFieldName(formInfo.CompatibleFormat))
        ret.AppendLine()
        ret.AppendLine("                           End Sub")
        ret.Append("                       End Class")
        Return ret.ToString()
    End Function

    Private Function GetManagementScript(formInfo As Alvitix.Objects.Form, mainClassName As String, fieldsInfo As IEnumerable(Of Alvitix.Objects.FormField)) As String
        ' %%OPTIONALOVERLOADS%% must be replaced before %%CLASSNAME%% because the MoveAttachments
        ' code it inserts contains that placeholder itself.
        Return GetTemplateCode("SELVILOR.Alvitix.Engine.Management.txt").
            Replace("%%ONMODELCREATINGMETHOD%%", Engine.Build.GetModelCreatingMethodScript(formInfo, mainClassName, fieldsInfo)).
            Replace("%%GETOBJECTMETHOD%%", Engine.Build.GetObjectMethodScript(mainClassName, formInfo.CompatibleFormat, fieldsInfo)).
            Replace("%%GETXMLDATAMETHOD%%", Engine.Build.GetXMLDataScript(mainClassName, formInfo.TableName, fieldsInfo)).
            Replace("%%OPTIONALOVERLOADS%%", Engine.Build.GetOptionalOverloads(fieldsInfo)).
            Replace("%%SETVALUEMETHOD%%", Engine.Build.SetValueMethodScript(mainClassName, fieldsInfo)).
            Replace("%%GETVALUEMETHOD%%", Engine.Build.GetValueMethodScript(mainClassName, fieldsInfo)).
            Replace("%%CLASSNAME%%", mainClassName).
            Replace("%%PKFIELDNAME%%", Alvitix.Objects.Defaults.GetPKFieldName(formInfo.CompatibleFormat))
    End Function

    ''' <summary>
    ''' The only optional overload generated is MoveAttachments. It comes back as an empty string
    ''' when the form has no attachment fields.
    ''' </summary>
    Private Function GetOptionalOverloads(fieldsInfo As IEnumerable(Of Alvitix.Objects.FormField)) As String
        Return GetMoveAttachmentsMethodScript(fieldsInfo)
    End Function

    ''' <summary>
    ''' Emits an override that runs each attachment column of a typed item through the mover
    ''' callback and saves the item only when at least one stored path changed.
    ''' </summary>
    Private Function GetMoveAttachmentsMethodScript(fieldsInfo As IEnumerable(Of Alvitix.Objects.FormField)) As String
        Dim ret As New StringBuilder
        ' Only fields whose runtime type is AttachmentField qualify. With none, no method is
        ' emitted and the base class behaviour is left alone.
        Dim att() As Alvitix.Objects.FormField = fieldsInfo.Where(Function(f) TypeOf f Is Alvitix.Objects.AttachmentField).ToArray()
        If att IsNot Nothing AndAlso att.Any Then
            ret.AppendLine("Public Overrides Sub MoveAttachments(itemInfo As SELVILOR.Alvitix.Objects.DBBaseObject, mover As Func(Of String, String, String, String))
    Dim aux = TryCast(itemInfo, Objects.%%CLASSNAME%%)
    If aux IsNot Nothing Then
        Dim newfile As String
        Dim changed = False")
            For Each a As Alvitix.Objects.FormField In att
                For Each fc As Alvitix.Objects.FieldDataConfig In a.DataFields
                    ' FieldFormat is a composite format string applied to the field name, so a
                    ' format of "{0}_File" on a field named "Doc" gives the property "Doc_File".
                    Dim dataField As String = String.Format(fc.FieldFormat, a.Name)
                    ' The mover receives the property name, the display title (the field name when
                    ' there is no title) and the current value. Quotes in the title are doubled so
                    ' they stay valid inside the generated string literal.
                    ret.AppendFormat("
If Not String.IsNullOrWhiteSpace(aux.{0}) Then
    newfile = mover(""{0}"", ""{1}"", aux.{0})
    changed = changed OrElse Not aux.{0}.Equals(newfile, StringComparison.InvariantCultureIgnoreCase)
    aux.{0} = newfile
End If

", dataField, If(a.Title, a.Name).Replace("""", """"""))
                Next
            Next
            ' Paths are compared case-insensitively, so a mover that only changes letter case does
            ' not trigger Update.
            ret.AppendLine("If changed Then
            Update(aux)
        End If
    End If
End Sub")
        End If
        Return ret.ToString()
    End Function

    ''' <summary>
    ''' Produces Entity Framework fluent mappings: one line binding the class to the form's table
    ''' and key, then one column-name mapping per data field. Nothing is emitted when GetDataFields
    ''' returns Nothing.
    ''' </summary>
    Private Function GetModelCreatingMethodScript(formInfo As Alvitix.Objects.Form, mainClassName As String, fieldsInfo As IEnumerable(Of Alvitix.Objects.FormField)) As String
        Dim ret As New StringBuilder
        Dim fields As IEnumerable(Of Alvitix.Objects.DataField) = Alvitix.Management.DataFields.GetDataFields(fieldsInfo)
        If (fields IsNot Nothing) Then
            ' Format slot {0} is the line break. For table "Orders" with key "Id" this yields
            ' modelBuilder.Entity(Of Objects.X)().ToTable("Orders").HasKey(Function(o) o.Id).
            ret.AppendFormat("					modelBuilder.Entity(Of Objects.{1})().ToTable(""{2}"").HasKey(Function(o) o.{3}){0}",
                vbNewLine,
                mainClassName,
                formInfo.TableName,
                Alvitix.Objects.Defaults.GetPKFieldName(formInfo.CompatibleFormat))
            For Each f In fields
                ret.AppendFormat("					modelBuilder.Entity(Of Objects.{1})().Property(Function(o) o.{2}).HasColumnName(""{3}""){0}",
                    vbNewLine,
                    mainClassName,
                    f.Name,
                    f.ColumnName)
            Next
        End If
        Return ret.ToString()
    End Function


    ''' <summary>
    ''' Emits the body of a method that builds an item from a values dictionary keyed by form field
    ''' name. A nonzero pkValue starts from the stored item. Each configured field is then set from
    ''' values, or, when an existing item lacks that key, its property is added to
    ''' UpdatedProperties.
    ''' </summary>
    Private Function GetObjectMethodScript(mainClassName As String, compatible As Boolean, fieldsInfo As IEnumerable(Of Alvitix.Objects.FormField)) As String
        Dim ret As New StringBuilder
        ret.AppendFormat("                               Dim returnValue as new Alvitix.Dynamic.Objects.{0}", mainClassName)
        ret.AppendLine()
        ' For a new item (pkValue 0) the freshly constructed object is kept, so its
        ' constructor-assigned identifier GUID stays in place.
        ret.AppendFormat("                               If pkValue <> 0 Then returnValue = TryCast(GetInfo(pkValue), Alvitix.Dynamic.Objects.{0}){1}", mainClassName, vbNewLine)
        ret.AppendLine("                               Dim myDate As System.DateTime")
        ' An empty or missing dictionary returns the loaded or new item unchanged.
        ret.AppendLine("                               If values Is Nothing OrElse values.Keys.Count = 0 Then Return returnValue")
        ret.AppendLine("                               With returnValue")
        Dim addedFields = New List(Of String)()
        For Each ffield As Alvitix.Objects.FormField In fieldsInfo
            ffield = Alvitix.Objects.TypeConverter.GetTypedObj(ffield)
            ' Fields without data columns and the primary key column are skipped. The key is never
            ' set from input.
            If ffield.DataFields IsNot Nothing AndAlso ffield.DataFields.Any AndAlso Not ffield.ColumnName.Equals(Alvitix.Objects.Defaults.GetPKFieldName(compatible), StringComparison.OrdinalIgnoreCase) Then
                Dim dataField As String = String.Format(ffield.DataFields(0).FieldFormat, ffield.Name)
                If ffield.DataFields.Count = 1 Then
                    Dim colName As String = String.Format(ffield.DataFields(0).FieldFormat, ffield.ColumnName)
                    ' Fields whose single column is marked IsMultiple share one column,
                    ' deduplicated by formatted column name, so only the first such field emits
                    ' code. Non-multiple fields always emit code.
                    If Not ffield.DataFields(0).IsMultiple OrElse Not addedFields.Contains(colName) Then
                        addedFields.Add(colName)
                        ret.AppendFormat("                                   If values.ContainsKey(""{0}"") Then", ffield.Name)
                        ret.AppendLine()
                        ret.AppendFormat("                                       .SetProperty(""{0}"", values(""{1}""), .{0})", dataField, ffield.Name)
                        ret.AppendLine()
                        ret.AppendLine("                                   ElseIf pkValue <> 0 Then")
                        ret.AppendFormat("                                       .UpdatedProperties.Add(""{0}"")", dataField)
                        ret.AppendLine()
                        ret.AppendLine("                                   End If")
                    End If
                Else
                    ' Fields with several columns split one input value through the matching form
                    ' field's LoadColumnValues and set each resulting column by its formatted
                    ' name.
                    ret.AppendFormat("                                   If values.ContainsKey(""{0}"") Then", ffield.Name)
                    ret.AppendLine()
                    ret.AppendFormat("                                       Dim formField = (From f In formFields Where f.Name.Equals(""{0}"", StringComparison.OrdinalIgnoreCase) Select f).FirstOrDefault()", ffield.Name)
                    ret.AppendLine()
                    ret.AppendFormat("                                       Dim compositeValues = formField.LoadColumnValues(""{0}"", values(""{0}""))", ffield.Name)
                    ret.AppendLine()
                    For Each fdata As Alvitix.Objects.FieldDataConfig In ffield.DataFields
                        Dim colName As String = String.Format(fdata.FieldFormat, ffield.Name)
                        ret.AppendFormat("                                       If compositeValues IsNot Nothing AndAlso compositeValues.ContainsKey(""{0}"") Then", colName)
                        ret.AppendLine()
                        ret.AppendFormat("                                           .SetProperty(""{0}"", compositeValues(""{0}""), .{0})", colName)
                        ret.AppendLine()
                        ret.AppendLine("                                       ElseIf pkValue <> 0 Then")
                        ret.AppendFormat("                                           .UpdatedProperties.Add(""{0}"")", colName)
                        ret.AppendLine()
                        ret.AppendLine("                                       End If")
                    Next
                    ret.AppendLine("                                   End If")

                End If
            End If
        Next
        ret.AppendLine("                               End With")
        ret.AppendLine("                               Return returnValue")
        Return ret.ToString()
    End Function

    ''' <summary>
    ''' Emits statements adding one XElement per distinct data column to an element i, which the
    ''' template supplies. The document root is named after the table.
    ''' </summary>
    Private Function GetXMLDataScript(mainClassName As String, tableName As String, fieldsInfo As IEnumerable(Of Alvitix.Objects.FormField)) As String
        Dim ret As New StringBuilder
        ret.AppendFormat("Dim d = New XDocument(New XDeclaration(""1.0"", ""ISO-8859-1"", ""yes""), New XElement(""{0}"", i)){1}", tableName, vbNewLine)
        Dim addedFields = New List(Of String)()
        ' Deleted fields and fields without data columns are left out of the XML.
        For Each ffield As Alvitix.Objects.FormField In fieldsInfo.Where(Function(f) Not f.Delete AndAlso f.DataFields IsNot Nothing AndAlso f.DataFields.Count > 0).Select(Function(f) f)
            For Each fc As Alvitix.Objects.FieldDataConfig In ffield.DataFields
                Dim colName As String = String.Format(fc.FieldFormat, ffield.ColumnName)
                ' Deduplication uses the formatted column name, so two fields mapped to the same
                ' column yield a single element, taken from the first field.
                If Not addedFields.Contains(colName) Then
                    addedFields.Add(colName)
                    Dim dataField As String = String.Format(fc.FieldFormat, ffield.Name)
                    ret.AppendFormat("                               i.Add(new XElement(""{0}"", itemInfo.{0})){1}", dataField, vbNewLine)
                End If
            Next
        Next
        Return ret.ToString()
    End Function

    ''' <summary>
    ''' Emits a Select Case that assigns a value to the property named by propertyName and records
    ''' that name in UpdatedProperties once.
    ''' </summary>
    Private Function SetValueMethodScript(mainClassName As String, fieldsInfo As IEnumerable(Of Alvitix.Objects.FormField)) As String
        Dim ret As New StringBuilder
        ret.AppendFormat("                               Dim typedObject = CType(itemInfo, Alvitix.Dynamic.Objects.{0})", mainClassName)
        ret.AppendLine()
        ret.AppendLine("                               Select Case propertyName")
        Dim addedFields = New List(Of String)()
        For Each ffield As Alvitix.Objects.FormField In fieldsInfo
            If ffield.DataFields IsNot Nothing AndAlso ffield.DataFields.Any Then
                For Each fdata As Alvitix.Objects.FieldDataConfig In ffield.DataFields
                    Dim dataField As String = String.Format(fdata.FieldFormat, ffield.Name)
                    ' Non-multiple columns are deduplicated by property name and IsMultiple
                    ' columns by column name, so fields sharing a column produce one Case, for the
                    ' first field's property.
                    If Not fdata.IsMultiple Then
                        If addedFields.Contains(dataField) Then Continue For
                        addedFields.Add(dataField)
                    Else
                        Dim colName As String = String.Format(fdata.FieldFormat, ffield.ColumnName)
                        If addedFields.Contains(colName) Then Continue For
                        addedFields.Add(colName)
                    End If
                    ret.AppendFormat("                                   Case ""{0}""", dataField)
                    ret.AppendLine()
                    ret.AppendFormat("                                       typedObject.{0} = value", dataField)
                    ret.AppendLine()
                    ret.AppendFormat("                                       If Not typedObject.UpdatedProperties.Contains(""{0}"") Then typedObject.UpdatedProperties.Add(""{0}"")", dataField)
                    ret.AppendLine()
                Next
            End If
        Next
        ret.AppendLine("                               End Select")
        Return ret.ToString()
    End Function

    ''' <summary>
    ''' Mirrors SetValueMethodScript with the same deduplication, so the getter and setter cover the
    ''' same set of property names.
    ''' </summary>
    Private Function GetValueMethodScript(mainClassName As String, fieldsInfo As IEnumerable(Of Alvitix.Objects.FormField)) As String
        Dim ret As New StringBuilder
        ret.AppendFormat("                               Dim typedObject = CType(itemInfo, Alvitix.Dynamic.Objects.{0})", mainClassName)
        ret.AppendLine()
        ret.AppendLine("                               Select Case propertyName")
        Dim addedFields = New List(Of String)()
        For Each ffield As Alvitix.Objects.FormField In fieldsInfo
            If ffield.DataFields IsNot Nothing AndAlso ffield.DataFields.Any Then
                For Each fdata As Alvitix.Objects.FieldDataConfig In ffield.DataFields
                    Dim dataField As String = String.Format(fdata.FieldFormat, ffield.Name)
                    If Not fdata.IsMultiple Then
                        If addedFields.Contains(dataField) Then Continue For
                        addedFields.Add(dataField)
                    Else
                        Dim colName As String = String.Format(fdata.FieldFormat, ffield.ColumnName)
                        If addedFields.Contains(colName) Then Continue For
                        addedFields.Add(colName)
                    End If
                    ret.AppendFormat("                                   Case ""{0}""", dataField)
                    ret.AppendLine()
                    ret.AppendFormat("                                       Return typedObject.{0}", dataField)
                    ret.AppendLine()
                Next
            End If
        Next
        ' An unknown property name returns Nothing instead of throwing.
        ret.AppendLine("                                   Case Else")
        ret.AppendLine("                                       Return Nothing")
        ret.AppendLine("                               End Select")
        Return ret.ToString()
    End Function

    ''' <summary>
    ''' The services section needs only the class name. The form and field arguments are not read
    ''' here.
    ''' </summary>
    Private Function GetServicesScript(formInfo As Alvitix.Objects.Form, mainClassName As String, fieldsInfo As IEnumerable(Of Alvitix.Objects.FormField)) As String
        Return GetTemplateCode("SELVILOR.Alvitix.Engine.Services.txt").Replace("%%CLASSNAME%%", mainClassName)
    End Function

    ''' <summary>
    ''' Concatenates each field's init, declare, load and read fragments into the UI template in
    ''' field order. The save fragments receive the full field list and the form as context.
    ''' </summary>
    Private Function GetInterfaceScript(formInfo As Alvitix.Objects.Form, mainClassName As String, fieldsInfo As IEnumerable(Of Alvitix.Objects.FormField)) As String
        Dim ret As String = GetTemplateCode("SELVILOR.Alvitix.Engine.UI.txt").Replace("%%CLASSNAME%%", mainClassName)
        Dim init As New StringBuilder
        Dim [declare] As New StringBuilder
        Dim load As New StringBuilder
        Dim save As New StringBuilder
        Dim hasDefaultAction As Boolean = False
        For Each field As Alvitix.Objects.FormField In fieldsInfo
            init.Append(field.GetUIInitCode())
            [declare].Append(field.GetUIDeclareCode())
            load.Append(field.GetUILoadItemCode())
            save.Append(field.GetUIReadFieldCode(fieldsInfo, formInfo))
            hasDefaultAction = hasDefaultAction OrElse (TypeOf field Is Alvitix.Objects.ActionField)
        Next
        ' A default action is injected only when no field is an ActionField, so a form always ends
        ' up with at least one action.
        If Not hasDefaultAction Then
            init.Append(Alvitix.Objects.ActionField.GetUIDefaultActionInitCode())
            [declare].Append(Alvitix.Objects.ActionField.GetUIDefaultActionDeclareCode())
        End If
        ret = ret.Replace("%%ONINIT%%", init.ToString()).Replace("%%DECLARATIONS%%", [declare].ToString())
        ret = ret.Replace("%%LOAD%%", load.ToString()).Replace("%%DEFAULTS%%", GetDefaults(formInfo)).Replace("%%SAVE%%", save.ToString())
        Return ret
    End Function

    ''' <summary>
    ''' Emits UI code that fills hidden controls, whose names are the field names prefixed with "n",
    ''' from the item id, user id and related item id.
    ''' </summary>
    Private Function GetDefaults(formInfo As Alvitix.Objects.Form) As String
        Dim ret As New StringBuilder
        ' With a key field named "Id" this line becomes "nId.Value = itemid".
        ret.AppendFormat("        n{0}.Value = itemid", Alvitix.Objects.Defaults.GetPKFieldName(formInfo.CompatibleFormat))
        ret.AppendLine()
        ret.AppendLine("        If itemid = 0 Then")
        ret.AppendFormat("            n{0}.Value = Guid.NewGuid().ToString()", Alvitix.Objects.Defaults.GetIdentifierFieldName(formInfo.CompatibleFormat))
        ret.AppendLine()
        ret.AppendLine("        End If")
        ret.AppendFormat("        n{0}.Value = userId", Alvitix.Objects.Defaults.GetUserIdFieldName(formInfo.CompatibleFormat))
        ret.AppendLine()
        ret.AppendLine("        nITEMID.Value = relatedItemId")
        Return ret.ToString()
    End Function

    ''' <summary>
    ''' File.Delete does nothing when the file is absent, so a first build needs no prior assembly.
    ''' </summary>
    Private Sub DeleteCompiledAssembly(classname As String)
        IO.File.Delete(Alvitix.Management.Tools.GetAssemblyFullPath(classname))
    End Sub

    ''' <summary>
    ''' Removes any earlier output for the class, then compiles the source as a library with debug
    ''' information against framework assemblies and the engine's own assemblies.
    ''' </summary>
    Private Function CompileObject(sourceCode As String, className As String) As CompilationResult
        DeleteCompiledAssembly(className)
        Dim vbProvider As VBCodeProvider = New VBCodeProvider()
        Dim cp As CompilerParameters = New CompilerParameters()
        cp.ReferencedAssemblies.Add("system.dll")
        cp.ReferencedAssemblies.Add("system.xml.dll")
        cp.ReferencedAssemblies.Add("system.xml.linq.dll")
        cp.ReferencedAssemblies.Add("system.data.dll")
        cp.ReferencedAssemblies.Add("system.core.dll")
        cp.ReferencedAssemblies.Add("system.web.dll")
        ' The engine assemblies and EntityFramework.dll are resolved from the folder holding this
        ' assembly, so they must be deployed side by side.
        Dim binfolder As String = System.IO.Path.GetDirectoryName(New Uri(GetType(Build).Assembly.EscapedCodeBase).LocalPath)
        cp.ReferencedAssemblies.Add(System.IO.Path.Combine(binfolder, "EntityFramework.dll"))
        cp.ReferencedAssemblies.Add(System.IO.Path.Combine(binfolder, "SELVILOR.Alvitix.Objects.dll"))
        cp.ReferencedAssemblies.Add(System.IO.Path.Combine(binfolder, "SELVILOR.Alvitix.Management.dll"))
        cp.ReferencedAssemblies.Add(System.IO.Path.Combine(binfolder, "SELVILOR.Alvitix.Engine.dll"))
        ' The generated code names the classes as WF.Alvitix.*; WF stands for SELVILOR.
        cp.CompilerOptions = "/t:library /imports:WF=SELVILOR"
        cp.IncludeDebugInformation = True
        Dim compiled As CompilerResults = vbProvider.CompileAssemblyFromSource(cp, sourceCode)
        ' Events are raised only when the build has errors. Warnings that appear alongside errors
        ' are raised with Warning severity.
        If compiled.Errors.HasErrors Then
            For Each ce As CompilerError In compiled.Errors
                DrataVia.Monitoring.Events.Raise(If(ce.IsWarning, DrataVia.Monitoring.EventTypes.Warning, DrataVia.Monitoring.EventTypes.Error),
                                        "Alvitix.Engine.Builder.Compile",
                                        ce.ErrorText, DrataVia.Monitoring.EventCodes.ObjectCompile, Nothing)
            Next
        End If
        Return New CompilationResult(compiled)
    End Function

    ''' <summary>
    ''' Maps a data field type to a VB type name. For example, a nullable MONEY field becomes
    ''' "Nullable(Of Decimal)" and a non-nullable NUMBER field becomes "Integer".
    ''' </summary>
    Private Function GetPropertyType(field As Alvitix.Objects.DataField) As String
        Dim ftype As String
        Dim sFormat As String = If(field.IsNullable, "Nullable(Of {0})", "{0}")
        Select Case field.FieldType
            Case Alvitix.Objects.Constants.FieldTypeValues.CHECK
                ftype = String.Format(sFormat, "Boolean")
            Case Alvitix.Objects.Constants.FieldTypeValues.DATE_YMD
                ftype = String.Format(sFormat, "Date")
            Case Alvitix.Objects.Constants.FieldTypeValues.MONEY
                ftype = String.Format(sFormat, "Decimal")
            Case Alvitix.Objects.Constants.FieldTypeValues.NUMBER
                ftype = String.Format(sFormat, "Integer")
            Case Else
                ' Every other type maps to String, which is never wrapped in Nullable because it
                ' is a reference type.
                ftype = "String"
        End Select
        Return ftype
    End Function

    ''' <summary>
    ''' Returns the template text for an embedded resource name, loading and caching it on first
    ''' request under the lock so concurrent callers read each resource once.
    ''' </summary>
    Private Function GetTemplateCode(templateName As String) As String
        SyncLock _templateCodes
        If _templateCodes.Keys.Contains(templateName) Then
            Return _templateCodes(templateName)
        Else
            Using st = GetType(SELVILOR.Alvitix.Engine.Build).Assembly.GetManifestResourceStream(templateName)
                If st IsNot Nothing Then
                    Using sr As New StreamReader(st)
                        _templateCodes.Add(templateName, sr.ReadToEnd())
                    End Using
                End If
            End Using
            ' When no resource has that name nothing is cached, and this lookup raises
            ' KeyNotFoundException.
            Return _templateCodes(templateName)
        End If
        End SyncLock
    End Function

    ''' <summary>
    ''' Immutable summary of a CodeDom compile: the assembly, a success flag and the reported
    ''' diagnostics.
    ''' </summary>
    Friend Structure CompilationResult
        Private _CompiledAssembly As Reflection.Assembly
        Private _Success As Boolean
        Private _Errors As IEnumerable(Of CodeDom.Compiler.CompilerError)

        Public Sub New(results As CodeDom.Compiler.CompilerResults)
            If results IsNot Nothing Then
                ' The assembly is taken only when the error collection is absent or holds no
                ' errors, so CompiledAssembly is Nothing after a failed build.
                If results.Errors Is Nothing OrElse Not results.Errors.HasErrors Then _CompiledAssembly = results.CompiledAssembly
                If results.Errors IsNot Nothing Then
                    ' Success is set only here, so it stays False when results or its error
                    ' collection is Nothing.
                    _Success = Not results.Errors.HasErrors
                    Dim tempAux As New List(Of CodeDom.Compiler.CompilerError)
                    For Each ce As CodeDom.Compiler.CompilerError In results.Errors
                        tempAux.Add(ce)
                    Next
                    ' Errors holds every reported entry, warnings included, and stays Nothing when
                    ' none were reported.
                    If tempAux.Any Then _Errors = tempAux.ToArray()
                End If
            End If
        End Sub

        Public ReadOnly Property CompiledAssembly As Reflection.Assembly
            Get
                Return _CompiledAssembly
            End Get
        End Property

        Public ReadOnly Property Success As Boolean
            Get
                Return _Success
            End Get
        End Property

        Public ReadOnly Property Errors As IEnumerable(Of CodeDom.Compiler.CompilerError)
            Get
                Return _Errors
            End Get
        End Property
    End Structure
End Module
