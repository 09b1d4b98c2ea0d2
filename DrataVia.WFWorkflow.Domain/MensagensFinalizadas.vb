' Stores and reads finished workflow messages through DBContext, mirroring the live message
' module. List applies the same ItemProcessId, ParentId and Id filter choices and then, for a
' nonzero user id, keeps only the rows the user sent or is addressed in. Save and Delete write
' straight to DBContext.
Imports DrataVia.DataMapper

Public Module MensagensFinalizadas

    Public Function List(userId As Integer, itemProcessId As Integer, Optional takeAllMessages As Boolean = False, Optional mainMessageId As Integer = 0) As IEnumerable(Of Objects.MensagensFinalizadas)
        Dim filtro As DataMapper.DMPAttributes.FilterItem = Nothing
        filtro = DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("ItemProcessId", 0, itemProcessId))

        If mainMessageId > 0 Then
            If takeAllMessages Then
                filtro.AndFilter.Add(DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("ParentId", 0, mainMessageId)))
                filtro.OrFilter.Add(DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("Id", 0, mainMessageId)))
            Else
                filtro.AndFilter.Add(DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("Id", 0, mainMessageId)))
            End If
        Else
            If Not takeAllMessages Then
                filtro.AndFilter.Add(DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("ParentId", 0, mainMessageId)))
            End If
        End If

        Dim result As IEnumerable(Of Objects.MensagensFinalizadas) = DBContext.ListItems(Of Objects.MensagensFinalizadas)(Nothing, filtro)
        ' This uses the same pipe-wrapped token match as for live messages, but no rule admits
        ' messages whose Recipient and CarbonCopy are both "|". Such rows are dropped for every
        ' user except their sender.
        If userId Then
            Dim filteredResult As New List(Of Objects.MensagensFinalizadas)
            Dim userInfo As DrataVia.Objects.Interfaces.IUserInfo = DrataVia.AccessManagement.AdvancedManagement.UserInfoManager.GetUser(userId)
            If result IsNot Nothing AndAlso result.Count > 0 Then
                For Each itemMensagem As Objects.MensagensFinalizadas In result
                    With itemMensagem
                        If .SenderId = userInfo.Id OrElse .Recipient.Contains(String.Format("|{0}|", userInfo.Id)) OrElse .CarbonCopy.Contains(String.Format("|{0}|", userInfo.Id)) _
                        OrElse .Recipient.Contains(String.Format("|{0}|", userInfo.Email)) OrElse .CarbonCopy.Contains(String.Format("|{0}|", userInfo.Email)) Then
                            filteredResult.Add(itemMensagem)
                        End If
                    End With
                Next
            End If

            Return filteredResult
        Else
            Return result
        End If
    End Function

    Public Function GetInfo(messageId As Integer) As Objects.MensagensFinalizadas
        Return DBContext.GetItem(Of Objects.MensagensFinalizadas)(messageId)
    End Function

    ''' <summary>
    ''' The caller decides insert versus update through isUpdating rather than by Id, and the
    ''' object's ProcessId is not filled in here.
    ''' </summary>
    Public Function Save(itemMensagem As Objects.MensagensFinalizadas, isUpdating As Boolean) As Integer
        If isUpdating Then
            DBContext.UpdateItem(itemMensagem)
        Else
            DBContext.AddItem(Of Objects.MensagensFinalizadas)(itemMensagem)
        End If

        Return itemMensagem.Id
    End Function

    ''' <summary>
    ''' Each item is deleted with its own DeleteItem call. An empty or Nothing argument does
    ''' nothing, and no replies are looked up.
    ''' </summary>
    Public Sub Delete(ParamArray itemMensagem As Objects.MensagensFinalizadas())
        If itemMensagem IsNot Nothing AndAlso itemMensagem.Count > 0 Then
            For Each item As Objects.MensagensFinalizadas In itemMensagem
                DataMapper.DBContext.DeleteItem(item)
            Next
        End If
    End Sub

End Module
