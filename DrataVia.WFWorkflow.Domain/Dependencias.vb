' Keeps ProcessoDependencias records for a process, each saying that a dependent item
' (DependenteId with DependenteTipo) relies on a stage (EtapaId) or on an activity by id or alias
' (AtividadeId, AliasAtividade), and answers whether anything depends on an item.
' ProcessaDependenciasEtapa rebuilds a stage's records: it creates stage dependencies through
' CriaDependencia and passes collected text to ProcessaDependencias for activity references. A
' List(Of Integer) passed ByRef through these calls keeps each referenced stage to one record per
' rebuild. All reads and writes go through List, Create and Delete over DBContext.
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.EtapaProcesso
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.Library

Public Module Dependencias

#Region " Public Interface "

#Region " Public Methods "

        ''' <summary>
        ''' Returns True when some record points at the item: a stage is matched by EtapaId, and an
        ''' activity by AtividadeId or else by one of its attachment aliases. PortalClass and
        ''' TemplateBloco ids are checked as a stage and as an activity. A DocumentoModelo is
        ''' checked through its PontoEntrada's stage. Any other type returns False.
        ''' </summary>
        Public Function PossuiDependentes(ByVal processoId As Integer, ByVal itemId As Integer, ByVal itemType As ComponenteProcesso) As Boolean

            Select Case itemType
                Case ComponenteProcesso.Etapa
                    If List(processoId, -1, itemId).Count > 0 Then
                        Return True
                    End If

                Case ComponenteProcesso.Atividade
                    If List(processoId, itemId, -1, "", -1).Count > 0 Then
                        Return True
                    Else
                        Dim atividadeInfo As Objects.Atividade
                        'verificar as dependencias alias
                        atividadeInfo = Atividade.GetInfo(itemId)
                        If (atividadeInfo.Anexos IsNot Nothing AndAlso atividadeInfo.Anexos.Count > 0) Then
                            For i As Integer = 0 To atividadeInfo.Anexos.Count - 1
                                If Not String.IsNullOrWhiteSpace(atividadeInfo.Anexos(i).AliasAnexo) Then
                                    If List(processoId, -1, -1, atividadeInfo.Anexos(i).AliasAnexo).Count > 0 Then 'Significa que alguma etapa depende deste item
                                        ' An alias reference counts only when exactly one activity
                                        ' in the process carries that alias; with none or several,
                                        ' this attachment does not make the item dependent and the
                                        ' loop goes on.
                                        If Atividade.List(processoId, atividadeInfo.Anexos(i).AliasAnexo, "", Nothing).Count = 1 Then
                                            Return True
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If
                Case ComponenteProcesso.PortalClass
                    Return PossuiDependentes(processoId, itemId, ComponenteProcesso.Etapa)

                Case ComponenteProcesso.DocumentoModelo
                    Dim modeloDocumento As Objects.PontoEntrada
                    modeloDocumento = PontoEntrada.GetInfo(itemId)

                    ' A missing entry point, an Id of 0 or an EtapaID of 0 gives no stage to
                    ' check, so the method falls through to False.
                    If modeloDocumento IsNot Nothing AndAlso modeloDocumento.Id <> 0 AndAlso modeloDocumento.EtapaID <> 0 Then
                        Return PossuiDependentes(processoId, modeloDocumento.EtapaID, ComponenteProcesso.Etapa)
                    End If
                Case ComponenteProcesso.TemplateBloco
                    Return PossuiDependentes(processoId, itemId, ComponenteProcesso.Atividade)


            End Select


            Return False
        End Function

        ''' <summary>
        ''' Matches records by DependenteId and DependenteTipo; those with a non-zero EtapaId are
        ''' stage dependencies, deleted only when excluiEtapas is set, the rest only when
        ''' excluiAtividades is set.
        ''' </summary>
        Public Sub ExcluiDependencias(ByVal processoId As Integer, ByVal ItemId As Integer, ByVal tipoItem As ComponenteProcesso, Optional excluiEtapas As Boolean = True, Optional excluiAtividades As Boolean = True)
            For Each _Dependencia As ProcessoDependencias In List(processoId, -1, -1, "", ItemId, tipoItem)
                If (_Dependencia.EtapaId <> 0 And excluiEtapas) Then
                    Delete(_Dependencia.Id)
                ElseIf (_Dependencia.EtapaId = 0 And excluiAtividades) Then
                    Delete(_Dependencia.Id)
                End If

            Next
        End Sub


        ''' <summary>
        ''' Replaces an item's activity dependencies with the %%[...] markers in textValue; the
        ''' delete runs with excluiEtapas False, so stage dependencies created just before by
        ''' ProcessaDependenciasEtapa survive.
        ''' </summary>
        Public Sub ProcessaDependencias(ByVal textValue As String, ByVal processoId As Integer, ByVal ItemId As Integer, ByVal tipoItem As ComponenteProcesso)
            ExcluiDependencias(processoId, ItemId, tipoItem, False, True)
            Dim depList As New List(Of String)

            Dim intPosition As Integer = 0
            ' Each pass takes what Text.GetEnclosedContent returns between '%%[' and ']', then
            ' moves intPosition 5 characters on; the loop ends when no '%%[' remains at or after
            ' intPosition, and a repeated marker yields one record.
            While (textValue.IndexOf("%%[", intPosition) <> -1)


                Dim id As String = Text.GetEnclosedContent(textValue, "%%[", "]", intPosition, False)
                If (Not depList.Contains(id)) Then
                    depList.Add(id)
                End If
                intPosition = intPosition + 5


            End While


            Dim itemDependencia As ProcessoDependencias
            For i As Integer = 0 To depList.Count - 1

                itemDependencia = New ProcessoDependencias
                With itemDependencia
                    .DependenteId = ItemId
                    .DependenteTipo = tipoItem
                    .ProcessoId = processoId
                    .AliasAtividade = String.Empty
                    .AtividadeId = 0
                    .EtapaId = 0
                End With
                ' Numeric content becomes an activity id, anything else an alias: contents '12'
                ' and 'aprovacao' give one record with AtividadeId 12 and one with AliasAtividade
                ' 'aprovacao', both with EtapaId 0.
                If (IsNumeric(depList(i))) Then
                    itemDependencia.AtividadeId = CInt(depList(i))
                Else
                    itemDependencia.AliasAtividade = depList(i)
                End If
                Create(itemDependencia)


            Next

        End Sub

        ''' <summary>
        ''' Deletes every existing record of the stage first, then creates stage dependencies from
        ''' Acesso, MudancaPerfil deadlines and notification recipients, and last scans the other
        ''' deadline text for activity markers. A missing stage or Id 0 leaves the records
        ''' untouched.
        ''' </summary>
        Public Sub ProcessaDependenciasEtapa(ByVal etapaId As Integer)
            Dim vEtapa As Objects.EtapaProcesso = EtapaProcesso.GetInfo(etapaId, Nothing)

            If (vEtapa IsNot Nothing AndAlso vEtapa.Id <> 0) Then


                ExcluiDependencias(vEtapa.ProcessoId, vEtapa.Id, ComponenteProcesso.Etapa)
                Dim depList As New List(Of Integer)

                ' The rest of Acesso after the AcessoExecEtapa prefix is read as a stage id; a
                ' non-integer remainder makes CInt throw after the old records are already
                ' deleted.
                If vEtapa.Acesso.StartsWith(AgentesProcesso.AcessoExecEtapa) Then
                    CriaDependencia(CInt(vEtapa.Acesso.Replace(AgentesProcesso.AcessoExecEtapa, "")), etapaId, vEtapa.ProcessoId, depList)
                End If

                'Validaçao dos prazos
                Dim listPrazos As IEnumerable(Of Objects.Prazo) = Prazo.List(etapaId)
                Dim stringOriginal As String = String.Empty
                For Each item As Objects.Prazo In listPrazos

                    Select Case item.Acao


                        Case TipoAcao.MudancaPerfil
                            ' Integer.Parse throws when ParamAcao is not an integer.
                            CriaDependencia(Integer.Parse(item.ParamAcao), etapaId, vEtapa.ProcessoId, depList)
                        Case TipoAcao.AtribuicaoTarefa, TipoAcao.ExecuacaoJavascript, TipoAcao.GeracaoDocumento
                            ' These parameters are only gathered as text; ProcessaDependencias
                            ' turns their markers into records at the end.
                            stringOriginal = stringOriginal & item.ParamAcao & " "
                        Case TipoAcao.Notificacao
                            'Para o caso da notificação vai ser necessário validar os destinatários
                            Dim vEmail As Objects.Email = Email.GetInfo(item.Id)
                            stringOriginal = stringOriginal & vEmail.Destinatarios & " "

                            If Not String.IsNullOrWhiteSpace(vEmail.DestinatariosCopia) OrElse Not String.IsNullOrWhiteSpace(vEmail.DestinatariosCopiaOculta) Then
                                ' With copy recipients present, the copy and hidden copy lists are
                                ' joined with ';' before body and title, so markers in all of them
                                ' reach the final scan.
                                stringOriginal = $"{stringOriginal.Trim()};{vEmail.DestinatariosCopia};{vEmail.DestinatariosCopiaOculta} {vEmail.Texto} {vEmail.Titulo} "
                            Else
                                stringOriginal = $"{stringOriginal.Trim()} {vEmail.Texto} {vEmail.Titulo} "
                            End If
                            'validação das dependencias por papéis ou perfis envolvidos na Notificação
                            IncluiDependenciasEtapa(vEmail.Destinatarios, vEtapa.ProcessoId, vEtapa.Id, depList)
                            ' Stage markers are searched in the main and copy recipients, not in
                            ' the hidden copy list.
                            IncluiDependenciasEtapa(vEmail.DestinatariosCopia, vEtapa.ProcessoId, vEtapa.Id, depList)
                    End Select

                Next
                If (Not String.IsNullOrWhiteSpace(stringOriginal)) Then
                    ProcessaDependencias(stringOriginal, vEtapa.ProcessoId, vEtapa.Id, ComponenteProcesso.Etapa)
                End If

            End If
        End Sub

        ''' <summary>
        ''' Creates a stage dependency for each ExecutordaEtapa, GestorEtapa and ResponsaveisEtapa
        ''' marker, reading the id up to the next '%%'. Each marker type is scanned from the start
        ''' of the text; Nothing text creates nothing.
        ''' </summary>
        Private Sub IncluiDependenciasEtapa(ByVal textValue As String, ByVal processoId As Integer, ByVal etapaId As Integer, ByRef depList As List(Of Integer))
            If textValue Is Nothing Then
                Return
            End If
            Dim startIndex As Integer = 0

            While textValue.IndexOf(AgentesProcesso.ExecutordaEtapa, startIndex) <> -1
                CriaDependencia(CInt(Text.GetEnclosedContent(textValue, AgentesProcesso.ExecutordaEtapa, "%%", startIndex, False)), etapaId, processoId, depList)
                ' Moves 5 characters past the occurrence just handled so the next search finds the
                ' following one; a non-integer id makes CInt throw.
                startIndex = textValue.IndexOf(AgentesProcesso.ExecutordaEtapa, startIndex) + 5

            End While
            startIndex = 0

            While textValue.IndexOf(AgentesProcesso.GestorEtapa, startIndex) <> -1

                CriaDependencia(CInt(Text.GetEnclosedContent(textValue, AgentesProcesso.GestorEtapa, "%%", startIndex, False)), etapaId, processoId, depList)

                startIndex = textValue.IndexOf(AgentesProcesso.GestorEtapa, startIndex) + 5

            End While
            startIndex = 0

            While textValue.IndexOf(AgentesProcesso.ResponsaveisEtapa, startIndex) <> -1

                CriaDependencia(CInt(Text.GetEnclosedContent(textValue, AgentesProcesso.ResponsaveisEtapa, "%%", startIndex, False)), etapaId, processoId, depList)
                startIndex = textValue.IndexOf(AgentesProcesso.ResponsaveisEtapa, startIndex) + 5

            End While

        End Sub

        ''' <summary>
        ''' Skips etapaId when depList already holds it; the id is added only after Create, so later
        ''' calls in the same rebuild do not duplicate the record.
        ''' </summary>
        Private Sub CriaDependencia(ByVal etapaId As Integer, ByVal dependenteId As Integer, ByVal processoId As Integer, ByRef depList As List(Of Integer))
            If (Not depList.Contains(etapaId)) Then

                Dim itemDependencia As New ProcessoDependencias
                itemDependencia = New ProcessoDependencias
                With itemDependencia
                    .DependenteId = dependenteId
                    .DependenteTipo = ComponenteProcesso.Etapa
                    .ProcessoId = processoId
                    .AliasAtividade = ""
                    .AtividadeId = 0
                    .EtapaId = etapaId
                End With


                Create(itemDependencia)
                depList.Add(etapaId)

            End If
        End Sub

        Public Function GetInfo(ByVal itemId As Integer) As ProcessoDependencias

            Return DBContext.GetItem(Of ProcessoDependencias)(itemId, Nothing, Nothing, Nothing)

        End Function

        Public Sub Delete(ByVal itemId As Integer)

            DBContext.DeleteItem(Of ProcessoDependencias)(itemId.ToString, String.Empty, False)

        End Sub

        ''' <summary>
        ''' Returns the Id read from itemInfo once DBContext.AddItem has run.
        ''' </summary>
        Public Function Create(ByRef itemInfo As ProcessoDependencias) As Integer

            DBContext.AddItem(itemInfo, Nothing)
            Return itemInfo.Id

        End Function

        Public Sub Update(ByRef itemInfo As ProcessoDependencias)

            DBContext.UpdateItem(itemInfo, Nothing)

        End Sub

        ''' <summary>
        ''' Always filters on ProcessoId and adds an AND condition per argument not at its default:
        ''' -1 for integer ids, a blank alias, or a dependenteTipo equal to Nothing, the enum's zero
        ''' value, compared as an integer on DependenteTipoInt. List(5, -1, 7) returns process 5's
        ''' records whose EtapaId is 7.
        ''' </summary>
        Public Function List(ByVal processoId As Integer, Optional ByVal atividadeId As Integer = -1, Optional ByVal etapaId As Integer = -1, Optional ByVal aliasAtividade As String = "", Optional ByVal dependenteId As Integer = -1, Optional ByVal dependenteTipo As ComponenteProcesso = Nothing) As IEnumerable(Of ProcessoDependencias)
            Dim filtro As FilterItem = Filter.CreateFilter(Expressions.CreateFilter("ProcessoId", Nothing, processoId, True))

            If atividadeId <> -1 Then
                filtro.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("AtividadeId", Nothing, atividadeId, True)))
            End If
            If etapaId <> -1 Then
                filtro.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("EtapaId", Nothing, etapaId, True)))
            End If
            If Not String.IsNullOrWhiteSpace(aliasAtividade) Then
                filtro.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("AliasAtividade", Nothing, aliasAtividade, True)))
            End If
            If dependenteId <> -1 Then
                filtro.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("DependenteId", Nothing, dependenteId, True)))
            End If
            If dependenteTipo <> Nothing Then
                filtro.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("DependenteTipoInt", Nothing, CInt(dependenteTipo), True)))
            End If

            Return DBContext.ListItems(Of ProcessoDependencias)(Nothing, filtro, Nothing, 0, 0, Nothing, True, Nothing)
        End Function

#End Region

#End Region

    End Module
