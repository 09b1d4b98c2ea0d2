' Builds the list of context variables that describe a workflow item, its process, current step,
' activity, per-page links and SLA values, each pairing a display name with a placeholder path.
' ListItemInfoValues assembles the list in a fixed order, creating every entry through
' GetContextItem, which stamps each one with the same category, the current step item id and an
' inline icon. ListItemContextValues flattens that list into a name-to-path dictionary. The number
' of link entries depends on which portal pages host the modules returned by the content listing,
' so the list length varies with portal configuration. Every call rebuilds everything, reading
' glossary text and ContextManager.CurrentStepItemId at that moment.
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.ValdaRex.Management
Imports DrataVia.Globalization
Imports DrataVia.Library.ContextManagement

Namespace Context
    Public Module ContextData

        ''' <summary>
        ''' Single factory for every entry: ctxName becomes the visible Name and ctxPath the
        ''' placeholder stored in Path.
        ''' </summary>
        Private Function GetContextItem(ctxName As String, ctxPath As String, Optional description As String = Nothing) As ContextVariable

            ' A description that is Nothing, empty or whitespace is replaced by the glossary
            ' "ruleprop" pattern, with the lowercased name filling its first placeholder; for
            ' example a name "Item Name" is inserted as "item name".
            If String.IsNullOrWhiteSpace(description) Then _
                description = String.Format(MngGlossary.GetText("ruleprop"), ctxName.ToLower)

            ' ContextIdentifier is read from ContextManager.CurrentStepItemId on each call, so
            ' lists built while different step items are current carry different identifiers. The
            ' icon is a fixed inline base64 PNG, and IsBase64Icon marks the Icon value as encoded
            ' image data.
            Return New ContextVariable() With {
                .Category = MngGlossary.GetText("requestinfo"),
                .ContextIdentifier = ContextManager.CurrentStepItemId.ToString,
                .Description = description,
                .Icon = "data:image/png;base64,iVBORw0KGgoAAAANSUhEUgAAAdsAAAHpCAMAAAD9FmagAAAALHRFWHRDcmVhdGlvbiBUaW1lAHNleCAxNiBmZXYgMjAyNCAxMTozNDowOSAtMDMwMCaOLmQAAAAHdElNRQfoAhAOIjXnhZi5AAAACXBIWXMAAAsSAAALEgHS3X78AAAABGdBTUEAALGPC/xhBQAAAtBQTFRF////ssPxkanrgZzodpTlaovjYILhVHrfR27XT3XeX4LhYIHaaYfaco/cfZfdm63fuMPirb/wd5TmRm/cIlXVB0fRHVLTP2nWbInbnK7foLDgZIXaOWbaNWLWwsviiqTqpLXgWHzYYoXitsfyna7gS3HYUnjfrr/xk6ffQGrWR3Dco7fvqLfiSG/XUHbeusn0wMniY4LZbYzjGU/TG1DUYYTiqbfgM2HVN2XZvMrzhZ3dlKvrdpHcgp3oa4nbdpTmPmjWRG3bLV3UMGDXS3HXUnjeaIfbcpHlV3vZXn/ZE03TJljWN2TZI1bUEUzSZ4jiG1DTP2raQ2zXHFHUxs3jco/bVHjZsr3hTnPYXYDhydDkDUnSusnyhp7dkabeq7ngobbuX4HaaIrjIVXVyM/kHlPTx9P1m7Hts7/hhJ/pjabqeJPdH1TVt8byaIrixMvirL7wkKnqZ4bafpvomKzfdJLlvsfiaYrjVnrZOmXVTXPYfZfcLl7YK1vUYoPZprrvbI3jxdD0iqTpfJbblqrfsbzgbo/kf5zoHVLVgZrckabfn6/gV3varbvhHFHSPGfWRW3XjaPeaojasb3hVXnZlqrei6TpjKXpvMzzgZrdgJncgpvde5jng5zdhJzdytDibI3khp7eXoHhh5/extL1D0rSiZ/ekarrl67sXH/gmK/tIVTUmbDtkKXema/sYYLamrDsVnvgjKLeNWLYjaLejqPej6Terr/wj6XfkKXfkqffpLjupbnufJbcp7vvmqzfna/gna/fnrDfscHxs8TxtMPxtcTyo7TgpbThprXhP2rbp7bhqLfgtMPyqrjgcI/kvszzv830fpvnwM70ws70VXrfw8/0sb3iHFHTqbffbYvbYYLZtcbyM2DViqDdprrub47kRW7bF0/UZYfiUnfYRm7XNGHVu8XjUXbZiKDdLl3ThZ/peZfmZIbjWH3gWHrZAzaAUwAAAAF0Uk5TAEDm2GYAAA6OSURBVHja7d37n1R1HcfxUTRmEBcLV1NRsICAQCUQEc3MzAtgQaVbklppUmRpqVnu7OzMsBVeykpLK0u6l92vdr9n97SLld3v98u/EMsCyyy78/1+vt/5nvf38znv56/7eLCf+bw8486cOXMqFSIiIiIiIiIiIiIiIiIiIiIiIiIiIiIiIiIiIiIiIiIq1GUPbv7Xv+/7z39ru1U71Tpl8dPr/3fgAdP23w+9upwd8o/b/tmv2qGz77wXvcX8/K3v7xvQZXpk49lfR28zI1eu+Qs6SG/9te8Y9E7zcMef0SlSOHYeeq94l/8JXSGVBfPRuwX7PbpASosXodcLdPsf0etPbNlS9IpB7v0DevUFWH4Ces0Ipp+Ox63oQy+6cL+ro5demHPQuy7YdvTCi7T6ZPS6C3RPeQ7aMaegN16Y36JXXbyz0DsvyFz0ohHORG+dadM5A713pk0IvXmmTed09O6ZNp3T0Ntn2nRORe+fadNZgy7AtOmsQjdg2mROQkdg2nRMnjhg2jEGT/kx7S4rzJ2sZ9o9lqNbMG06x6Nr9FQfep1ZWYbO0Us8ajsZ+mgr006wGF2EadOxcsUB0+5rAToK06YzD50Fl3ZbfWNeV8Z3/+ni36xbK3uA56K7YNJu2P5r9NRB7l4oeZDoaePJ095yMXrmCD/2f5zqXwaJ06ouu0PrAd9HegF61EjitL9CTxxvi+dD3XQhetIo4rS/RE/cC5s9H+xn0YPGEKd9ED1xj/g92pvRY0YQp70VPXHPeD3cX6CnDCdO+3P0xL1zv9cDvgQ9ZqgvStP+DD1xL13k84ivRk8ZSHzU/hQ9cW894PGQZ6OHDCNO+xP0xD3W8njMV6CHDCJO+yP0xD3n8w4VesYQ4rT3oydOwGZbcdofoidOYY77cV+FnlGMaXe6z/3A56JnlBKnNXrx0w/cj1zbiyCm3c390K9FjygjTvt99MTJuB/7degRRcRpv4eeOJ1LnQ9+BnpECXHa76AnTui7zkc/HT2igDjtt9ETp1RzPvwaekR/4rTz0BMnZamtOO230BOnZait+Eo96/dIqjo3UEWP6El81H4TPXFqZtqK034DPXFyVtqK05bgtoRG2orTluF+dTbaitPehJ64CCbaitN+DT1xISy0Faf9KnriYhhoK077FfTEBdHfVpzWyjc9OKlvK057BHriwmhvK047K+EwI4ONRrXdbqGXsovytuK0X042ysheq6wNoxczSndbcdprUk0yMuEX1TOoq7ptNmkHhvb9XfjzZ5rbiq/U+1KiQaa49mYEvB/F52/FR22qp8nhqX7hIHZBettmk7bLFXPYDaltK077hVSTdPmdQ9AVaW0rTvv5VJM0uv1W6LOy0rbitOm+BK3770UuSWdbcdrPJRtlqPsvRr7KUNlWnDbh9/i5fjVwTRrbitPemG6WQdfvBr4/pbCtOG3K77ZzvvcDXJ++tvdI034m5TTuX4/blL620rSfBk+D25S6ttK0n0o6zYh7ANyqtLX9hDDtJ9OOM+CeAHemXlnbjwnTfjzxPB5tccvS1fYjwrQfTT2Qxzfr3QXblqrztx8Spv1w+pFyPm5Vtf2ALO0HCxipnvH6NLV9vyzt3UXM1HRNATwTpKjte2Vp31fIUM7/4QIXpqftu94tSvuegsZyPCk3gRvT0/YdorTvLGosx4GL3Jiatj7f4z3u7cUN1u42Rxu5MjVtt0vSrilysi5n57HvDahpK0n7tkInu2vKuHXsyrS0vVOQ9q1FDzdF3Dr4oi8tbbf5p31L8dNNGhd81KppK/isxQ2ZrLGJ3pmWthu9074ZM+DEq71qGVyEq6PtHd5p3wSbcaAxnreZQVktbWf6pt0CHbM13G43t6Iv39tDx/nb8zzT3o4eNCsq2r7BM+0b0YPmRUXb2/zSQt/gy5CKtn5p1d2kKjUNbW/1StuHHjM7Gtq+zift69FT5kdDW59XQLegh8yQhrav9Wib8CpMtTS0fQ0P2yAa2vKwDaOg7avdaTegZ8ySgrY3udvejJ4xSwra3uhum/KLc/VS0PYGd1v0iHlS0PZVzhG3oUfMk4Lzt690jgj/ZFKeFLSd4RxxI3rEPCloq+B/G3liW7vY1i627aWRkcHBbG4hw7Y9s9dnWGv8DKsnFW0HJiySnz33oqEtrxkJo6DtpFuEv6PCtvGm/HI48OLYNt6Uc/Haapfc23ZZITYu28bid5nYHbH7aMjJMj8oRuXd1nEzCuTNn9g2kms24GhsG4f3kImiu20TNxvbxnHOxu+074ZtA7FtHLaNorwt7yHTRc5teX+gOGwbiG2jsG0ctg3EtlHYNg7bBlLQNucRPe6Q8QrYcDkfFLsobzsAG45to7BtHLYNxLZR2DYO2wZi2yhsG4dtA7FtFLaNw7aB2DYK28Zh20BsG4Vt47BtILaNwrZ2R+T52zhsG4hto7BtHLYNxLZR2DYO2wZi2yhsG4dtA7FtFLaNw7aB2DYK28Zh20BsG4Vt47BtILaNwrZ2R+R1fHGUt+W5+S7YNhDbRmHbOGwbiG2jsG0ctg3EtlHYNg7bBmLbKGwbh20DsW0cd1vcbGwbh22jZN22zrYxsm7rHG4IN5uCtlmPuNU1G/Bui1kfFGOybus8OQ9cHNtGGuo+GvApmW1jOQ5c3Ktbto3X9cBFHrZsG6/byyDkYcu28brclByalm17YMq4yJtWV9i2J9qTPy2D07JtT7Qmi4v7YPIubNsbzYl1G+iJ2LZnWh11MyjLtr3Uatfq9f5qo4H983gPtrWLbe1S0FbBiHlScFCwbSC2tYtt7WJbu9jWLra1i23tYlu72NYutrWLbe1iW7vY1i62tUtBWwUj5knBQcG2gdjWLra1i23tYlu72NYutrWLbe1iW7vY1i62tYtt7WJbu9jWLgVtFYyYJwUHBdsGYlu72HaH1vDIYId2p0HET4dbsXfOZdvhpvPfh6mOsG1EWXQ+h6GIuuVu23LfSgJuKPgbjUrdtu38l7MQ+r2QZW7r/oczERi3xG2VHLXhccvb1uNWevkI+ouqvG3RuWTYVkDRM/KokGfl0rZFx5JiW2/KDtugA1dB2yQjolOJ1eWPUcFJFrbdiW09qXtK7u8fZluzbZts6yfj83psG9lWzVvJMR3YVgu29cTnZLttFf4tJb9xfUnb5v5RmknIPxlX0rau28RnSP4Yy9rW/Y9mhu85etuKbiUlf1uqtG21PSkHHLblbTuCriUTcNhqaJtoRFUvcYNOtCo4f5vqPz8FnzvfbSjoAZa4rZ64YWlL3VZL3NCrRkrdVscpg+AA5W5bGc7+0I24kK/kbbOvG3MBbunbViqtdq02lN9bGfVaM+rKara1jG3tYlu72NYutrWLbe1iW7sUtFUwYp4UHBRsG4ht7WJbu9jWLra1i23tYlu72NYutrWLbe1iW7vY1i62tYtt7VLQVsGIeVJwULBtILa1i23tYlu72NYutrWLbe1iW7vY1i62tYtt7WLbHYaHBxsdmp0aiJ+22/JvTGbbTs2Mv8ykGnrLaratKPhWx4bptglHHECX8xHyFaw7KfhDJV3bBjqbH/ldKNhWzffaN9lWSMlROyrsyC1vW1VffB4Ut7xt0blk2FZgEF1LJuTALW1bdCwptvWm7v5ATbb1hU4lx7ZsW/q2Cu+RKn/rkW21aLKtn+xP/7BtcFsVN4+J7aCgbYoRFb2XvJv8P2AF52/Zdif5SfqStlX2juMo+cdrStpWxQcuOslvylfStlpuszgu4F6aZW2r7kVQQIayth1Gt5IKuE9qWdtqe1IOub1xadu20LVkQm5vXNq2ut5SDvoEennbanpWDmtQ4rZ64ob8z7bkbbXEDS1Q6rY6XuUGByh320or+0O3GvIXspq2aUccqOZ3q/lxzZjrqxWcv03+n9/AYLVW7zDUqY74abXRCL46k22tY1u72NYutrWLbe1iW7vY1i62tYtt7WJbu9jWLra1i23tUtBWwYh5UnBQTHeOuAQ9Yp5e7lzc9egRZzhHXI8eMU8bnIt7GXrE65wjrkOPmCfn3voPQo94rXPEtegRs/RSd9uZ6Bmvds+IHjFL17j3djB6xrnuGV+MnjFHL3HvrQ8941XuGfmH8iROcu9tFnpGn+/nQ4+YoSs91nYIekifti9Cz5if81UcEld4TPlC9JC58fm2lsPQQ1Yqsz3G5NuOEzzdY2mHo4esVJ7vMWb/FvSUednis7MXoKesVC73mbN/M3rMnGz2Wtnz0GPucKnXpJehx8yI18Kei55y1LO9Rs3gr75c+O3rOegxR13sNyvjjrnEc13PQg866sJNntM+Ez1pDi7yXNYm9KBjLvAct/9s9KRwAz4vfnZ6BnrUMYt85y173aed77+pR6OH3cX9EYJxG6ehpwU5pu8pgjU9FT3ubucKht5h7br1S6qdap2s/XTJ+vOeJNvRk9FNd5snm5vcHoluuscC9CqsWYguOm4+ehfWPApddC+L0cuwJatPqgheBpFbLi+AxixDr8OS49A1Oy1F78OS49E1J1iOXogdy9Et97ESvRIrVqJL7svjQ+jkYy665CTOQS/FhhPRHSfl8VF5clmNrji5Vei9WHAyuuIU1qAXo98p6IZTOgu9Gu1y/uzCmejl6PZEdL+uzkCvR7MnoOs5oPejGbqd0+noDWn1eHQ5D6ehl6TT49DdvJyKXpNGj0VX88TXuWL5vq6daBXffhRZneu7UZM6Eb0uTfI8PTC1uSvQG9NiZY4n9bo7gZ/E8PIYdKggS/kBOafjcvtslLdF/NxyV0vy+rCq0HxeTjKlhTldPRBk3rHoHebpEflczhXhmL6j0YvMzRx9fxtP6cij5qDXmY+jjzoS3aPXHvqw2Yei14p22OEPPwLdIZ399p92wIEPmZ7j1e3pfjp9xkEzD+6bhf/SXCIiIiIiIiIiIiIiIiIiIiIiIiIiIiIiIiIiIiIiIiIiIiIiIiLKzf8BHdTND9gDhlkAAAAASUVORK5CYII=",
                .IsBase64Icon = True,
                .Name = ctxName,
                .Path = ctxPath
            }
        End Function

        ''' <summary>
        ''' Returns the same entries keyed by Name with Path as the value. ToDictionary throws
        ''' ArgumentException when two entries share a name, so glossary texts and link labels must
        ''' stay distinct from one another.
        ''' </summary>
        Public Function ListItemContextValues() As Dictionary(Of String, String)
            Return ListItemInfoValues.Select(Function(c) c).ToDictionary(Function(c) c.Name, Function(c) c.Path)
        End Function

        ''' <summary>
        ''' Order is fixed for the static parts: ten item parameters, item fields, process, step,
        ''' activity, then any page links, then the four SLA entries. Every entry except the links
        ''' and SLA entries gets the default description.
        ''' </summary>
        Public Function ListItemInfoValues() As IEnumerable(Of ContextVariable)

            Dim items As New List(Of ContextVariable)

            'Item Info -------------------------------------------------------------------------------------
            For i As Integer = 1 To 10
                ' The glossary text receives the index padded to two digits while the path uses
                ' the plain number: for i = 3 the label is built with "03" and the path is
                ' %%WFLParams.ItemProperties.Param3%%.
                items.Add(GetContextItem(MngGlossary.GetText("itemparam", i.ToString("00")), $"%%WFLParams.ItemProperties.Param{i}%%"))
            Next
            items.Add(GetContextItem(MngGlossary.GetText("itemname"), "%%WFLParams.ItemProperties.Name%%"))
            items.Add(GetContextItem(MngGlossary.GetText("itemstatus"), "%%WFLParams.ItemProperties.Status%%"))
            items.Add(GetContextItem(MngGlossary.GetText("itemstatuscolor"), "%%WFLParams.ItemProperties.Color%%"))
            items.Add(GetContextItem(MngGlossary.GetText("subprocessid"), "%%WFLParams.ItemProperties.SubProcessId%%"))

            ' These paths go through ItemProcesso.Item rather than ItemProperties, so they address
            ' the item object held by the process item.
            items.Add(GetContextItem(MngGlossary.GetText("itemid"), "%%WFLParams.ItemProcesso.Item.Id%%"))
            items.Add(GetContextItem(MngGlossary.GetText("itemidcrypt"), "%%WFLParams.ItemProcesso.Item.IdCrypt%%"))
            items.Add(GetContextItem(MngGlossary.GetText("itemowner"), "%%WFLParams.ItemProcesso.Item.UsuOwner%%"))
            items.Add(GetContextItem(MngGlossary.GetText("itemareaid"), "%%WFLParams.ItemProcesso.Item.AreaOrigem%%"))

            ' Both dates read a DataInicio field: createdate takes the one on ItemProcesso.Item,
            ' itemstartdate the one directly on ItemProcesso; the paths differ only in that
            ' segment.
            items.Add(GetContextItem(MngGlossary.GetText("createdate"), "%%WFLParams.ItemProcesso.Item.DataInicio%%"))
            items.Add(GetContextItem(MngGlossary.GetText("itemstartdate"), "%%WFLParams.ItemProcesso.DataInicio%%"))

            'Process Info -------------------------------------------------------------------------------------
            items.Add(GetContextItem(MngGlossary.GetText("processid"), "%%WFLParams.Processo.Id%%"))
            ' Process entries address WFLParams.Processo; only the label and path vary.
            items.Add(GetContextItem(MngGlossary.GetText("processname"), "%%WFLParams.Processo.Nome%%"))
            items.Add(GetContextItem(MngGlossary.GetText("processmanager"), "%%WFLParams.Processo.Gestores%%"))

            'Step Info -------------------------------------------------------------------------------------
            items.Add(GetContextItem(MngGlossary.GetText("stepid"), "%%WFLParams.Etapa.Id%%"))
            items.Add(GetContextItem(MngGlossary.GetText("stepname"), "%%WFLParams.Etapa.Nome%%"))
            ' Owner, attached user, access list and start date come from EtapaItem, the step as
            ' applied to this item, while id and name come from Etapa itself.
            items.Add(GetContextItem(MngGlossary.GetText("stepowner"), "%%WFLParams.EtapaItem.Gestores%%"))
            items.Add(GetContextItem(MngGlossary.GetText("attacheduser"), "%%WFLParams.EtapaItem.UsuVinculado%%"))
            items.Add(GetContextItem(MngGlossary.GetText("stepaccess"), "%%WFLParams.EtapaItem.ListaEdicao%%"))
            items.Add(GetContextItem(MngGlossary.GetText("stepstart"), "%%WFLParams.EtapaItem.DataInicio%%"))

            'Activity.
            items.Add(GetContextItem(MngGlossary.GetText("activityid"), "%%WFLParams.AtividadeId%%"))

            'Links  -------------------------------------------------------------------------------------
            Dim modulos = DrataVia.ValdaRex.Management.Content.ListModules("17876C8B-9924-4DC0-A6CE-AF28AB250CFE", True)

            'Listamos as telas que possuem controles WF2.
            If modulos?.Any Then

                'Lista de telas que o módulo está sendo usado.
                Dim pages = modulos.Select(Function(c) c.PageId).Distinct

                'Listas todas as telas do portal.
                Dim page() As DrataVia.ValdaRex.ValueObjects.PortalPage = DrataVia.ValdaRex.Management.PortalPage.List(Nothing, Nothing, 0).Cast(Of DrataVia.ValdaRex.ValueObjects.PortalPage).ToArray

                'Dicionário de Apelidos
                Dim aliases As New Dictionary(Of String, String)

                'Lista de apelidos processados.
                Dim processados As New List(Of String)

                'Identifica os apelidos únicos e distintos, caso a tela esteja duplicada, utiliza o nome do portal e área para compor seu link.
                For Each p As DrataVia.ValdaRex.ValueObjects.PortalPage In page.Where(Function(pg) pages.Contains(pg.Id)).Select(Function(pg) pg)

                    ' Full link of portal name, area name and alias, e.g. portal "A", area "X",
                    ' alias "home" gives "A/X/home"; it is used when a bare alias would be
                    ' ambiguous.
                    Dim link As String = $"{p.Area.Portal.Name}/{p.Area.Name}/{p.Alias}"

                    ' A repeated alias is keyed by its full link instead. Example: "home" first in
                    ' A/X stores home→A/X/home; "home" again in B/Y adds B/Y/home→B/Y/home and
                    ' re-keys the first to A/X/home; a third "home" only adds its own link because
                    ' the bare key is already gone.
                    If processados.Contains(p.Alias) Then
                        ' Dictionary.Add throws if a key already exists, so this relies on each
                        ' portal/area/alias link being distinct.
                        aliases.Add(link, link)

                        ' Only the first duplicate finds the bare alias key still present; moving
                        ' that entry under its full link leaves no bare key for an alias shared by
                        ' several pages.
                        If aliases.ContainsKey(p.Alias) Then
                            aliases.Add(aliases(p.Alias), aliases(p.Alias))
                            aliases.Remove(p.Alias)
                        End If
                    Else
                        processados.Add(p.Alias)
                        ' First sighting of an alias: the short alias is the key, but the value is
                        ' already the full link, so every stored value is a full link.
                        aliases.Add(p.Alias, link)
                    End If

                Next

                ' Each key produces three entries (inbox, my items, observers). The name shows the
                ' key, which may be a bare alias or a full link, while the path and description
                ' use the lowercased full link with ".ashx" appended, e.g. A/X/home gives
                ' "%#GETINBOXLINK(a/x/home.ashx)#%".
                For Each kv In aliases


                    ' Inbox entry; the description fills the "lnkpage" pattern with the inbox
                    ' label and "/" plus the lowercased link.
                    Dim itemInbox = GetContextItem(String.Format("LINK:{0} [{1}]", MngGlossary.GetText("zinbox"), kv.Key), $"%#GETINBOXLINK({kv.Value.ToLower}.ashx)#%", String.Format(MngGlossary.GetText("lnkpage"), MngGlossary.GetText("zinbox"), $"/{kv.Value.ToLower}.ashx"))

                    items.Add(itemInbox)


                    ' My-items entry, built the same way with the zmyitems label and the
                    ' GETMYITEMSLINK token.
                    Dim itemMyItems = GetContextItem(String.Format("LINK:{0} [{1}]", MngGlossary.GetText("zmyitems"), kv.Key), $"%#GETMYITEMSLINK({kv.Value.ToLower}.ashx)#%", String.Format(MngGlossary.GetText("lnkpage"), MngGlossary.GetText("zmyitems"), $"/{kv.Value.ToLower}.ashx"))

                    items.Add(itemMyItems)


                    ' Observers entry, built the same way with the zobservers label and the
                    ' GETOBSERVERLINK token.
                    Dim itemObservers = GetContextItem(String.Format("LINK:{0} [{1}]", MngGlossary.GetText("zobservers"), kv.Key), $"%#GETOBSERVERLINK({kv.Value.ToLower}.ashx)#%", String.Format(MngGlossary.GetText("lnkpage"), MngGlossary.GetText("zobservers"), $"/{kv.Value.ToLower}.ashx"))

                    items.Add(itemObservers)


                Next

            End If

            ' SLA entries are added whether or not any modules were found, and use %#NAME()#%
            ' tokens instead of %%WFLParams…%% paths. They pass their own glossary descriptions,
            ' so the "ruleprop" default is not applied.
            items.Add(GetContextItem(MngGlossary.GetText("processsla"), "%#GETPROCESSSLAVALUE()#%", MngGlossary.GetText("currentpsla")))
            items.Add(GetContextItem(MngGlossary.GetText("stepssla"), "%#GETSTEPSLAVALUE()#%", MngGlossary.GetText("currentstpsla")))

            ' The colour entries pair with the value entries above, one for the process and one
            ' for the step.
            items.Add(GetContextItem(MngGlossary.GetText("processslacolor"), "%#GETPROCESSSLACOLOR()#%", MngGlossary.GetText("currpslacolor")))
            items.Add(GetContextItem(MngGlossary.GetText("stepslacolor"), "%#GETSTEPSLACOLOR()#%", MngGlossary.GetText("currstpslacolor")))

            ' Returned as a List, so callers receive entries in insertion order;
            ' ListItemContextValues depends on the names in this list being unique.
            Return items

        End Function

    End Module
End Namespace
