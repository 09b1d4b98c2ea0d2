' Builds a field-by-field change history from the XML attachments that an earlier Alvitix step
' saved on a workflow item, and stores the result as a new attachment. ExecMethod calls ExecItem,
' which reads the activity's settings and selects the matching attachments oldest first.
' CompareAttachs turns those attachments into comparison XML, which is run through an XSLT
' template into a temporary HTML file. That HTML is then wrapped in CDATA and saved through
' Anexo.Create. The IWFLDocumentation members describe the step from the same AlvitixAlias
' setting, and most of the other interface members return fixed answers.
#Region "Imports"
Imports System.Collections.Generic
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.SelbeRa.Management
Imports DrataVia.Monitoring
Imports System.Linq
Imports System.Xml
Imports System.Xml.Linq
Imports DrataVia.Objects
Imports DrataVia.AccessManagement
Imports DrataVia.ValdaRex.Management
Imports System.IO
Imports System.Text
Imports System.Xml.Xsl
Imports System.Xml.XPath
#End Region

''' <summary>
''' Executa o histórico com detalhamento campo a campo de um anexo do Alvitix.
''' </summary>
''' <remarks>
''' Importante perceber que esse módulo não exibe ao usuários a informação gerada. Apenas insiste um novo anexo na atividade e coloca dentro desse anexo as diferenças encontradas. Assim, posterioremente, esse anexo pode ser utilizado na exibição do fomrulário usando no toolbox o recurso de "Anexos Html" ou "Anexos em lista", retornando o conteúdo do campo "html_comparativeResult".
''' </remarks>
Partial Public Class AlvitixHistoryModule
    Inherits System.Web.UI.UserControl
    Implements IWFLModule
    Implements IWFLBlindExec
    Implements IWFLDocumentation

#Region "Initialize"
    Public Function GetDescription(ByVal itemId As Integer) As String Implements IWFLDocumentation.GetDescription
        ' Reads AlvitixAlias with "0" as the fallback, the same default that ExecItem treats as
        ' unconfigured, so an unconfigured step is described with "0" in the glossary text.
        Dim alvitixAlias As String = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(itemId).LeConfiguracao(Of String)("AlvitixAlias", "0").ToString()

        Return String.Format(MngGlossary.GetText("dochiscreate"), alvitixAlias)

    End Function

    Public Function GetExternalDependencies(ByVal itemId As Integer) As List(Of String) Implements IWFLDocumentation.GetExternalDependencies
        Dim dependencies As New List(Of String)
        Dim alvitixAlias As String = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(itemId).LeConfiguracao(Of String)("AlvitixAlias", "0").ToString()

        ' Lists the Alvitix alias as the single external dependency, formatted through the
        ' "dochis" glossary entry.
        dependencies.Add(String.Format(MngGlossary.GetText("dochis"), alvitixAlias))

        Return dependencies

    End Function

    Public Function GetComments(ByVal itemId As Integer) As String Implements IWFLDocumentation.GetComments
        Return String.Empty
    End Function

    Public Function GetInternalDependencies(ByVal itemId As Integer) As List(Of String) Implements IWFLDocumentation.GetInternalDependencies
        ' Returns Nothing rather than an empty list, so callers must handle Nothing.
        Return Nothing
    End Function

    Public Function DeleteItem(ByVal AtividadeId As Integer) As Boolean Implements IWFLModule.DeleteItem
        ' Reports success without removing anything.
        Return True

    End Function

    ''' <summary>
    ''' Nothing is persisted here; ExecItem reads AlvitixAlias, RecordModification and XlsTemplate
    ''' from the activity through LeConfiguracao.
    ''' </summary>
    Public Sub GravaConfig(importIdentifier As String, ByVal processoId As Integer, ByVal atividadeId As Integer, ByVal configuracao As String, updateValue As Boolean) Implements IWFLModule.GravaConfig

    End Sub

    Public Sub Initialize(ByVal Item As Execucao.ItemParametro, ByVal ParamId As Integer) Implements IWFLModule.Initialize

    End Sub

    Public ReadOnly Property IsInteractive As Boolean Implements IWFLModule.IsInteractive
        Get
            ' Declares the step non-interactive; all of its work happens in ExecMethod.
            Return False
        End Get

    End Property

    Public ReadOnly Property ModuleGuid As String Implements IWFLModule.ModuleGuid
        Get
            Return "09D0F038-CD61-4594-AF2F-28F9CE830CE8"
        End Get

    End Property

    Public Function RecuperaConfig(ByVal atividadeId As Integer) As String Implements IWFLModule.RecuperaConfig
        Return String.Empty

    End Function

    Public Function RelatedItems(ByVal AtividadeId As Integer) As IEnumerable(Of RelatedItemsInfo) Implements IWFLModule.RelatedItems
        Return Nothing

    End Function

    Public Event ReturnItem As IWFLModule.ReturnItemEventHandler Implements IWFLModule.ReturnItem

