' Reads, writes and deletes the links between a condensador and process steps. Both list functions
' query by condensador Id or by its ProcessId and pass the rows through GetReturnList.
' GetReturnList loads each linked step through EtapaProcesso.GetInfo and removes links whose step
' can no longer be found. Create and Update copy the Id of an attached Etapa object into EtapaId
' before saving.
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.HttpContext

Imports DrataVia.Library.GeneralFunctions
Imports DrataVia.Library.ValidationFunctions
Imports DrataVia.Objects.BusinessFacade
Imports DrataVia.DataAccess
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.WFWorkflow.Objects

Public Module EtapaCondensador

    Public Function ListAll(ByVal processId As Integer) As System.Collections.Generic.IEnumerable(Of  DrataVia.WFWorkflow.Objects.EtapaCondensador)
        Dim ifilter As FilterItem = Filter.CreateFilter(Expressions.CreateFilter("Condensador.ProcessId", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Like, processId))
        Return GetReturnList(DBContext.ListItems(Of DrataVia.WFWorkflow.Objects.EtapaCondensador)(Nothing, ifilter))
    End Function
    Public Function List(ByVal condensadorId As Integer) As System.Collections.Generic.IEnumerable(Of  DrataVia.WFWorkflow.Objects.EtapaCondensador)
        Dim ifilter As FilterItem = Filter.CreateFilter(Expressions.CreateFilter("Condensador.Id", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Like, condensadorId))
        Return GetReturnList(DBContext.ListItems(Of DrataVia.WFWorkflow.Objects.EtapaCondensador)(Nothing, ifilter))
    End Function

    ''' <summary>
    ''' Null or empty input is returned unchanged, so callers can receive Nothing. Otherwise a new
    ''' list is built. Rows that are null or have EtapaId 0 are left out of it but stay in the
    ''' database. Rows whose step lookup gives Nothing or an Id of 0 are deleted from the database,
    ''' which makes this read call also a cleanup. The Id is tested as a Boolean, so any nonzero
    ''' value passes.
    ''' </summary>
    Private Function GetReturnList(ByVal baseList As System.Collections.Generic.IEnumerable(Of  DrataVia.WFWorkflow.Objects.EtapaCondensador)) As System.Collections.Generic.IEnumerable(Of  DrataVia.WFWorkflow.Objects.EtapaCondensador)
        If baseList Is Nothing OrElse baseList.Count = 0 Then
            Return baseList
        Else
            Dim returnList As New System.Collections.Generic.List(Of  Objects.EtapaCondensador)
            For Each etapacond As Objects.EtapaCondensador In baseList
                If Not etapacond Is Nothing AndAlso etapacond.EtapaId <> 0 Then
                    etapacond.Etapa = DrataVia.WFWorkflow.Domain.EtapaProcesso.GetInfo(etapacond.EtapaId, Nothing)
                    If Not etapacond.Etapa Is Nothing AndAlso etapacond.Etapa.Id Then
                        returnList.Add(etapacond)
                    Else
                        EtapaCondensador.Delete(etapacond.Id)
                    End If
                End If
            Next
            Return returnList
        End If
    End Function
    Public Function Create(ByRef etapaCondensadorInfo As  DrataVia.WFWorkflow.Objects.EtapaCondensador) As Integer
        ' Keeps the stored EtapaId in step with the attached Etapa object; when Etapa is Nothing,
        ' the existing EtapaId is saved as is.
        If Not etapaCondensadorInfo.Etapa Is Nothing Then etapaCondensadorInfo.EtapaId = etapaCondensadorInfo.Etapa.Id
        DBContext.AddItem(etapaCondensadorInfo)
        Return etapaCondensadorInfo.Id
    End Function

    Public Sub Update(ByRef etapaCondensadorInfo As  DrataVia.WFWorkflow.Objects.EtapaCondensador)
        If Not etapaCondensadorInfo.Etapa Is Nothing Then etapaCondensadorInfo.EtapaId = etapaCondensadorInfo.Etapa.Id
        DBContext.UpdateItem(etapaCondensadorInfo)
    End Sub

    Public Sub Delete(ByVal etapaCondensadorId As Integer) 
        ' The record key is passed to DeleteItem as a string.
        DBContext.DeleteItem(Of  DrataVia.WFWorkflow.Objects.EtapaCondensador)(etapaCondensadorId.ToString)
    End Sub

End Module
