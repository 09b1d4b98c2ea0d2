' Saves a set of posted field values as a new row of a form's data and attaches that row to a
' workflow item. CanAddAttachment and AddAttachment resolve a form configuration for a process and
' alias through GetActivityConfig; SaveAttachment then writes the row through AddDataToForm and
' links it with Tools.AttachFormContent. AddDataToForm builds the call to a stored procedure from
' the parameters the database declares, then writes base64 file fields to disk with
' SaveAttachments. SaveChildren calls AddDataToForm again for each nested list row, passing the
' parent row's GUID. Database and file errors are logged through Events.Raise rather than thrown
' back to the caller.
Imports DrataVia.Monitoring
Imports DrataVia.SelbeRa.Management
Imports DrataVia.ValdaRex.Management
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.ViewModels
Imports DrataVia.WFWorkflow.Services

Public Class AttachmentProvider
    Inherits LorvavexAttachmentProviderBase
    Public Overrides ReadOnly Property Identifier As String
        Get
            Return "FORMS"
        End Get
    End Property

    ''' <summary>
    ''' The setting is read on every access, so a change to it takes effect without recreating the
    ''' provider.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled As Boolean
        Get
            Return Library.Settings.GetSetting(Of Boolean)("Lorvavex.Forms.UseCompatibleAttProvider", True)
        End Get
    End Property

    ''' <summary>
    ''' Returns False when the workflow item cannot be found; otherwise returns True only when a
    ''' form configuration can be resolved for the process and alias.
    ''' </summary>
    Public Overrides Function CanAddAttachment(ByVal itemId As Integer, ByVal processId As Integer, ByVal attAlias As String) As Boolean
        If DrataVia.WFWorkflow.Services.ItemWorkflow.GetInfo(itemId, Nothing) Is Nothing Then
            Return False
        Else
            Return GetActivityConfig(processId, attAlias) IsNot Nothing
        End If

    End Function

    ''' <summary>
    ''' Expects CanAddAttachment to have passed for the same arguments, because SaveAttachment reads
    ''' members of the configuration directly.
    ''' </summary>
    Public Overrides Function AddAttachment(ByVal itemId As Integer, ByVal processId As Integer, ByVal attAlias As String, ByVal content As IEnumerable(Of DrataVia.WFWorkflow.Objects.ViewModels.ParamDetail)) As Integer
        Return SaveAttachment(itemId, GetActivityConfig(processId, attAlias), content)
    End Function

    ''' <summary>
    ''' Among the entries listed for the process and alias, the first one in the module with the
    ''' fixed identifier wins. Failing that, the first one whose Id is among the process's form
    ''' entries wins. For example, with entries 5 and 9, neither in that module, and form entries
    ''' {9}, entry 9 is chosen. Returns Nothing when the first list is empty, or when the fallback
    ''' finds no form entries.
    ''' </summary>
    Public Function GetActivityConfig(ByVal processId As Integer, ByVal attAlias As String) As Tools.ConfigInfo
        Dim activities = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.List(processId, attAlias, String.Empty, Nothing)

        If activities Is Nothing OrElse activities.Count = 0 Then
            Return Nothing
        End If

        ' The module lookup sits inside the Where clause, so it runs once per listed entry; the
        ' Select is an identity projection.
        Dim currentActivity = (From a In activities
                               Where a.ModuloId = DrataVia.WFWorkflow.Services.Configuration.Modulo.GetInfo("A3A3FE21-4268-4814-B2B1-AFEB23FC4B61").Id).Select(Function(a)
                                                                                                                                                                                                   Return a
                                                                                                                                                                                               End Function).FirstOrDefault()

        If currentActivity Is Nothing Then
            Dim formActivities = Tools.ListFormActivities(processId)

            If formActivities Is Nothing OrElse formActivities.Count = 0 Then Return Nothing

            Dim formIds = formActivities.Select(Function(a)
                                                                           Return a.Id
                                                                       End Function)

            currentActivity = (From a In activities
                               Where formIds.Contains(a.Id)).Select(Function(a)
                                                                                                 Return a
                                                                                             End Function).FirstOrDefault
        End If

        ' currentActivity can still be Nothing here when no listed entry is a form entry, and it
        ' is passed on as is.
        Return GetConfig(currentActivity)
    End Function

    Public Function GetConfig(ByVal atividade As Atividade) As Tools.ConfigInfo
        Return Tools.GetConfigFromActivity(atividade)
    End Function

    ''' <summary>
    ''' Id and GUID of a saved form row; on failure Id is 0 and GUID is empty.
    ''' </summary>
    Public Structure AddedResult
        Public Id As Integer
        Public GUID As String
    End Structure

    ''' <summary>
    ''' The item's owner is used as the user for both the form row and the attachment. AddDataToForm
    ''' does not throw, so attaching goes ahead with whatever Id and GUID it returned.
    ''' </summary>
    Public Function SaveAttachment(ByVal itemId As Integer, ByVal config As Tools.ConfigInfo, ByVal content As IEnumerable(Of DrataVia.WFWorkflow.Objects.ViewModels.ParamDetail)) As Integer
        Dim itemInfo = DrataVia.WFWorkflow.Services.ItemWorkflow.GetInfo(itemId, Nothing)
        Dim added = Me.AddDataToForm(config.FormAlias, itemInfo.UsuOwner, String.Empty, content)

        Return Tools.AttachFormContent(itemInfo, config.ActivityInfo, config.FormId, config.FormAlias, added.Id, added.GUID, itemInfo.UsuOwner, 0, String.Empty)

    End Function


    Public Function AddDataToForm(ByVal formAlias As String, ByVal userId As Integer, ByVal parentGUID As String, ByVal content As IEnumerable(Of DrataVia.WFWorkflow.Objects.ViewModels.ParamDetail)) As AddedResult
        ' The GUID is created here and passed as @GUID, so the row can be found again and its
        ' files and child rows can be keyed to it.
        Dim itemGUID As String = Guid.NewGuid().ToString()
        Dim itemId As Integer = 0
        Try

            ' The procedure name comes from the form alias, for example "Orders" gives
            ' "fd_Save_Orders". Only parameters the database declares for it receive values, so
            ' content fields with no matching parameter are ignored.
            Dim procName As String = String.Format("fd_Save_{0}", formAlias)
            Dim params = DrataVia.DataAccess.DAContext.GetProcedureParams(DrataVia.SelbeRa.Structs.Constantes.GetConnectionAlias(), procName)
            Dim iCommand As New DataAccess.Controls.DACommand(procName)

            iCommand.CommandType = System.Data.CommandType.StoredProcedure

            For Each param In params

                ' Parameter names are compared without regard to case.
                If param.ParamName.Equals("@CodigoAutomatico", StringComparison.InvariantCultureIgnoreCase) Then
                    iCommand.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter(param.ParamName, 0, DrataVia.DataAccess.Controls.DATypes.DAInteger))
                ElseIf param.ParamName.Equals("@CodigoUsuario", StringComparison.InvariantCultureIgnoreCase) Then
                    iCommand.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter(param.ParamName, userId, DrataVia.DataAccess.Controls.DATypes.DAInteger))
                ElseIf param.ParamName.Equals("@GUID", StringComparison.InvariantCultureIgnoreCase) Then
                    iCommand.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter(param.ParamName, itemGUID, DrataVia.DataAccess.Controls.DATypes.DAChar))
                ElseIf param.ParamName.Equals("@ParentGUID", StringComparison.InvariantCultureIgnoreCase) Then
                    ' Only child rows saved through SaveChildren carry a parent GUID; for
                    ' top-level rows the parameter is left out entirely.
                    If Not String.IsNullOrWhiteSpace(parentGUID) Then
                        iCommand.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter(param.ParamName, parentGUID, DrataVia.DataAccess.Controls.DATypes.DAChar))
                    End If
                Else

                    ' With no content, every parameter not handled above gets the type default
                    ' from DADefaults.
                    If content Is Nothing Then
                        iCommand.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter(param.ParamName, DataAccess.DADefaults.GetDefault(param.ParamType), param.ParamType))
                    Else

                        ' A field matches when its name equals the parameter name with "@"
                        ' removed, ignoring case; "@Nome" matches field "nome". With duplicate
                        ' fields, the first one wins.
                        Dim item As ParamDetail = (From c In content
                                                   Where c.FieldName.Equals(param.ParamName.Replace("@", String.Empty), StringComparison.InvariantCultureIgnoreCase)
                                                   Select c).FirstOrDefault

                        If item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.FieldValue) Then

                            ' A field carrying Base64 holds a file name. The cleaned name is
                            ' written back into the caller's ParamDetail, so the stored value
                            ' matches the file name SaveAttachments writes.
                            If Not String.IsNullOrWhiteSpace(item.Base64) Then
                                item.FieldValue = ClearFileName(item.FieldValue)
                            End If

                            iCommand.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter(param.ParamName, item.FieldValue, param.ParamType))
                        Else
                            ' A missing or blank date or Boolean value is sent only when its
                            ' default is not Nothing; otherwise the parameter is left out. Other
                            ' types always receive their default.
                            If param.ParamType = DrataVia.DataAccess.Controls.DATypes.DADateTime OrElse param.ParamType = DrataVia.DataAccess.Controls.DATypes.DABoolean Then
                                If DataAccess.DADefaults.GetDefault(param.ParamType) IsNot Nothing Then
                                    iCommand.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter(param.ParamName, DataAccess.DADefaults.GetDefault(param.ParamType), param.ParamType))
                                End If
                            Else
                                iCommand.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter(param.ParamName, DataAccess.DADefaults.GetDefault(param.ParamType), param.ParamType))
                            End If
                        End If

                    End If


                End If
            Next

            Dim dtResult = DrataVia.DataAccess.DAContext.ExecuteDataTable(DrataVia.SelbeRa.Structs.Constantes.GetConnectionAlias(), iCommand, "")

            ' The first result row must carry CodigoAutomatico and GUID columns. When no row comes
            ' back, the id is looked up by the GUID instead.
            If dtResult.Rows.Count > 0 Then
                itemId = CInt(dtResult.Rows(0).Item("CodigoAutomatico"))

                If itemGUID <> CStr(dtResult.Rows(0).Item("GUID")) Then 'Tentei Criar com um GUID e o sistema criou com outro?
                    Events.Raise(EventTypes.Sys_Error, "Forms.AttachmentProvider.GetItemIdByGUID", "Item GUID changed when saving forms data!", EventCodes.Forms, Nothing)
                    itemGUID = CStr(dtResult.Rows(0).Item("GUID"))
                End If

            Else
                itemId = GetItemIdByGUID(formAlias, itemGUID)
            End If

            ' Files and child rows are saved after the main row, so they use the final itemGUID,
            ' including one replaced by the database.
            If content IsNot Nothing Then
                SaveAttachments(formAlias, itemGUID, From c In content
                                                     Where Not String.IsNullOrWhiteSpace(c.Base64)
                                                     Select c)

                SaveChildren(formAlias, itemGUID, (From c In content
                                                  Where c.ListContent IsNot Nothing AndAlso c.ListContent.Count > 0
                                                  Select c),
                              userId)

            End If

            Return New AddedResult With {.Id = itemId, .GUID = itemGUID}
        Catch ex As Exception
            Events.Raise(EventTypes.Sys_Error, "Forms.AttachmentProvider.GetItemIdByGUID", ex.ToString, EventCodes.Forms, Nothing)
            ' Keeps any id already read, so a failure after the insert still reports the row; the
            ' GUID is returned only when an id exists.
            Return New AddedResult With {.Id = itemId, .GUID = If(itemId = 0, String.Empty, itemGUID)}
        End Try
    End Function

    ''' <summary>
    ''' Only the part before the last dot is cleaned, and the extension is kept verbatim with its
    ''' dot. For example, "a b.v2.pdf" is split into "a b.v2" and ".pdf". A name with no dot is
    ''' cleaned whole.
    ''' </summary>
    Public Function ClearFileName(ByVal fileName As String) As String
        If fileName.LastIndexOf(".") < 0 Then
            Return Library.Text.ClearString(fileName)
        End If

        Dim fileExtension As String = fileName.Substring(fileName.LastIndexOf("."))
        Dim fileNameWithoutExtension As String = fileName.Substring(0, fileName.LastIndexOf("."))

        Return Library.Text.ClearString(fileNameWithoutExtension) & fileExtension

    End Function

    ''' <summary>
    ''' Returns 0 when no row matches, when the result is DBNull, or after a logged error.
    ''' </summary>
    Public Function GetItemIdByGUID(ByVal formAlias As String, ByVal itemGUID As String) As Integer
        Try
            Dim iCommand As New DataAccess.Controls.DACommand("frm_GetItemIdbyGUID")
            iCommand.CommandType = System.Data.CommandType.StoredProcedure

            iCommand.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter("@FORMALIAS", formAlias, DrataVia.DataAccess.Controls.DATypes.DAChar))
            iCommand.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter("@ITEMGUID", itemGUID, DrataVia.DataAccess.Controls.DATypes.DAChar))

            Dim result = DrataVia.DataAccess.DAContext.ExecuteScalar(DrataVia.SelbeRa.Structs.Constantes.GetConnectionAlias(), iCommand, "")

            If result IsNot Nothing AndAlso Not IsDBNull(result) Then Return CInt(result)

        Catch ex As Exception
            Events.Raise(EventTypes.Sys_Error, "Forms.AttachmentProvider.GetItemIdByGUID", ex.ToString, EventCodes.Forms, Nothing)
        End Try


        Return 0
    End Function

    ''' <summary>
    ''' Files go to a folder under the form area's data path: "Formulario", then the form id, then
    ''' the row GUID. The folder is created before the files are written.
    ''' </summary>
    Public Sub SaveAttachments(ByVal formAlias As String, ByVal formitemguid As String, ByVal files As IEnumerable(Of ParamDetail))

        If files Is Nothing OrElse files.Count = 0 Then Return

        Dim formDef = New DLFormulario().GetInfo_Apelido(formAlias, DataTools.CurrentUserId())
        Dim formDataPhysicalPath = IO.Path.Combine(Area.GetDataPhysicalPath(formDef.AreaID), "Formulario", formDef.Id.ToString(), formitemguid)
        Library.Folders.Create(formDataPhysicalPath, Nothing)

        For Each file In files

            ' Entries without a file name are skipped. Names matched to a parameter were already
            ' cleaned in AddDataToForm and are cleaned again below.
            If String.IsNullOrWhiteSpace(file.FieldValue) Then Continue For

            Dim binContent = Convert.FromBase64String(file.Base64)

            ' A bad Base64 string throws here. When called from AddDataToForm, that lands in
            ' its catch, which returns the id of the main row already written. A file
            ' with the same cleaned name is overwritten.
            IO.File.WriteAllBytes(IO.Path.Combine(formDataPhysicalPath, ClearFileName(file.FieldValue)), binContent)

        Next

    End Sub

    ''' <summary>
    ''' ListFormChildren maps a field name to a child form alias. Each element of that field's
    ''' ListContent is one child row, saved with this row's GUID as its parent, which also lets rows
    ''' nest deeper. Fields with no mapped alias are ignored.
    ''' </summary>
    Public Sub SaveChildren(ByVal formAlias As String, ByVal formitemguid As String, ByVal children As IEnumerable(Of ParamDetail), ByVal userId As Integer)

        If children Is Nothing OrElse children.Count = 0 Then Return

        Dim childForms = Tools.ListFormChildren(formAlias)

        For Each childAlias In childForms.Keys
            Dim child = (From c In children
                         Where c.FieldName.Equals(childAlias, StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault

            If child IsNot Nothing Then

                For Each lineData In child.ListContent
                    ' The result is discarded; since AddDataToForm catches its own errors, one
                    ' failing child row does not stop the rest.
                    Me.AddDataToForm(childForms(childAlias), userId, formitemguid, lineData)
                Next


            End If
        Next

    End Sub


End Class
