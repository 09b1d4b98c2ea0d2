' Keeps form definitions in the database behind stored procedures, plus one path that runs raw
' script text. Every method opens its own session on the configured connection alias, builds a
' command, runs it, logs any exception through Events.Raise, and closes and disposes the session
' in Finally. Errors are never rethrown; each method turns them into a default return value such
' as 0, False, Nothing or an error message. GetInfo_FormID and GetInfo_Apelido cache the
' confFormulario they build under id and alias keys. Del and Update call ClearCache after a
' successful write, so later lookups go back to the database.
Imports Newtonsoft.Json
Imports System.IO
Imports DrataVia.Data
Imports DrataVia.Library
Imports DrataVia.Monitoring
Imports DrataVia.Objects
Imports DrataVia.DataAccess.Controls
Imports DrataVia.SelbeRa.Structs
Imports DrataVia.ConnectionString
Imports DrataVia.Providers
Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.ValueObjects

''' <summary>
''' Has no fields. Each call creates and disposes its own DataAccess, so no state is shared between
''' calls or instances.
''' </summary>
Public Class DLFormulario

    ''' <summary>
    ''' Creates a form row and returns the scalar from frm_AddFormulario as an Integer, taken as the
    ''' new form id. UserID is accepted but not passed to the procedure.
    ''' </summary>
    Public Function Add(ByVal confFormulario As confFormulario, ByVal UserID As Integer) As Integer
        Dim objCommand As New DrataVia.DataAccess.Controls.DACommand("frm_AddFormulario")
        Dim objDataAccess As New Data.DataAccess
        ' The session string names the open connection. It must be passed to every Execute call
        ' and to Close, which the Finally block does on both success and failure.
        Dim strSession As String = objDataAccess.StartSession(Constantes.GetConnectionAlias)
        objCommand.CommandType = CommandType.StoredProcedure
        objCommand.Parameters.Add(New DAParameter("@IN_N_PORTAL", DATypes.dtNumeric))
        objCommand.Parameters("@IN_N_PORTAL").Value = confFormulario.PortalID
        objCommand.Parameters.Add(New DAParameter("@IN_N_AREA", DATypes.dtNumeric))
        objCommand.Parameters("@IN_N_AREA").Value = confFormulario.AreaID
        ' Titulo is declared as 60 characters and Apelido as 100. Longer values are handed to the
        ' provider as they are; this method does no trimming.
        objCommand.Parameters.Add(New DAParameter("@IN_C_TITULO", DATypes.dtString, 60))
        objCommand.Parameters("@IN_C_TITULO").Value = confFormulario.Titulo
        objCommand.Parameters.Add(New DAParameter("@IN_C_APELIDO", DATypes.dtString, 100))
        objCommand.Parameters("@IN_C_APELIDO").Value = confFormulario.Apelido

        Dim intRetorno As Integer

        Try

            ' The scalar is converted with CInt, so a non-numeric or DBNull result throws here and
            ' goes to the Catch branch.
            intRetorno = CInt(objDataAccess.ExecuteScalar(objCommand, strSession))

        Catch objError As Exception
            Events.Raise(EventTypes.Application, objCommand.CommandText, objError.ToString, EventCodes.EC_DB_FAILURE, Nothing)
            Events.Raise(EventTypes.Application, objCommand.CommandText, "FormName: " & confFormulario.Titulo, EventCodes.EC_DB_FAILURE, Nothing)
            ' Assigning Nothing to an Integer stores 0, so a failed insert makes the method return
            ' 0.
            intRetorno = Nothing
        Finally
            objDataAccess.Close(strSession)
            objDataAccess.Dispose()
        End Try


        ' This runs after Finally whether or not the insert worked. A failed insert therefore also
        ' logs "FormID=0".
        Events.Raise(EventTypes.Information, objCommand.CommandText, "FormID=" & intRetorno, EventCodes.EC_DB_FAILURE, Nothing)
        Return intRetorno

    End Function

    ''' <summary>
    ''' Returns the form list for an area, or for the whole system when pintAreaId is -1. It can
    ''' also drop forms whose .ascx control file is missing and hide system forms.
    ''' </summary>
    Public Function List(ByVal UserID As Integer,
                         Optional ByVal pintAreaId As Integer = -1,
                         Optional ByVal pblnListagemAdministrativa As Boolean = False,
                         Optional ByVal pblnApenasAtivos As Boolean = True,
                         Optional ByVal pblnFormSistema As Boolean = True) As System.Data.DataTable

        Dim objCommand As New DrataVia.DataAccess.Controls.DACommand("frm_ListFormularios")
        Dim objDataAccess As New Data.DataAccess
        Dim strSession As String = objDataAccess.StartSession(Constantes.GetConnectionAlias)
        objCommand.CommandType = CommandType.StoredProcedure

        objCommand.Parameters.Add(New DAParameter("@IN_N_ARE_ID", DATypes.dtNumeric))
        objCommand.Parameters.Add(New DAParameter("@IN_N_POR_ID", DATypes.dtNumeric))

        ' -1 is the sentinel for no filter: both parameters go out as DBNull, so the procedure
        ' receives neither an area nor a portal.
        If pintAreaId = -1 Then
            'Caso em que não queremos filtro por area e nem por portal
            objCommand.Parameters("@IN_N_ARE_ID").Value = System.DBNull.Value
            objCommand.Parameters("@IN_N_POR_ID").Value = System.DBNull.Value
        Else
            ' In the administrative listing, the given area is used directly as the filter and the
            ' portal lookup is skipped.
            If pblnListagemAdministrativa Then
                objCommand.Parameters("@IN_N_ARE_ID").Value = pintAreaId
                objCommand.Parameters("@IN_N_POR_ID").Value = System.DBNull.Value
            Else
                'determina a informação do portal para uma determinada area
                Dim objArea As ValdaRex.ValueObjects.Area

                ' Resolves the area to find its portal, because a portal's root area is filtered
                ' by portal instead of by area.
                objArea = ValdaRex.Management.Area.GetInfo(pintAreaId)

                If objArea IsNot Nothing AndAlso objArea.Id > 0 Then
                    'pega a rootArea ao inves de pintAreaID
                    If objArea.Portal.RootAreaId = objArea.Id Then
                        objCommand.Parameters("@IN_N_POR_ID").Value = objArea.Portal.Id
                        objCommand.Parameters("@IN_N_ARE_ID").Value = System.DBNull.Value
                    Else
                        objCommand.Parameters("@IN_N_POR_ID").Value = System.DBNull.Value
                        objCommand.Parameters("@IN_N_ARE_ID").Value = pintAreaId
                    End If
                Else
                    'Async: nao tem area exemplo: user adm / user normal
                    objCommand.Parameters("@IN_N_POR_ID").Value = System.DBNull.Value
                    objCommand.Parameters("@IN_N_ARE_ID").Value = System.DBNull.Value
                End If
            End If

        End If

        Dim objDataToReturn As DataTable = Nothing

        Try

            Dim objData As DataTable = objDataAccess.ExecuteDataTable(objCommand, strSession)
            ' Rows are removed from the copy while the loop reads the original. This keeps the
            ' loop bounds and row indexes of objData stable during removal.
            objDataToReturn = objData.Copy

            ' Points at the same row's position in the copy. It only advances when a row is kept,
            ' because removing a row shifts the next one into the same slot. For example, with
            ' three rows where only the middle file is missing: row 0 is kept and the index
            ' becomes 1; row 1 is removed at 1; row 2 now sits at 1 and is kept.
            Dim intIndexFakeData As Integer = 0

            'Apresenta somente os formulários que existem as pastas
            If pblnApenasAtivos Then
                Dim mstrEnderecoPastaAble As String

                For i As Integer = 0 To objData.Rows.Count - 1
                    'Define o diretório dos arquivos
                    Try
                        ' Builds the form's folder from its portal, area and form id columns. If
                        ' any of those values cannot be converted, Convert.ToInt32 throws and the
                        ' row is dropped.
                        mstrEnderecoPastaAble = SelbeRa.Management.Ferramentas.Diretorios.GetPathName(Convert.ToInt32(objData.Rows(i)("FOR_N_POR_N_CODIGO")),
                                                                                           Convert.ToInt32(objData.Rows(i)("FOR_N_ARE_N_CODIGO")),
                                                                                           Convert.ToInt32(objData.Rows(i)("FOR_N_CODIGO")),
                                                                                           UserID,
                                                                                           True)
                    Catch ex As Exception
                        ' A row whose folder cannot be resolved is removed. The index does not
                        ' advance, so the next original row is checked at the same position.
                        objDataToReturn.Rows.RemoveAt(intIndexFakeData)
                        Continue For
                    End Try

                    ' The folder and alias are joined by plain concatenation. The check only finds
                    ' the control if the returned folder string ends with a path separator.
                    If File.Exists(mstrEnderecoPastaAble & objData.Rows(i)("FOR_C_APELIDO").ToString & ".ascx") Then
                        intIndexFakeData += 1
                    Else
                        objDataToReturn.Rows.RemoveAt(intIndexFakeData)
                    End If
                Next
            End If

            If Not pblnFormSistema Then
                ' This sets a filter on DefaultView and leaves the rows in the table. Callers only
                ' see system forms hidden if they read through DefaultView.
                objDataToReturn.DefaultView.RowFilter = "FOR_B_SYSTEMFORM = 0"
            End If

        Catch ex As Exception
            ' If the query itself fails, objDataToReturn is still Nothing and Nothing is returned.
            ' If a later step fails, the copy is returned with only the removals made so far.
            Events.Raise(EventTypes.Application, objCommand.CommandText, ex.ToString, EventCodes.EC_DB_FAILURE, Nothing)
        Finally
            objDataAccess.Close(strSession)
            objDataAccess.Dispose()
        End Try

        Return objDataToReturn

    End Function

    ''' <summary>
    ''' Loads one form by id, reading the cache first and querying frm_GetFormulario only on a miss.
    ''' </summary>
    Public Function GetInfo_FormID(ByVal pintFormId As Integer, ByVal UserID As Integer) As confFormulario

        ' The cache key is the procedure name, a pipe and the id, for example
        ' "frm_GetFormulario|42". ClearCache removes entries using the same format.
        Dim objConfFormulario As confFormulario = CacheManagement.GetFromCache("frm_GetFormulario|" & pintFormId)
        If objConfFormulario IsNot Nothing Then
            Return objConfFormulario
        End If

        Dim objCommand As New DrataVia.DataAccess.Controls.DACommand("frm_GetFormulario")
        Dim objDataAccess As New Data.DataAccess
        Dim strSession As String = objDataAccess.StartSession(Constantes.GetConnectionAlias)

        objCommand.CommandType = CommandType.StoredProcedure
        objCommand.Parameters.Add(New DAParameter("@IN_N_FORM_ID", DATypes.dtNumeric))
        objCommand.Parameters("@IN_N_FORM_ID").Value = pintFormId

        Dim mobjDataTable As New DataTable

        ' A new empty object is always returned, even when the id is not found or the query fails.
        ' Callers detect a miss by an empty Apelido, not by Nothing.
        objConfFormulario = New confFormulario()

        Try

            mobjDataTable = objDataAccess.ExecuteDataTable(objCommand, strSession)

            If mobjDataTable.Rows.Count > 0 Then
                ' Id is taken from the argument rather than from the row, because this procedure's
                ' result is not read for an id column.
                objConfFormulario.Id = pintFormId
                objConfFormulario.PortalID = CType(mobjDataTable.Rows(0)("FOR_N_POR_N_CODIGO"), Integer)
                objConfFormulario.AreaID = CType(mobjDataTable.Rows(0)("FOR_N_ARE_N_CODIGO"), Integer)
                objConfFormulario.Titulo = CType(mobjDataTable.Rows(0)("FOR_C_TITULO"), String)
                objConfFormulario.Apelido = CType(mobjDataTable.Rows(0)("FOR_C_APELIDO"), String)
                ' The per-form procedure names are derived from the alias. For example, alias
                ' "Clientes" gives fd_Save_Clientes, fd_Del_Clientes, fd_List_Clientes,
                ' fd_Get_Clientes and fd_GetByParent_Clientes.
                objConfFormulario.ProcSave = "fd_Save_" & CType(mobjDataTable.Rows(0)("FOR_C_APELIDO"), String)
                objConfFormulario.ProcDel = "fd_Del_" & CType(mobjDataTable.Rows(0)("FOR_C_APELIDO"), String)
                objConfFormulario.ProcList = "fd_List_" & CType(mobjDataTable.Rows(0)("FOR_C_APELIDO"), String)
                objConfFormulario.ProcGet = "fd_Get_" & CType(mobjDataTable.Rows(0)("FOR_C_APELIDO"), String)
                objConfFormulario.ProcGetByParent = "fd_GetByParent_" & CType(mobjDataTable.Rows(0)("FOR_C_APELIDO"), String)
            End If

        Catch ex As Exception
            Events.Raise(EventTypes.Application, objCommand.CommandText, ex.ToString, EventCodes.EC_DB_FAILURE, Nothing)
            Events.Raise(EventTypes.Application, objCommand.CommandText, "FormId: " & pintFormId, EventCodes.EC_DB_FAILURE, Nothing)
        Finally
            objDataAccess.Close(strSession)
            objDataAccess.Dispose()
        End Try

        ' Only forms that were found are cached. A missing id or a failed query leaves Apelido
        ' empty, so the next call queries again instead of returning a cached empty object.
        If Not String.IsNullOrEmpty(objConfFormulario.Apelido) Then
            CacheManagement.SaveToCache("frm_GetFormulario|" & pintFormId, objConfFormulario)
        End If

        Return objConfFormulario

    End Function

    ''' <summary>
    ''' Same as GetInfo_FormID but keyed by alias. Here the id comes from the FOR_N_CODIGO column,
    ''' and the result is cached under a separate alias key, so one form can sit in the cache twice.
    ''' </summary>
    Public Function GetInfo_Apelido(ByVal strApelido As String, ByVal UserID As Integer) As confFormulario

        Dim objConfFormulario As confFormulario = CacheManagement.GetFromCache("frm_GetFormulario_Apelido|" & strApelido)
        If objConfFormulario IsNot Nothing Then
            Return objConfFormulario
        End If

        Dim objCommand As New DrataVia.DataAccess.Controls.DACommand("frm_GetFormulario_Apelido")
        Dim objDataAccess As New Data.DataAccess
        Dim strSession As String = objDataAccess.StartSession(SelbeRa.Structs.Constantes.GetConnectionAlias)

        objCommand.CommandType = CommandType.StoredProcedure
        objCommand.Parameters.Add(New DAParameter("@IN_C_FORM_APELIDO", DATypes.dtString, 100))
        objCommand.Parameters("@IN_C_FORM_APELIDO").Value = strApelido

        Dim mobjDataTable As New DataTable


        objConfFormulario = New confFormulario()

        Try

            mobjDataTable = objDataAccess.ExecuteDataTable(objCommand, strSession)

            If mobjDataTable.Rows.Count > 0 Then
                objConfFormulario.Id = CType(mobjDataTable.Rows(0)("FOR_N_CODIGO"), Integer)
                objConfFormulario.PortalID = CType(mobjDataTable.Rows(0)("FOR_N_POR_N_CODIGO"), Integer)
                objConfFormulario.AreaID = CType(mobjDataTable.Rows(0)("FOR_N_ARE_N_CODIGO"), Integer)
                objConfFormulario.Titulo = CType(mobjDataTable.Rows(0)("FOR_C_TITULO"), String)
                objConfFormulario.Apelido = CType(mobjDataTable.Rows(0)("FOR_C_APELIDO"), String)
                objConfFormulario.ProcSave = "fd_Save_" & CType(mobjDataTable.Rows(0)("FOR_C_APELIDO"), String)
                objConfFormulario.ProcDel = "fd_Del_" & CType(mobjDataTable.Rows(0)("FOR_C_APELIDO"), String)
                objConfFormulario.ProcList = "fd_List_" & CType(mobjDataTable.Rows(0)("FOR_C_APELIDO"), String)
                objConfFormulario.ProcGet = "fd_Get_" & CType(mobjDataTable.Rows(0)("FOR_C_APELIDO"), String)
                objConfFormulario.ProcGetByParent = "fd_GetByParent_" & CType(mobjDataTable.Rows(0)("FOR_C_APELIDO"), String)
            End If

        Catch ex As Exception
            Events.Raise(EventTypes.Application, objCommand.CommandText, ex.ToString, EventCodes.EC_DB_FAILURE, Nothing)
            Events.Raise(EventTypes.Application, objCommand.CommandText, "FormName: " & strApelido, EventCodes.EC_DB_FAILURE, Nothing)
        Finally
            objDataAccess.Close(strSession)
            objDataAccess.Dispose()
        End Try

        If Not String.IsNullOrEmpty(objConfFormulario.Apelido) Then
            ' The key uses the alias exactly as the caller passed it. ClearCache with a specific
            ' alias only removes an entry stored under that same text.
            CacheManagement.SaveToCache("frm_GetFormulario_Apelido|" & strApelido, objConfFormulario)
        End If

        Return objConfFormulario

    End Function

    ''' <summary>
    ''' Returns the code values the procedure produces for a user in the given form, split on
    ''' semicolons. The three column names come from settings and are passed to the procedure as
    ''' parameters.
    ''' </summary>
    Public Function GetCodigoByUser(ByVal strApelido As String, ByVal UserID As Integer) As String()
        Dim astrRetorno() As String
        Dim objCommand As New DrataVia.DataAccess.Controls.DACommand("frm_GetCodigoByUserOLD")
        Dim objDataAccess As New Data.DataAccess
        Dim strSession As String = objDataAccess.StartSession(SelbeRa.Structs.Constantes.GetConnectionAlias)

        ' Each setting falls back to its default name, for example CodigoAutomatico, when it is
        ' not configured.
        Dim pstrCampoAutomatico As String = Library.Settings.GetSetting("SelbeRa.CampoChave", "CodigoAutomatico")
        Dim pstrCampoUsuario As String = Library.Settings.GetSetting("SelbeRa.CampoUsuario", "CodigoUsuario")
        Dim pstrCampoGUID As String = Library.Settings.GetSetting("SelbeRa.CampoGUID", "GUID")
        objCommand.CommandType = CommandType.StoredProcedure
        objCommand.Parameters.Add(New DAParameter("@IN_C_FORM_APELIDO", DATypes.dtString, 30))
        objCommand.Parameters("@IN_C_FORM_APELIDO").Value = strApelido
        objCommand.Parameters.Add(New DAParameter("@IN_C_CODIGOAUTOMATICO", DATypes.dtString, 30))
        objCommand.Parameters("@IN_C_CODIGOAUTOMATICO").Value = pstrCampoAutomatico
        objCommand.Parameters.Add(New DAParameter("@IN_C_CODIGOUSUARIO", DATypes.dtString, 30))
        objCommand.Parameters("@IN_C_CODIGOUSUARIO").Value = pstrCampoUsuario
        objCommand.Parameters.Add(New DAParameter("@IN_C_GUID", DATypes.dtString, 30))
        objCommand.Parameters("@IN_C_GUID").Value = pstrCampoGUID
        objCommand.Parameters.Add(New DAParameter("@IN_N_USU_N_CODIGO", DATypes.dtNumeric))
        objCommand.Parameters("@IN_N_USU_N_CODIGO").Value = UserID


        Try
            ' Convert.ToString turns a Nothing or DBNull scalar into an empty string, so the trim
            ' check treats both as no result. A result of "12;34" gives the array {"12", "34"}.
            Dim strRet As String = Convert.ToString(objDataAccess.ExecuteScalar(objCommand, strSession))
            If strRet IsNot Nothing AndAlso strRet.Trim <> "" Then
                astrRetorno = Split(strRet, ";")
            End If
        Catch ex As Exception
            Events.Raise(EventTypes.Application, objCommand.CommandText, ex.ToString, EventCodes.EC_DB_FAILURE, Nothing)
            Events.Raise(EventTypes.Application, objCommand.CommandText, "FormName: " & strApelido, EventCodes.EC_DB_FAILURE, Nothing)
        Finally
            objDataAccess.Close(strSession)
            objDataAccess.Dispose()
        End Try

        ' The array is only assigned when a non-blank string came back. An empty result or a
        ' failure returns Nothing, not an empty array.
        Return astrRetorno

    End Function

    ''' <summary>
    ''' Deletes a form by id. Returns True only if the procedure ran without throwing, whatever
    ''' number of rows it affected.
    ''' </summary>
    Public Function Del(ByVal pintFormId As Integer, ByVal UserID As Integer) As Boolean

        Dim objCommand As New DrataVia.DataAccess.Controls.DACommand("frm_DelFormulario")
        Dim objDataAccess As New Data.DataAccess
        Dim strSession As String = objDataAccess.StartSession(Constantes.GetConnectionAlias)
        Dim intResult As Boolean

        objCommand.CommandType = CommandType.StoredProcedure
        objCommand.Parameters.Add(New DAParameter("@IN_N_FORM_ID", DATypes.dtNumeric))
        objCommand.Parameters("@IN_N_FORM_ID").Value = pintFormId

        Try
            objDataAccess.ExecuteNonQuery(objCommand, strSession)

            ' Cache eviction sits inside the Try after the delete, so it is skipped when the
            ' delete fails. An empty alias makes ClearCache drop every alias entry, because the
            ' deleted form's alias is not known here.
            ClearCache(pintFormId, String.Empty)

            intResult = True
        Catch ex As Exception
            Events.Raise(EventTypes.Application, objCommand.CommandText, ex.ToString, EventCodes.EC_DB_FAILURE, Nothing)
            Events.Raise(EventTypes.Application, objCommand.CommandText, "FormId: " & pintFormId, EventCodes.EC_DB_FAILURE, Nothing)
            intResult = False
        Finally
            objDataAccess.Close(strSession)
            objDataAccess.Dispose()
        End Try

        ' Logged after Finally on both outcomes, with the id that was requested.
        Events.Raise(EventTypes.Information, objCommand.CommandText, "FormID=" & pintFormId, EventCodes.EC_DB_FAILURE, Nothing)
        Return intResult

    End Function

    ''' <summary>
    ''' Updates a form's portal, area, title and alias. Returns the row count from ExecuteNonQuery,
    ''' or 0 if the command throws.
    ''' </summary>
    Public Function Update(ByVal confFormulario As confFormulario, ByVal UserID As Integer) As Integer

        Dim objCommand As New DrataVia.DataAccess.Controls.DACommand("frm_UpdFormulario")
        Dim objDataAccess As New Data.DataAccess
        Dim strSession As String = objDataAccess.StartSession(Constantes.GetConnectionAlias)
        Dim intResult As Integer

        objCommand.CommandType = CommandType.StoredProcedure
        objCommand.Parameters.Add(New DAParameter("@IN_N_FORM_ID", DATypes.dtNumeric))
        objCommand.Parameters("@IN_N_FORM_ID").Value = confFormulario.Id
        objCommand.Parameters.Add(New DAParameter("@IN_N_PORTAL", DATypes.dtNumeric))
        objCommand.Parameters("@IN_N_PORTAL").Value = confFormulario.PortalID
        objCommand.Parameters.Add(New DAParameter("@IN_N_AREA", DATypes.dtNumeric))
        objCommand.Parameters("@IN_N_AREA").Value = confFormulario.AreaID
        objCommand.Parameters.Add(New DAParameter("@IN_C_TITULO", DATypes.dtString, 60))
        objCommand.Parameters("@IN_C_TITULO").Value = confFormulario.Titulo
        objCommand.Parameters.Add(New DAParameter("@IN_C_APELIDO", DATypes.dtString, 100))
        objCommand.Parameters("@IN_C_APELIDO").Value = confFormulario.Apelido

        Try
            intResult = objDataAccess.ExecuteNonQuery(objCommand, strSession)
            ' Runs only if the update did not throw. The id entry and every alias entry are
            ' removed, since the previous alias may differ from the one being saved.
            ClearCache(confFormulario.Id, String.Empty)
        Catch ex As Exception
            Events.Raise(EventTypes.Application, objCommand.CommandText, ex.ToString, EventCodes.EC_DB_FAILURE, Nothing)
            Events.Raise(EventTypes.Application, objCommand.CommandText, "FormName: " & confFormulario.Titulo, EventCodes.EC_DB_FAILURE, Nothing)
        Finally
            objDataAccess.Close(strSession)
            objDataAccess.Dispose()
        End Try

        ' Logged after Finally even when the update failed, with the id from the argument object.
        Events.Raise(EventTypes.Information, objCommand.CommandText, "FormID=" & confFormulario.Id, EventCodes.EC_DB_FAILURE, Nothing)
        Return intResult

    End Function

    ''' <summary>
    ''' Checks whether a title is already in use. A form id other than -1 is passed so the procedure
    ''' can take that form into account, which lets an edit keep its own title.
    ''' </summary>
    Public Function ExisteTitulo(ByVal pintFormID As Integer, ByVal pstrTitulo As String, ByVal UserID As Integer) As Boolean

        Dim objCommand As New DrataVia.DataAccess.Controls.DACommand("frm_ExisteTitulo")
        Dim objDataAccess As New Data.DataAccess
        Dim strSession As String = objDataAccess.StartSession(Constantes.GetConnectionAlias)

        objCommand.CommandType = CommandType.StoredProcedure

        ' With -1 the parameter is not added at all, so the procedure falls back to its own
        ' default for @IN_N_FORMID.
        If pintFormID <> -1 Then
            objCommand.Parameters.Add(New DAParameter("@IN_N_FORMID", DATypes.dtInteger))
            objCommand.Parameters("@IN_N_FORMID").Value = pintFormID
        End If

        objCommand.Parameters.Add(New DAParameter("@IN_C_TITULO", DATypes.dtString, 30))
        objCommand.Parameters("@IN_C_TITULO").Value = pstrTitulo

        Dim intRetorno As Boolean

        Try

            ' Any nonzero scalar becomes True, for example 2 gives True and 0 gives False. A
            ' failure also returns False, so callers cannot tell an error apart from a free title.
            intRetorno = Convert.ToBoolean(CInt(objDataAccess.ExecuteScalar(objCommand, strSession)))

        Catch ex As Exception
            Events.Raise(EventTypes.Application, objCommand.CommandText, ex.ToString, EventCodes.EC_DB_FAILURE, Nothing)
            Events.Raise(EventTypes.Application, objCommand.CommandText, "FormName: " & pstrTitulo, EventCodes.EC_DB_FAILURE, Nothing)
            intRetorno = False
        Finally
            objDataAccess.Close(strSession)
            objDataAccess.Dispose()
        End Try

        Return intRetorno

    End Function

    ''' <summary>Função que indica se existe um form com um determinado apelido.</summary>
    ''' <param name="pstrApelido">Apelido.</param>
    ''' <param name="UserID">ID do usuário logado.</param>
    ''' <returns>Boolean indicando se existe o apelido de formulário indicado ou n.</returns>
    Public Function ExisteApelido(ByVal pstrApelido As String, ByVal UserID As Integer) As Boolean

        Dim objCommand As New DACommand("frm_ExisteApelido")
        Dim objDataAccess As New Data.DataAccess
        Dim strSession As String = objDataAccess.StartSession(Constantes.GetConnectionAlias)

        objCommand.CommandType = CommandType.StoredProcedure
        objCommand.Parameters.Add(New DAParameter("@IN_C_APELIDO", DATypes.dtString, 30))
        objCommand.Parameters("@IN_C_APELIDO").Value = pstrApelido

        Dim intRetorno As Boolean

        Try

            ' Same conversion as ExisteTitulo: a nonzero scalar means the alias exists, and any
            ' exception yields False.
            intRetorno = Convert.ToBoolean(CInt(objDataAccess.ExecuteScalar(objCommand, strSession)))

        Catch ex As Exception
            Events.Raise(EventTypes.Application, objCommand.CommandText, ex.ToString, EventCodes.EC_DB_FAILURE, Nothing)
            Events.Raise(EventTypes.Application, objCommand.CommandText, "FormName: " & pstrApelido, EventCodes.EC_DB_FAILURE, Nothing)
            intRetorno = False
        Finally
            objDataAccess.Close(strSession)
            objDataAccess.Dispose()
        End Try

        Return intRetorno

    End Function

    Public Function ExisteCampo(ByVal pstrTabela As String, ByVal pstrCampo As String, ByVal UserID As Integer) As Integer

        Dim objCommand As New DrataVia.DataAccess.Controls.DACommand("frm_ExisteCampo")
        Dim objDataAccess As New Data.DataAccess
        Dim strSession As String = objDataAccess.StartSession(Constantes.GetConnectionAlias)

        objCommand.CommandType = CommandType.StoredProcedure
        objCommand.Parameters.Add(New DAParameter("@IN_C_APELIDO", DATypes.dtString, 100))
        objCommand.Parameters("@IN_C_APELIDO").Value = pstrTabela
        objCommand.Parameters.Add(New DAParameter("@IN_C_COLUNA", DATypes.dtString, 100))
        objCommand.Parameters("@IN_C_COLUNA").Value = pstrCampo

        Dim intRetorno As Integer

        Try

            intRetorno = CInt(objDataAccess.ExecuteScalar(objCommand, strSession))

        Catch ex As Exception
            Events.Raise(EventTypes.Application, objCommand.CommandText, ex.ToString, EventCodes.EC_DB_FAILURE, Nothing)
            Events.Raise(EventTypes.Application, objCommand.CommandText, "TableName: " & pstrTabela & " FieldName: " & pstrCampo, EventCodes.EC_DB_FAILURE, Nothing)
            ' An Integer set to Nothing is 0, so a failed call returns the same value as a zero
            ' result from the procedure.
            intRetorno = Nothing
        Finally
            objDataAccess.Close(strSession)
            objDataAccess.Dispose()
        End Try

        Return intRetorno

    End Function

    ''' <summary>
    ''' Runs frm_DropTable for the given alias and returns True when no exception was raised.
    ''' </summary>
    Public Function ExcluirTabela(ByVal pstrApelido As String, ByVal UserID As Integer) As Boolean

        Dim objCommand As New DrataVia.DataAccess.Controls.DACommand("frm_DropTable")
        Dim objDataAccess As New Data.DataAccess
        Dim strSession As String = objDataAccess.StartSession(Constantes.GetConnectionAlias)

        objCommand.CommandType = CommandType.StoredProcedure
        objCommand.Parameters.Add(New DAParameter("@IN_C_APELIDO", DATypes.dtString, 30))
        objCommand.Parameters("@IN_C_APELIDO").Value = pstrApelido


        Dim intRetorno As Boolean = False

        Try
            ' The scalar result is ignored. Success depends only on the call not throwing.
            objDataAccess.ExecuteScalar(objCommand, strSession)
            intRetorno = True

        Catch ex As Exception
            Events.Raise(EventTypes.Application, objCommand.CommandText, ex.ToString, EventCodes.EC_DB_FAILURE, Nothing)
            Events.Raise(EventTypes.Application, objCommand.CommandText, "FormName: " & pstrApelido, EventCodes.EC_DB_FAILURE, Nothing)
            intRetorno = False
        Finally
            objDataAccess.Close(strSession)
            objDataAccess.Dispose()
        End Try

        ' Logged after Finally on both outcomes, with the alias that was requested.
        Events.Raise(EventTypes.Information, objCommand.CommandText, "Table=" & pstrApelido, EventCodes.EC_DB_FAILURE, Nothing)
        Return intRetorno

    End Function

    ''' <summary>
    ''' Runs the given script text directly as a Text command. Returns an empty string on success,
    ''' or the glossary text for key "E22" on any failure.
    ''' </summary>
    Public Function ExecutaScript(ByVal strScript As String, ByVal UserID As Integer) As String

        Dim objCommand As New DrataVia.DataAccess.Controls.DACommand(strScript)
        Dim TMsg As String = ""
        Dim objDataAccess As New Data.DataAccess
        Dim strSession As String = objDataAccess.StartSession(Constantes.GetConnectionAlias)

        objCommand.CommandType = CommandType.Text

        Try
            ' Only four provider types are accepted here. Any other provider throws inside the
            ' Try, which the Catch turns into the glossary message.
            Select Case New DrataVia.ConnectionString.Connection(Constantes.GetConnectionAlias).ProviderType
                ' For MySQL and SQL Compact, each CR becomes a space and each LF is removed. For
                ' example, "A" CR LF "B" becomes "A B". SQL Client and Oracle scripts are sent
                ' unchanged.
                Case Providers.ConnectionStringProvider.ProviderTypes.MySQL, Providers.ConnectionStringProvider.ProviderTypes.SQLCompact
                    'Necessário para compatibilidade com SQL Server e ser capaz de tratar o fim da linha no código MySQL
                    objCommand.CommandText = objCommand.CommandText.Replace(vbCr, " ").Replace(vbLf, "")

                    Exit Select
                Case Providers.ConnectionStringProvider.ProviderTypes.SQLClient, Providers.ConnectionStringProvider.ProviderTypes.Oracle
                    Exit Select
                Case Else
                    Throw New Exception("Provider not implemented.")
            End Select


            ' A result of -1 from ExecuteNonQuery is treated as a failure and rethrown, so it is
            ' logged and reported the same way as an exception.
            If objDataAccess.ExecuteNonQuery(objCommand, strSession) = -1 Then
                Throw New Exception(String.Format("ExecuteNonquery failed for forms creation script [{0}]", strScript))
            End If

        Catch ex As Exception
            Events.Raise(EventTypes.Application, objCommand.CommandText, ex.ToString, EventCodes.EC_DB_FAILURE, Nothing)
            ' Only the generic glossary message reaches the caller. The exception details go to
            ' the event log above.
            TMsg = MngGlossary.GetText("E22")
        Finally
            objDataAccess.Close(strSession)
            objDataAccess.Dispose()
        End Try

        Return TMsg
    End Function

    ''' <summary>
    ''' Removes the id-keyed cache entry and the alias-keyed entry, or all alias entries when no
    ''' alias is given. It is Shared, so other code can call it without an instance.
    ''' </summary>
    Public Shared Sub ClearCache(ByVal formId As Int32, ByVal apelido As String)
        Library.CacheManagement.RemoveFromCache("frm_GetFormulario|" & formId)

        ' A null, empty or whitespace alias clears every key that starts with the alias prefix.
        ' Del and Update rely on this because they do not know the form's previous alias.
        If String.IsNullOrWhiteSpace(apelido) Then
            Library.CacheManagement.ClearAllCache("frm_GetFormulario_Apelido|")
        Else
            Library.CacheManagement.RemoveFromCache("frm_GetFormulario_Apelido|" & apelido)
        End If
    End Sub

End Class
