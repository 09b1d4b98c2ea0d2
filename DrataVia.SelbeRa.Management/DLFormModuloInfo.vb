' Links a form to a module-info record and reads that link back, each method making one stored
' procedure call on a session opened from GetConnectionAlias. Every call opens its own session and
' closes and disposes it in Finally, so nothing is kept between calls. Errors never reach the
' caller: they are raised as ErrorMedium monitoring events with code 105000 and become a False
' result or a partly filled object.
Imports DrataVia.DataAccess.Controls
Imports DrataVia.SelbeRa.Structs.Constantes
Imports DrataVia.SelbeRa.Structs
Imports DrataVia.Monitoring.Events
Imports DrataVia.Data
Public Class DLFormModuloInfo


    Public Function Add(ByVal confFormModuloInfo As confFormModuloInfo, ByVal UserID As Integer) As Boolean
        Dim objCommand As New DACommand("frm_AddFormModuloInfo")
        Dim objDataAccess As New Data.DataAccess
        Dim strSession As String = objDataAccess.StartSession(GetConnectionAlias)

        objCommand.CommandType = CommandType.StoredProcedure

        objCommand.Parameters.Add(New DAParameter("@IN_FXM_N_MOI_N_CODIGO", DATypes.Int))
        objCommand.Parameters("@IN_FXM_N_MOI_N_CODIGO").Value = confFormModuloInfo.ModuloInfoId

        objCommand.Parameters.Add(New DAParameter("@IN_FXM_N_FOR_N_CODIGO", DATypes.Int))
        objCommand.Parameters("@IN_FXM_N_FOR_N_CODIGO").Value = confFormModuloInfo.FormId

        ' Starts True so that only an exception from the execute changes the outcome; the
        ' affected-row count is discarded, so a procedure that inserts nothing still counts as
        ' success.
        Dim result As Boolean = True
        Try
            objDataAccess.ExecuteNonQuery(objCommand, strSession)
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.ErrorMedium, objCommand.CommandText, ex.ToString, 105000)
            result = False
        Finally
            objDataAccess.Close(strSession)
            objDataAccess.Dispose()
        End Try

        ' This is raised after the Finally, and only when the insert succeeded.
        If result Then
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Info, objCommand.CommandText, "FormID=" & confFormModuloInfo.FormId, 105000)
        End If

        Return result
    End Function

    Public Function GetInfo(ByVal intModuloInfoId As Integer, ByVal UserID As Integer) As confFormModuloInfo
        Dim objCommand As New DACommand("frm_GetFormModuloInfo")
        Dim objDataAccess As New Data.DataAccess
        Dim strSession As String = objDataAccess.StartSession(GetConnectionAlias)

        objCommand.CommandType = CommandType.StoredProcedure

        objCommand.Parameters.Add(New DAParameter("@IN_FXM_N_MOI_N_CODIGO", DATypes.Int))
        objCommand.Parameters("@IN_FXM_N_MOI_N_CODIGO").Value = intModuloInfoId

        Dim result As New confFormModuloInfo

        Try
            ' The single value returned by the procedure is assigned to FormId inside the Try, so
            ' a failed conversion is caught below like a database error.
            result.FormId = objDataAccess.ExecuteScalar(objCommand, strSession)
            ' Set only after the query succeeds, so on failure the caller still gets an object,
            ' but with neither id assigned by this method.
            result.ModuloInfoId = intModuloInfoId
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.ErrorMedium, objCommand.CommandText, ex.ToString, 105000)
        Finally
            objDataAccess.Close(strSession)
            objDataAccess.Dispose()
        End Try

        Return result
    End Function

End Class
