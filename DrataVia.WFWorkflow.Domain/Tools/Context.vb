' Builds the catalogue of placeholder tokens that workflow text can use, mapping a localized label
' to a token string such as "%%WFLParams.Processo.Nome%%". Fixed process, step, item and date
' tokens are added first. Then, for each content module of one fixed module id, the owning portal
' page is found and three link-item tokens are added for that page. The finished map is rebuilt in
' key order before it is returned, and PageView is a private snapshot of a portal page that is
' used only for the page lookup.
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.ValdaRex.Management

Namespace Tools
    Public Module Context
        Public Function List() As Dictionary(Of String, String)
            Dim result As New Dictionary(Of String, String)
            ' Keys come from the glossary and values are fixed tokens, so two labels that resolve
            ' to the same text would make Dictionary.Add throw ArgumentException.
            result.Add(MngGlossary.GetText("processname"), "%%WFLParams.Processo.Nome%%")
            result.Add(MngGlossary.GetText("processmanager"), "%%WFLParams.Processo.UsuGestor%%")
            result.Add(MngGlossary.GetText("processid"), "%%WFLParams.Processo.Id%%")
            result.Add(MngGlossary.GetText("stepid"), "%%WFLParams.Etapa.Id%%")
            result.Add(MngGlossary.GetText("stepname"), "%%WFLParams.Etapa.Nome%%")
            result.Add(MngGlossary.GetText("stepowner"), "%%WFLParams.EtapaItem.UsuGestor%%")
            result.Add(MngGlossary.GetText("attacheduser"), "%%WFLParams.EtapaItem.UsuVinculado%%")
            result.Add(MngGlossary.GetText("stepaccess"), "%%WFLParams.EtapaItem.ListaEdicao%%")
            result.Add(MngGlossary.GetText("itemid"), "%%WFLParams.ItemProcesso.Item.Id%%")
            result.Add(MngGlossary.GetText("itemidcrypt"), "%%WFLParams.ItemProcesso.Item.IdCrypt%%")
            result.Add(MngGlossary.GetText("itemcounter"), "%%WFLParams.ItemProcesso.CounterId%%")
            result.Add(MngGlossary.GetText("itemname"), "%%WFLParams.ItemProperties.Name%%")
            result.Add(MngGlossary.GetText("itemstatus"), "%%WFLParams.ItemProperties.Status%%")
            result.Add(MngGlossary.GetText("itemowner"), "%%WFLParams.ItemProcesso.Item.UsuOwner%%")
            result.Add(MngGlossary.GetText("itemareaid"), "%%WFLParams.ItemProcesso.Item.AreaOrigem%%")
            ' The index is passed to the glossary as an argument, which gives ten distinct labels
            ' for Param1 through Param10.
            result.Add(MngGlossary.GetText("itemparam", "1"), "%%WFLParams.ItemProperties.Param1%%")
            result.Add(MngGlossary.GetText("itemparam", "2"), "%%WFLParams.ItemProperties.Param2%%")
            result.Add(MngGlossary.GetText("itemparam", "3"), "%%WFLParams.ItemProperties.Param3%%")
            result.Add(MngGlossary.GetText("itemparam", "4"), "%%WFLParams.ItemProperties.Param4%%")
            result.Add(MngGlossary.GetText("itemparam", "5"), "%%WFLParams.ItemProperties.Param5%%")
            result.Add(MngGlossary.GetText("itemparam", "6"), "%%WFLParams.ItemProperties.Param6%%")
            result.Add(MngGlossary.GetText("itemparam", "7"), "%%WFLParams.ItemProperties.Param7%%")
            result.Add(MngGlossary.GetText("itemparam", "8"), "%%WFLParams.ItemProperties.Param8%%")
            result.Add(MngGlossary.GetText("itemparam", "9"), "%%WFLParams.ItemProperties.Param9%%")
            result.Add(MngGlossary.GetText("itemparam", "10"), "%%WFLParams.ItemProperties.Param10%%")
            result.Add(MngGlossary.GetText("itemstatuscolor"), "%%WFLParams.ItemProperties.Color%%")
            result.Add(MngGlossary.GetText("itemstartdate"), "%%WFLParams.ItemProcesso.DataInicio%%")
            result.Add(MngGlossary.GetText("activityid"), "%%WFLParams.AtividadeId%%")
            result.Add(MngGlossary.GetText("deviceinterface"), "%%WFLExecParams.DeviceInterface%%")
            result.Add(MngGlossary.GetText("currdate"), "%%DATE%%")
            result.Add(MngGlossary.GetText("currdatetime"), "%%DATETIME%%")
            ' Portal link tokens are added only when this list has entries; Nothing or an empty
            ' list leaves just the fixed tokens.
            Dim listOfContent As List(Of ValdaRex.ValueObjects.Content) = ValdaRex.Management.Content.ListModules("17876C8B-9924-4DC0-A6CE-AF28AB250CFE", True)
            If listOfContent IsNot Nothing AndAlso listOfContent.Count > 0 Then
                ' All portal pages are loaded once and flattened into PageView records, so each
                ' content entry can then be matched by page id without further calls.
                Dim portalPageList As ArrayList = ValdaRex.Management.PortalPage.List(Nothing, Nothing, 0)
                Dim pageViews As List(Of PageView) = New List(Of PageView)
                If portalPageList IsNot Nothing AndAlso portalPageList.Count > 0 Then
                    For Each pPage As ValdaRex.ValueObjects.PortalPage In portalPageList
                        pageViews.Add(New PageView(pPage.Id, pPage.Alias, pPage.Area.Id, pPage.Area.Name, pPage.Area.Portal.Id, pPage.Area.Portal.Name))
                    Next
                End If
                For i = 0 To listOfContent.Count - 1
                    ' A linear search by page id is made for each content entry; an entry whose
                    ' page id matches no loaded page is skipped.
                    Dim v As PageView = pageViews.Where(Function(l) l.PageId = listOfContent(i).PageId).Select(Function(l) l).FirstOrDefault()
                    If v IsNot Nothing Then
                        Dim pageFullName = $"{v.PortalName}/{v.AreaName}/{v.PageName}"
                        Dim itemName = $"Lorvavex-Link Item(INBOX)-{pageFullName}"
                        ' Only the INBOX key is checked, because all three keys for a page are
                        ' added together. For example, two modules on page "Portal/Area/Home" add
                        ' three keys on the first pass and nothing on the second.
                        If Not result.ContainsKey(itemName) Then
                            ' The token uses the lower-cased full name plus ".ashx", such as
                            ' "portal/area/home.ashx", while the key keeps the original casing.
                            result.Add($"Lorvavex-Link Item(INBOX)-{pageFullName}", $"%%LINKITEM|{pageFullName.ToLower}.ashx|INBOX%%")
                            result.Add($"Lorvavex-Link Item(MYITEMS)-{pageFullName}", $"%%LINKITEM|{pageFullName.ToLower}.ashx|MYITEMS%%")
                            result.Add($"Lorvavex-Link Item(OBSERVERS)-{pageFullName}", $"%%LINKITEM|{pageFullName.ToLower}.ashx|OBSERVERS%%")
                        End If
                    End If
                Next
            End If
            ' Entries are copied into a new dictionary in ascending key order under the default
            ' culture-sensitive string comparison, so callers that enumerate the result see the
            ' labels sorted.
            Dim resultSorted As New Dictionary(Of String, String)
            For Each c In result.Keys.Select(Function(f) f).OrderBy(Function(f) f)
                resultSorted.Add(c, result(c))
            Next
            Return resultSorted
        End Function
        ''' <summary>
        ''' Holds the page fields needed to build the "Portal/Area/Page" name, and PageName receives
        ''' the page alias rather than a separate name.
        ''' </summary>
        Private Class PageView
            Public Property PageId As Integer
            Public Property PageName As String
            Public Property AreaId As Integer
            Public Property AreaName As String
            Public Property PortalId As Integer
            Public Property PortalName As String
            Public Sub New(pageIdValue As Integer, pageNameValue As String, areaIdValue As Integer, areaNameValue As String, portalIdValue As Integer, portalNameValue As String)
                PageId = pageIdValue
                PageName = pageNameValue
                AreaId = areaIdValue
                AreaName = areaNameValue
                PortalId = portalIdValue
                PortalName = portalNameValue
            End Sub
        End Class
    End Module
End Namespace