#End Region

#Region "Blind Execute"
    Public Function BlindExecute(ByVal AtividadeId As Integer) As Boolean Implements IWFLBlindExec.BlindExecute
        ' Returns True without doing any work; the comparison runs only in ExecMethod.
        Return True
    End Function
#End Region

#Region "ExecMethod"
    Public Function ExecMethod(ByRef ExecParams As Execucao.ExecParametros) As Constantes.RetornoAtividade Implements IWFLBlindExec.ExecMethod
        ' ExecItem's Boolean result is discarded, so the step always reports Redirect, and
        ' failures are visible only through GravaLog.
        ExecItem(ExecParams)
        Return Constantes.RetornoAtividade.Redirect
    End Function

    Private Function ExecItem(ByRef ExecParams As Execucao.ExecParametros) As Boolean
        Try
            Dim alvitixAlias As String
            Dim itemId As Integer = ExecParams.ItemInfo.ItemProcesso.Item.Id
            Dim processoId As Integer = ExecParams.ItemInfo.ItemProcesso.ProcessoId
            Dim atividadeId As Integer = ExecParams.ItemInfo.AtividadeId

            Dim atividade As Atividade = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(atividadeId)

            ' Stops with a log entry when the activity lookup yields Nothing or an Id below 1.
            If atividade Is Nothing OrElse atividade.Id < 1 Then
                GravaLog(String.Format("Atividade [{0}] não encontrada", atividadeId))
                Return False
            End If

            ' "0" is the fallback when AlvitixAlias is not set, and GetDescription uses the same
            ' fallback, so "0" means the step is not configured.
            alvitixAlias = atividade.LeConfiguracao(Of String)("AlvitixAlias", "0").ToString()

            If alvitixAlias.Equals("0") Then
                GravaLog(String.Format("Atividade [{0}] não configurada ou configurada incorretamente", atividadeId))
                Return False
            End If

            Dim attDoc As New XmlDocument()
            ' FormatoAnexo must be well-formed XML; otherwise LoadXml throws, and the outer Catch
            ' logs the error and returns False.
            attDoc.LoadXml(atividade.FormatoAnexo)

            Dim fields() As String = New String() {}

            ' Field names come from the fields attribute at {AliasAnexo}/{AliasAnexo}_html. For
            ' example, AliasAnexo "hist" gives hist/hist_html/@fields, and a value of "nome,cpf"
            ' yields {"nome","cpf"}. Entries are not trimmed, and when the attribute is absent the
            ' array stays empty, so every Item is produced without fields.
            If attDoc.SelectSingleNode(String.Format("{0}/{0}_html/@fields", atividade.AliasAnexo)) IsNot Nothing Then
                fields = attDoc.SelectSingleNode(String.Format("{0}/{0}_html/@fields", atividade.AliasAnexo)).Value.ToString().Split(","c)
            End If

            Dim arrAttachs As IEnumerable(Of IWAnexo) = DrataVia.WFWorkflow.Services.ItemWorkflow.Anexo.List(itemId, processoId, False, True)

            ' With no attachments on the item there is nothing to compare, so the method returns
            ' True without creating an attachment.
            If arrAttachs Is Nothing OrElse Not arrAttachs.Any() Then
                Return True
            End If

            'Ordena!!
            arrAttachs = From l In arrAttachs Where l.AliasAtiv.ToUpperInvariant().Equals(alvitixAlias.ToUpperInvariant()) AndAlso Not String.IsNullOrWhiteSpace(l.Content) AndAlso l.TipoAnexo = Constantes.TipoAnexo.XmlPlusHtmlDocument Order By l.Inclusao Select l

            ' The query keeps attachments whose AliasAtiv matches the alias case-insensitively,
            ' whose content is not blank and whose type is XmlPlusHtmlDocument, ordered oldest
            ' first by Inclusao. With fewer than two, no change can exist, so the method returns
            ' True and creates nothing.
            If arrAttachs Is Nothing OrElse arrAttachs.Count < 2 Then
                Return True
            End If

            ' RecordModification defaults to "All", and any other value selects the
            ' previous-versus-latest mode in CompareAttachs. The alias is uppercased here, so the
            ' XPaths in CompareAttachs look for an uppercase root element in each attachment's
            ' content.
            Dim xmlHistory As String = CompareAttachs(atividade.AliasAnexo, fields, arrAttachs.ToList(), alvitixAlias.ToUpperInvariant(), atividade.LeConfiguracao(Of String)("RecordModification", "All"))

            'Vamos gerar o HTML aqui e não em component time pois o componente não suporta as novas funcionalidades do HTML5
            Dim xsltPath As String = atividade.LeConfiguracao(Of String)("XlsTemplate", "WFXslDefault.xsl")
            ' XlsTemplate is a file name under /WFResources/Templates/FormsWeb/xsl, defaulting to
            ' WFXslDefault.xsl. It is mapped to a physical path through the current HttpContext,
            ' so this code needs a running web request.
            xsltPath = System.Web.HttpContext.Current.Server.MapPath(Path.Combine("/WFResources/Templates/FormsWeb/xsl", xsltPath))

            Dim xslt As New XslCompiledTransform()
            xslt.Load(xsltPath)

            ' The temporary output is written to the item's folder as {current user
            ' Id}_AlvitixHistory.html.
            Dim fileName As String = Path.Combine(DrataVia.WFWorkflow.Services.ItemWorkflow.GetItemPath(itemId, True), String.Format("{0}_AlvitixHistory.html", Settings.CurrentUser.Id))

            Dim stringReader As StringReader = Nothing
            Dim reader As XmlReader = Nothing
            ' The Using block closes the writer before File.Exists reads the file back, and
            ' Finally closes the readers even when Transform throws. If CompareAttachs returned
            ' Nothing, the StringReader constructor throws and the outer Catch logs the error.
            Try
                Using writer As New XmlTextWriter(fileName, Encoding.UTF8)
                    stringReader = New StringReader(xmlHistory)
                    reader = XmlReader.Create(stringReader)
                    xslt.Transform(reader, Nothing, writer)
                End Using
            Finally
                If reader IsNot Nothing Then
                    reader.Close()
                End If
                If stringReader IsNot Nothing Then
                    stringReader.Close()
                    stringReader.Dispose()
                End If
            End Try

            ' Reads the HTML back and deletes the temporary file. If the file is missing,
            ' xmlHistory still holds the raw comparison XML, and that is what gets wrapped below.
            If File.Exists(fileName) Then
                xmlHistory = File.ReadAllText(fileName)
                File.Delete(fileName)
            End If

            'Adiciona o HTML no xml a ser salvo como anexo
            xmlHistory = String.Format("<{0}><historyHtml><![CDATA[{1}]]></historyHtml></{0}>", atividade.AliasAnexo, xmlHistory)

            ' The new attachment is stored under the activity's own AliasAnexo rather than
            ' AlvitixAlias, so later runs select it only when the two aliases are equal. Its
            ' content is <AliasAnexo><historyHtml> with the HTML inside CDATA.
            Dim anex As New AnexoItem
            With anex
                .AliasAtiv = atividade.AliasAnexo
                .AtividadeId = atividadeId
                .Ativo = True
                .Content = xmlHistory
                .Descricao = String.Format("Anexo gerado a partir da comparação de dados entre os dois últimos anexos de [{0}]", alvitixAlias)
                .Inclusao = DateTime.Now
                .Item = ExecParams.ItemInfo.ItemProcesso.Item
                .ListaAcesso = String.Empty
                .Modulo = "AlvitixComparator"
                .Nome = .AliasAtiv
                .NomeArquivo = String.Empty
                .ProcessoId = processoId
                .TipoAnexo = Constantes.TipoAnexo.XmlPlusHtmlDocument
                .UserId = Settings.CurrentUser.Id
                .SubProcessId = DrataVia.WFWorkflow.Services.ItemProcesso.SubProcess.GetSubProcessId(ExecParams.ItemInfo)
            End With

            DrataVia.WFWorkflow.Services.ItemWorkflow.Anexo.Create(anex)

            Return True
        Catch ex As Exception
            GravaLog(ex.ToString())
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Expects attachs ordered oldest first. compareAll holds the RecordModification value, and
    ''' only the exact string "All" selects the per-attachment mode. Returns XML text, or Nothing
    ''' when any step throws, for example when a field name is not a valid XML element name or an
    ''' attachment has no Inclusao.
    ''' </summary>
    Private Function CompareAttachs(activityAlias As String, fields() As String, attachs As List(Of IWAnexo), alvitixAlias As String, compareAll As String) As String
        Try
            ' The declaration is always emitted, so an empty or Nothing list yields only the
            ' declaration line.
            Dim xml As String = "<?xml version=""1.0"" encoding=""ISO-8859-1""?>" & Environment.NewLine

            If attachs IsNot Nothing AndAlso attachs.Any() Then

                'Se ja teve alterações, monta o xml de resultados final.
                If compareAll.Equals("All") Then

                    'Monta o item
                    xml &= String.Format("<{0}>", activityAlias)

                    ' In "All" mode there is one <Item> per attachment, appended in order under
                    ' the activityAlias root. Example: fields nome and cpf over three attachments
                    ' with nome A, A, B and cpf 1, 1, 1. Item 1 holds both fields at Index 1, Item
                    ' 2 is empty, and Item 3 holds only nome with Valor B at Index 3.
                    For atc As Integer = 0 To attachs.Count - 1
                        Dim itemXml As New XElement(activityAlias, New XElement("Item"))
                        ' The user found by Id supplies NomeUsuario for every element written for
                        ' this attachment.
                        Dim user As User = UserManager.FindUser("Id", CStr(attachs(atc).UserId))
                        ' Inclusao.Value throws when the attachment has no inclusion date, which
                        ' ends the comparison with Nothing.
                        Dim modificationDate As DateTime = attachs(atc).Inclusao.Value

                        Dim otherAttach As New XmlDocument
                        otherAttach.LoadXml(attachs(atc).Content)

                        Dim otherAttachLast As New XmlDocument
                        ' From the second attachment on, the previous attachment is loaded for
                        ' comparison; for the first one otherAttachLast stays empty and unused.
                        If atc > 0 Then
                            otherAttachLast.LoadXml(attachs(atc - 1).Content)
                        End If

                        ' campos is reset for each attachment and only skips repeated names in the
                        ' fields list, so each field appears at most once per Item.
                        Dim campos As New List(Of String)

                        For Each f As String In fields
                            If atc = 0 Then
                                Dim c As String = f
                                If Not campos.Contains(c) Then
                                    Dim fieldXpath As String = String.Format("{0}/Item/{1}", alvitixAlias, c)
                                    ' A missing node counts as an empty string.
                                    Dim valor As String = If(otherAttach.SelectSingleNode(fieldXpath) Is Nothing, String.Empty, otherAttach.SelectSingleNode(fieldXpath).InnerText)

                                    ' Index is the 1-based position of the attachment in date
                                    ' order, and DataModificacao uses the round-trip "o" format.
                                    itemXml.Element("Item").Add(New XElement(c, New XAttribute("Index", (atc + 1).ToString()), New XAttribute("Valor", valor), New XAttribute("IdUsuario", attachs(atc).UserId), New XAttribute("NomeUsuario", user.FullName), New XAttribute("DataModificacao", modificationDate.ToString("o")), String.Empty))

                                    campos.Add(c)
                                End If
                            Else
                                If Not campos.Contains(f) Then
                                    Dim fieldXpath As String = String.Format("{0}/Item/{1}", alvitixAlias, f)
                                    Dim fieldOldValue As String = String.Empty
                                    Dim fieldNewValue As String = String.Empty

                                    ' Missing nodes on either side read as empty, so a field that
                                    ' is absent in one version and empty in the next does not
                                    ' count as a change.
                                    If otherAttachLast.SelectSingleNode(fieldXpath) IsNot Nothing Then
                                        fieldOldValue = otherAttachLast.SelectSingleNode(fieldXpath).InnerText
                                    End If

                                    If otherAttach.SelectSingleNode(fieldXpath) IsNot Nothing Then
                                        fieldNewValue = otherAttach.SelectSingleNode(fieldXpath).InnerText
                                    End If

                                    ' Only changed values are written, carrying the newer value
                                    ' and the author and date of the newer attachment.
                                    If Not fieldOldValue.Equals(fieldNewValue) Then
                                        itemXml.Element("Item").Add(New XElement(f, New XAttribute("Index", (atc + 1).ToString()), New XAttribute("Valor", fieldNewValue), New XAttribute("IdUsuario", attachs(atc).UserId), New XAttribute("NomeUsuario", user.FullName), New XAttribute("DataModificacao", modificationDate.ToString("o")), String.Empty))
                                    End If

                                    campos.Add(f)
                                End If
                            End If

                        Next

                        ' Only the Item child is serialized, so each fragment lands directly under
                        ' the root opened by hand above.
                        xml &= itemXml.Element("Item").ToString()
                    Next

                    'Fecha o item
                    xml &= String.Format("</{0}>", activityAlias)

                Else

                    'Caso seja selecionado a opção para comparar apenas o anexo mais original com o mais recente
                    Dim attachHist As New XElement(activityAlias, New XElement("Item"))
                    ' In this mode, attachHist keeps for each field the value in force before its
                    ' latest change, and atcReturn keeps the latest value. Both end up as two
                    ' Items under one root.
                    Dim atcReturn As New XElement(activityAlias, New XElement("Item"))

                    For atc As Integer = 0 To attachs.Count - 1

                        Dim user As User = UserManager.FindUser("Id", CStr(attachs(atc).UserId))
                        Dim modificationDate As DateTime = attachs(atc).Inclusao.Value

                        Dim otherAttach As New XmlDocument
                        otherAttach.LoadXml(attachs(atc).Content)

                        Dim campos As New List(Of String)

                        For Each f As String In fields
                            ' Primeiro anexo, todos os campos são diferentes da anterior (vazio) e deverão ser adicionados para apresentação
                            If atc = 0 Then
                                Dim c As String = f
                                If Not campos.Contains(c) Then
                                    Dim fieldXpath As String = String.Format("{0}/Item/{1}", alvitixAlias, c)
                                    Dim valor As String = If(otherAttach.SelectSingleNode(fieldXpath) Is Nothing, String.Empty, otherAttach.SelectSingleNode(fieldXpath).InnerText)

                                    attachHist.Element("Item").Add(New XElement(c, New XAttribute("Index", (atc + 1).ToString()), New XAttribute("Valor", valor), New XAttribute("IdUsuario", attachs(atc).UserId), New XAttribute("NomeUsuario", user.FullName), New XAttribute("DataModificacao", modificationDate.ToString("o")), String.Empty))

                                    campos.Add(c)
                                End If
                            Else
                                ' Each value is compared with atcReturn's current one. Every field
                                ' exists there, because the first attachment added them all and
                                ' atcReturn was copied from attachHist.
                                If Not campos.Contains(f) Then
                                    Dim fieldXpath As String = String.Format("{0}/Item/{1}", alvitixAlias, f)
                                    Dim fieldNewValue As String = String.Empty

                                    If otherAttach.SelectSingleNode(fieldXpath) IsNot Nothing Then
                                        fieldNewValue = otherAttach.SelectSingleNode(fieldXpath).InnerText
                                    End If

                                    ' Se o valor do item de retorno for diferente, o valor anterior vai para o histórico
                                    ' e o item de retorno é atualizado com o valor visto como "último valor atual"
                                    If Not atcReturn.Element("Item").Element(f).Attribute("Valor").Value.Equals(fieldNewValue) Then
                                        ' The old current attributes are read from a serialized
                                        ' copy before atcReturn is overwritten, then moved into
                                        ' attachHist. Example: nome goes A, B, C. At atc 1,
                                        ' attachHist gets A at Index 1 and atcReturn gets B at
                                        ' Index 2. At atc 2, attachHist gets B at Index 2 and
                                        ' atcReturn gets C at Index 3.
                                        Dim xmlReturn As New XmlDocument
                                        xmlReturn.LoadXml(atcReturn.ToString())
                                        Dim tmpIndex As String = xmlReturn.SelectSingleNode(String.Format("{0}/Item/{1}/@Index", activityAlias, f)).Value.ToString()
                                        Dim tmpValor As String = xmlReturn.SelectSingleNode(String.Format("{0}/Item/{1}/@Valor", activityAlias, f)).Value
                                        Dim tmpIdUser As String = xmlReturn.SelectSingleNode(String.Format("{0}/Item/{1}/@IdUsuario", activityAlias, f)).Value
                                        Dim tmpNameUser As String = xmlReturn.SelectSingleNode(String.Format("{0}/Item/{1}/@NomeUsuario", activityAlias, f)).Value
                                        Dim tmpDate As String = xmlReturn.SelectSingleNode(String.Format("{0}/Item/{1}/@DataModificacao", activityAlias, f)).Value

                                        attachHist.Element("Item").Element(f).Attribute("Index").Value = tmpIndex
                                        attachHist.Element("Item").Element(f).Attribute("Valor").Value = tmpValor
                                        attachHist.Element("Item").Element(f).Attribute("IdUsuario").Value = tmpIdUser
                                        attachHist.Element("Item").Element(f).Attribute("NomeUsuario").Value = tmpNameUser
                                        attachHist.Element("Item").Element(f).Attribute("DataModificacao").Value = tmpDate

                                        atcReturn.Element("Item").Element(f).Attribute("Index").Value = (atc + 1).ToString()
                                        atcReturn.Element("Item").Element(f).Attribute("Valor").Value = fieldNewValue
                                        atcReturn.Element("Item").Element(f).Attribute("IdUsuario").Value = CStr(attachs(atc).UserId)
                                        atcReturn.Element("Item").Element(f).Attribute("NomeUsuario").Value = user.FullName
                                        atcReturn.Element("Item").Element(f).Attribute("DataModificacao").Value = modificationDate.ToString("o")

                                    End If

                                    campos.Add(f)
                                End If
                            End If

                        Next

                        ' After the first attachment, atcReturn becomes a deep copy of attachHist,
                        ' so both start with identical values and later edits to one leave the
                        ' other unchanged. Before this point atcReturn is never read.
                        If atc = 0 Then
                            ' Dá um Inflate no item de retorno principal com o conteúdo do item de histórico
                            atcReturn = New XElement(attachHist)
                        End If

                    Next

                    ' Removes from atcReturn every field whose value equals the one in attachHist,
                    ' which happens only for fields that never changed. The loop indexes
                    ' attachHist, whose children stay fixed because removals touch only atcReturn.
                    Dim iLimit As Integer = attachHist.Element("Item").Elements().Count() - 1

                    For ihist As Integer = 0 To iLimit
                        Dim elName As XName = attachHist.Element("Item").Elements().ElementAt(ihist).Name
                        If attachHist.Element("Item").Element(elName).Attribute("Valor").Value = atcReturn.Element("Item").Element(elName).Attribute("Valor").Value Then

                            atcReturn.Element("Item").Element(elName).Remove()

                        End If
                    Next

                    ' The result is the activityAlias root holding the history Item with all
                    ' fields, followed by the current Item with only the changed fields.
                    attachHist.Add(atcReturn.Element("Item"))
                    xml &= attachHist.ToString()

                End If
            End If

            Return xml
        Catch ex As Exception
            GravaLog(ex.ToString())
            ' Nothing tells the caller that comparison failed; the exception text has already been
            ' logged.
            Return Nothing
        End Try
    End Function

#End Region

#Region "Private"
    ''' <summary>
    ''' Every message, including those from CompareAttachs, is raised as an Error event under the
    ''' fixed source name "AlvitixComparator.ExecItem()".
    ''' </summary>
    Private Sub GravaLog(ByVal msg As String)
        Dim modName As String = "AlvitixComparator.ExecItem()"
        Monitoring.Events.Raise(EventTypes.Error, modName, msg, CType(111000, EventCodes), Nothing)
    End Sub
#End Region

End Class
