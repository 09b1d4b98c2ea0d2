' Reads, creates, updates and deletes working-hours records, looked up by Id or by EtapaId. Create
' and Update both run TestaConteudoWorkDays first. A record that fails is not added by Create,
' which returns 0, and Update deletes it instead of saving it.
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes


Public Module WorkDays
    Public Function GetInfo(itemId As Integer) As DrataVia.WFWorkflow.Objects.Workdays
        Return DBContext.GetItem(Of DrataVia.WFWorkflow.Objects.Workdays)(itemId, , , DrataVia.Library.CacheManagement.CacheType.OneHour)
    End Function

    Public Function GetInfobyEtapa(etapaId As Integer) As DrataVia.WFWorkflow.Objects.Workdays
        Return DBContext.FindItem(Of DrataVia.WFWorkflow.Objects.Workdays)("EtapaId", etapaId.ToString,,, DrataVia.Library.CacheManagement.CacheType.OneHour)
    End Function

    Public Sub Delete(ItemId As Integer)
        DBContext.DeleteItem(Of DrataVia.WFWorkflow.Objects.Workdays)(ItemId.ToString)
    End Sub

    Public Function Create(ByRef itemInfo As DrataVia.WFWorkflow.Objects.Workdays) As Integer

        ' A return of 0 tells the caller that nothing was stored.
        If Not TestaConteudoWorkDays(itemInfo) Then
            Return 0

        Else
            DBContext.AddItem(itemInfo)
            Return itemInfo.Id
        End If
    End Function

    ''' <summary>
    ''' Returns True as soon as any of the six start or end fields parses as a TimeSpan longer than
    ''' zero minutes, with no further checks. For example, SegSexIni "08:00" gives 480 minutes and
    ''' passes at once. ValidateItem decides only when every field is blank, unparseable or zero,
    ''' such as "00:00".
    ''' </summary>
    Private Function TestaConteudoWorkDays(Workdays As DrataVia.WFWorkflow.Objects.Workdays) As Boolean
        Dim tsRet As New TimeSpan

        If TimeSpan.TryParse(Workdays.SegSexIni, tsRet) Then
            If tsRet.TotalMinutes > 0 Then
                Return True
            End If
        End If


        If TimeSpan.TryParse(Workdays.SegSexFim, tsRet) Then
            If tsRet.TotalMinutes > 0 Then
                Return True
            End If
        End If

        If TimeSpan.TryParse(Workdays.SabadoIni, tsRet) Then
            If tsRet.TotalMinutes > 0 Then
                Return True
            End If
        End If

        If TimeSpan.TryParse(Workdays.SabadoFim, tsRet) Then
            If tsRet.TotalMinutes > 0 Then
                Return True
            End If
        End If

        If TimeSpan.TryParse(Workdays.DomingoIni, tsRet) Then
            If tsRet.TotalMinutes > 0 Then
                Return True
            End If
        End If

        If TimeSpan.TryParse(Workdays.DomingoFim, tsRet) Then
            If tsRet.TotalMinutes > 0 Then
                Return True
            End If
        End If

        Return ValidateItem(Workdays)
    End Function


    ''' <summary>
    ''' Each day's start and end must be both blank or both filled, and at least one start field
    ''' must be filled. For example, all six set to "00:00" passes, while all six blank fails on the
    ''' last rule.
    ''' </summary>
    Private Function ValidateItem(ItemInfo As DrataVia.WFWorkflow.Objects.Workdays) As Boolean

        If String.IsNullOrWhiteSpace(ItemInfo.SegSexIni) AndAlso Not String.IsNullOrWhiteSpace(ItemInfo.SegSexFim) Then
            Return False
        End If

        If String.IsNullOrWhiteSpace(ItemInfo.SegSexFim) AndAlso Not String.IsNullOrWhiteSpace(ItemInfo.SegSexIni) Then
            Return False
        End If

        If String.IsNullOrWhiteSpace(ItemInfo.SabadoIni) AndAlso Not String.IsNullOrWhiteSpace(ItemInfo.SabadoFim) Then
            Return False
        End If

        If String.IsNullOrWhiteSpace(ItemInfo.SabadoFim) AndAlso Not String.IsNullOrWhiteSpace(ItemInfo.SabadoIni) Then
            Return False
        End If

        If String.IsNullOrWhiteSpace(ItemInfo.DomingoIni) AndAlso Not String.IsNullOrWhiteSpace(ItemInfo.DomingoFim) Then
            Return False
        End If

        If String.IsNullOrWhiteSpace(ItemInfo.DomingoFim) AndAlso Not String.IsNullOrWhiteSpace(ItemInfo.DomingoIni) Then
            Return False
        End If

        ' Once every pair is consistent, blank starts on all three days mean no working hours at
        ' all.
        If String.IsNullOrWhiteSpace(ItemInfo.SegSexIni) AndAlso
                String.IsNullOrWhiteSpace(ItemInfo.SabadoIni) AndAlso
                String.IsNullOrWhiteSpace(ItemInfo.DomingoIni) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' A record whose content fails the test is removed by its Id rather than updated.
    ''' </summary>
    Public Sub Update(ItemInfo As DrataVia.WFWorkflow.Objects.Workdays)
        If Not TestaConteudoWorkDays(ItemInfo) Then
            Delete(ItemInfo.Id)
        Else
            DBContext.UpdateItem(ItemInfo)
        End If
    End Sub

End Module
