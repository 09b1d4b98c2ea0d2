' Regenerates the web forms that carry a publication date, as a portal setup action. ExecuteSetup
' takes a user id from execParam, lists the forms and keeps those with DataPublicacao set. It runs
' GerarForm on each and collects one ExecResult per form, so one form's failure is logged without
' stopping the rest. GerarForm skips forms with no generated .ascx, then prunes the XML definition
' against the HTML layout and validates its fields. It next deletes the old generated files and
' runs code generation, appends an audit line to GenData.alvitix, and stamps the form's publish
' date and publisher. The migration hooks do nothing and return Nothing.
Imports System.Web
Imports System.Xml
Imports System.Linq
Imports DrataVia.Monitoring
Imports DrataVia.SelbeRa.Engine
Imports DrataVia.SelbeRa.Toolbox
Imports DrataVia.SelbeRa.Structs.ValueObjects
Imports DrataVia.SelbeRa.Management.Ferramentas
Imports DrataVia.SelbeRa.Management
Imports DrataVia.ValdaRex.PortalCore.PortalConfigProvider
Imports DrataVia.ValdaRex.PortalCore
Imports DrataVia.AccessManagement

Public Class RepublishPagesProvider
    Inherits ValdaRex.PortalCore.PortalConfigProvider

    Public Overrides ReadOnly Property ControlIdentifier As String
        Get
            Return "C6E1729E-FFAF-4833-8A97-31ECB6670DEF"
        End Get
    End Property
    Public Overrides ReadOnly Property SetupButtonText As String
        Get
            Return "Republicar Formulários Web"
        End Get
    End Property
    Public Overrides ReadOnly Property ControlPriority As Integer
        Get
            Return 5
        End Get
    End Property
    Public Overrides ReadOnly Property Enabled As Boolean
        Get
            ' The setup is hidden while the Lorvavex forms setting is on.
            Return Not Library.Settings.GetSetting(Of Boolean)("Lorvavex.Forms.UseLorvavexForms", False)
        End Get
    End Property

    ''' <summary>
    ''' Callers receive Nothing, not an empty list.
    ''' </summary>
    Public Overrides Function PrepareMigration(execParam As String) As List(Of String)
        Return Nothing
    End Function

    Public Overrides Function ExecuteMigration(execParam As String) As List(Of ExecResult)
        Return Nothing
    End Function

    Public Overrides Function ExecuteSetup(execParam As String) As List(Of ExecResult)
        Dim Result As New List(Of ExecResult)

        Try
            ' The user id defaults to 1 unless execParam is numeric, in which case the string is
            ' converted implicitly to Integer.
            Dim userId = 1
            If (IsNumeric(execParam)) Then
                userId = execParam
            End If

            AccessManagement.UserManager.GetUser(CStr(userId), False)

            Dim res = Management.ORMForm.List
            If res Is Nothing OrElse res.Count = 0 Then
                Result.Add(New ExecResult() With {.ExecMessage = "Nenhum formulário encontrado para republicação!", .IsError = True})
                Return Result
            End If

            ' Forms with no publication date are never regenerated; if only these exist, the same
            ' error message as for an empty list is returned.
            Dim listRes = (From f In res Where f.DataPublicacao.HasValue Select f)
            If listRes Is Nothing OrElse listRes.Count = 0 Then
                Result.Add(New ExecResult() With {.ExecMessage = "Nenhum formulário encontrado para republicação!", .IsError = True})
                Return Result
            End If

            ' Each form is wrapped separately: a failure adds an error result and an Erroprevisto
            ' event, and the loop continues with the next form.
            For Each tForm As Formulario In listRes
                Try
                    ' GerarForm returns quietly for forms without a generated .ascx, so those
                    ' forms are still reported as republished successfully.
                    GerarForm(tForm, userId)
                    Result.Add(New ExecResult() With {.ExecMessage = String.Format("Formulário {0} / {1} republicado com sucesso!", tForm.Titulo, tForm.Apelido), .IsError = False})
                Catch ex As Exception
                    Result.Add(New ExecResult() With {.ExecMessage = String.Format("Erro na republicação do formulário {0} / {1}!", tForm.Titulo, tForm.Apelido), .IsError = True})
                    Events.Raise(EventTypes.Erroprevisto, "Lorvavex Migration", ex.ToString)
                End Try
            Next

        Catch ex As Exception
            ' Reached only for failures outside the per-form handler, such as user lookup or
            ' listing. Results already collected are kept, and one generic error is added.
            Result.Add(New ExecResult() With {.ExecMessage = "Ocorreu um erro na tentativa de republicação de formulários !", .IsError = True})

            Events.Raise(EventTypes.Erroativacao, "Forms.Republish", ex.ToString)
        End Try
        Return Result
    End Function

    Private Sub GerarForm(formInfo As Formulario, userId As Integer)
        If Not IsFormPublished(formInfo) Then Exit Sub

        ' ValidateXML rewrites the XML file on disk, so it must run before ValidateForm, which
        ' reads the pruned definition.
        If Not ValidateXML(formInfo) Then Throw New Exception(String.Format("Arquivo de configuração com erros para o formulário {0}.", formInfo.Titulo))
        If Not ValidateForm(formInfo) Then Throw New Exception(String.Format("Configuração inválida para o formulário {0}.", formInfo.Titulo))

        ' Old generated files are removed before generation, so a failure after this point leaves
        ' the form without them.
        DeleteFormFiles(formInfo)

        Dim newDir As String = Ferramentas.Diretorios.GetPathName(formInfo.PortalId, formInfo.AreaId, formInfo.Id, userId, True)
        Dim codeGenerator As New CodeGeneration(formInfo.Id, newDir)
        ' Each generator returns error text or blank. The next step runs only after a blank
        ' result, and the first non-blank message is thrown as the exception.
        Dim result As String = codeGenerator.GenerateScript
        If String.IsNullOrWhiteSpace(result) Then result = codeGenerator.GenerateValueObjectFacade()
        If String.IsNullOrWhiteSpace(result) Then result = codeGenerator.GenerateASCX()
        If Not String.IsNullOrWhiteSpace(result) Then Throw New Exception(result)

        Dim sw As IO.StreamWriter = Nothing

        Try
            If Not IO.Directory.Exists(newDir) Then IO.Directory.CreateDirectory(newDir)

            Dim genFile As String = IO.Path.Combine(newDir, "GenData.alvitix")
            If Not IO.File.Exists(genFile) Then IO.File.WriteAllText(genFile, String.Empty)

            sw = IO.File.AppendText(genFile)
            ' The audit line holds the user id, a round-trip ("o") timestamp and the client IP
            ' from the current request, so it depends on HttpContext.Current.
            sw.WriteLine(String.Format("<!--(USID [{0}] - {1} - IP [{2}])-->", userId, Date.Now.ToString("o"), HttpContext.Current.Request.UserHostAddress))
            sw.Flush()
        Catch ex As Exception
            Exit Try
        Finally
            If sw IsNot Nothing Then
                sw.Close()
                sw.Dispose()
            End If
        End Try

        ' The date and publisher are stored only after generation succeeded without an error
        ' message.
        formInfo.DataPublicacao = Now
        formInfo.Publicador = userId
        ORMForm.Update(formInfo)

    End Sub

    Private Function IsFormPublished(formInfo As Formulario)
        ' The path is built with DataTools.CurrentUserId rather than the userId passed to
        ' GerarForm, then the alias and ".ascx" are appended.
        Return IO.File.Exists(Ferramentas.Diretorios.GetPathName(formInfo.PortalId, formInfo.AreaId, formInfo.Id, DataTools.CurrentUserId, True) & formInfo.Apelido & ".ascx")
    End Function

    Private Sub DeleteFormFiles(formInfo As Formulario)
        Dim formDir As String = Ferramentas.Diretorios.GetPathName(formInfo.PortalId, formInfo.AreaId, formInfo.Id, DataTools.CurrentUserId, True)
        ' The folder and alias are joined directly. For alias "Pedido", this removes Pedido.ascx,
        ' PedidoFacade.vb, PedidoProtoType.ascx, PedidoValueObject.vb and the folder's Script.sql.
        Dim formFile As String = formDir & formInfo.Apelido

        DeleteFileIfExists(formFile & ".ascx")
        DeleteFileIfExists(formFile & "Facade.vb")
        DeleteFileIfExists(formFile & "ProtoType.ascx")
        DeleteFileIfExists(formFile & "ValueObject.vb")
        DeleteFileIfExists(formDir & "Script.sql")
    End Sub

    Private Sub DeleteFileIfExists(filename As String)
        If IO.File.Exists(filename) Then
            IO.File.Delete(filename)
        End If
    End Sub

    ''' <summary>
    ''' Removes each child of the first Objetos element whose name does not appear anywhere in the
    ''' layout HTML, except Chave, and then saves the file. Any exception gives False.
    ''' </summary>
    Private Function ValidateXML(formInfo As Formulario) As Boolean
        Try
            Dim formXML As String = Ferramentas.Diretorios.GetPathName(formInfo.PortalId, formInfo.AreaId, formInfo.Id, DataTools.CurrentUserId, Ferramentas.Diretorios.TipoArquivo.XMLFORM)
            Dim layoutHTML As String = Ferramentas.Diretorios.GetPathName(formInfo.PortalId, formInfo.AreaId, formInfo.Id, DataTools.CurrentUserId, Ferramentas.Diretorios.TipoArquivo.HTML)
            Dim xDoc As New XmlDocument

            Dim strhtml As String = File.Read(layoutHTML, -1)
            xDoc.Load(formXML)

            ' The children are copied to a list first, so removing nodes does not disturb the
            ' loop.
            For Each xDomNodo As XmlNode In xDoc.GetElementsByTagName("Objetos").Item(0).ChildNodes.Cast(Of XmlNode)().ToList()
                ' InStr does a case-insensitive substring test, so a field "Nome" survives if the
                ' HTML contains only "NomeCompleto".
                If InStr(1, strhtml, xDomNodo.LocalName, CompareMethod.Text) = 0 Then
                    If xDomNodo.LocalName <> "Chave" Then
                        xDoc.GetElementsByTagName("Objetos").Item(0).RemoveChild(xDomNodo)
                    End If
                End If
            Next

            xDoc.Save(formXML)

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns False at the first field that breaks a rule, and True only when at least one field
    ''' other than Chave exists. A load failure is thrown and reaches the per-form handler in
    ''' ExecuteSetup.
    ''' </summary>
    Private Shared Function ValidateForm(formInfo As Formulario) As Boolean
        Dim xDoc As XmlDocument = New XmlDocument
        Dim visibleFieldCount As Integer = 0

        Dim formXml As String = Ferramentas.Diretorios.GetPathName(formInfo.PortalId, formInfo.AreaId, formInfo.Id, DataTools.CurrentUserId, Ferramentas.Diretorios.TipoArquivo.XMLFORM)
        xDoc.Load(formXml)

        For Each xFields As XmlNode In xDoc.GetElementsByTagName("Objetos").Item(0).ChildNodes
            'todo campo deve ter apelido
            If xFields("Apelido") Is Nothing OrElse String.IsNullOrWhiteSpace(xFields("Apelido").InnerText) Then Return False
            'todo campo deve ter um apelido unico
            If xDoc.SelectNodes("*/Objetos/*[Apelido='" & xFields("Apelido").InnerText & "']").Count > 1 Then Return False
            'todo textbox deve ter tamanho maximo informado
            If xFields("Tipo") IsNot Nothing AndAlso xFields("Tipo").InnerText = "TextBox" Then
                If xFields("MaxLenght") Is Nothing OrElse String.IsNullOrWhiteSpace(xFields("MaxLenght").InnerText) Then Return False
            End If
            'todo campo deve ter o tipo
            If xFields("TipoCampo") Is Nothing OrElse xFields("TipoCampo").InnerText = "" Then
                ' A field without TipoCampo passes only for FormChild, FormGrid, Label or DIV, and
                ' only DIV is compared case-insensitively.
                If xFields("Tipo").InnerText <> "FormChild" AndAlso xFields("Tipo").InnerText <> "FormGrid" AndAlso xFields("Tipo").InnerText <> "Label" AndAlso xFields("Tipo").InnerText.ToUpper <> "DIV" Then Return False
            End If

            ' Chave is not counted, so an Objetos holding only Chave fails validation.
            If xFields.Name <> "Chave" Then
                visibleFieldCount += 1
            End If
        Next

        If visibleFieldCount = 0 Then
            Return False
        Else
            Return True
        End If
    End Function

End Class
