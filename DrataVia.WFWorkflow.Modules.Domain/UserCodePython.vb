' Supports a workflow step that runs user-supplied Python through IronPython. The step's settings
' are stored as JSON on an activity record. ReadConfig and SaveConfig move those settings between
' the JSON, the activity's name and attachment definitions, and a linked node. PrepareParams
' expands configured parameter values against an execution context into a string dictionary, which
' Run passes to the script's run function. The script's text output is turned into XML in two
' ways: ProcessResult builds the data and ProcessSourcePath builds a matching field description.
' SaveAttachment stores XML data as an attachment on the process item.
Imports Newtonsoft.Json
Imports System.Text
Imports System.Xml.Linq
Imports DrataVia.AccessManagement
Imports DrataVia.WFWorkflow.Modules.Objects
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services

Public Module UserCodePython
    ''' <summary>
    ''' ReadConfig and SaveConfig both use this key, which lets the stored JSON be written and then
    ''' read back.
    ''' </summary>
    Private Const USERCODEKEY As String = "usercodepythonconfig"

    Public Const ModuleGuid As String = "9AED8EDD-742F-4058-ADF7-55EB68FA3905"

    ''' <summary>
    ''' Returns (True, text from the script's run function) or (False, exception message). Any
    ''' exception raised while building the engine, loading the file or calling run is caught here
    ''' instead of reaching the caller.
    ''' </summary>
    Private Function IronPythonRunner(ByVal fileSource As String, ByVal params As Dictionary(Of String, String)) As (Boolean, String)
        Dim result As (boolLogic As Boolean, stringLogic As String)
        Try

            ' For example, a setting of C:\py gives search paths C:\py\lib,
            ' C:\py\lib\site-packages and C:\py\source, and loads C:\py\source\<fileSource>. An
            ' unset setting gives an empty prefix.
            Dim pyPath As String = DrataVia.Library.Settings.GetSetting(Of String)("WFWorkflow.PythonPath", String.Empty)

            ' A new engine and scope are built on every call, so globals defined by one run are
            ' not visible to the next.
            Dim engine As Microsoft.Scripting.Hosting.ScriptEngine = IronPython.Hosting.Python.CreateEngine()
            Dim scope As Microsoft.Scripting.Hosting.ScriptScope = engine.CreateScope()

            Dim searchPaths As List(Of String) = New List(Of String) From {
                $"{pyPath}\lib",
                $"{pyPath}\lib\site-packages",
                $"{pyPath}\source"
            }
            ' Search paths are set before ExecuteFile so that imports inside the script resolve
            ' while the file is executing.
            engine.SetSearchPaths(searchPaths)

            engine.ExecuteFile($"{pyPath}\source\{fileSource}", scope) 'Compile and execute the script specified by the path

            ' The script must define a top-level callable named run that takes one argument. It is
            ' invoked late-bound with the .NET dictionary.
            Dim logicResult As Object = scope.GetVariable("run")(params) 'Execute the "run" function along with parameters
            result = (True, CType(logicResult, String))

        Catch ex As Exception
            result = (False, ex.Message)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Read UseCodePython Configuration
    ''' </summary>
    ''' <param name="atividadeId"></param>
    ''' <returns></returns>
    Friend Function ReadConfig(ByVal atividadeId As Integer) As UserCodePythonConfig
        ' Returns Nothing only when the activity is not found. Otherwise it returns a config,
        ' either deserialized from the stored JSON or a new one when nothing is stored.
        Dim result As UserCodePythonConfig = Nothing
        Dim atividade As Atividade = Services.Processo.Configuration.Atividade.GetInfo(atividadeId)
        If atividade IsNot Nothing Then
            Dim jsonData As String = atividade.LeConfiguracao(Of String)(USERCODEKEY, String.Empty)
            If Not String.IsNullOrWhiteSpace(jsonData) Then
                result = JsonConvert.DeserializeObject(Of UserCodePythonConfig)(jsonData)
                ' The node's description is used only when the node points back at this activity.
                ' This step runs only for stored JSON, not for a new blank config.
                Dim node As Node = Services.Processo.Configuration.Node.GetInfo(atividade.PartId)
                If node IsNot Nothing AndAlso atividade.Id = node.ActivityId Then
                    result.Description = node.Description
                End If
            Else
                result = New UserCodePythonConfig()
            End If
            ' Id and Name always come from the activity, overriding the JSON. For example, a blank
            ' Nome gives the name "Code".
            result.Id = atividadeId
            result.Name = If(String.IsNullOrWhiteSpace(atividade.Nome), "Code", atividade.Nome)
            ' When the activity has no attachments, Attachments keeps whatever the JSON or the new
            ' config already held.
            If atividade.Anexos IsNot Nothing AndAlso atividade.Anexos.Count > 0 Then
                result.Attachments =
                    atividade.Anexos.Select(Function(a) New UserCodePythonConfig.AttachmentDefinition With
                                                    {.Name = a.Nome, .Alias = a.AliasAnexo, .Format = a.FormatoAnexo}).ToList()
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Save UseCodePython Configuration
    ''' </summary>
    ''' <param name="config"></param>
    Friend Sub SaveConfig(ByVal config As UserCodePythonConfig)
        ' Does nothing for a null config, an Id of zero or less, or an activity that cannot be
        ' found.
        If config IsNot Nothing AndAlso config.Id > 0 Then
            Dim atividade As Atividade = Services.Processo.Configuration.Atividade.GetInfo(config.Id)
            If atividade IsNot Nothing Then
                atividade.Nome = config.Name
                Dim attachs As List(Of AtividadeAnexo) = Nothing
                ' A null Attachments makes the condition Nothing, which If treats as False, so
                ' attachs stays Nothing.
                If config?.Attachments?.Any() Then
                    ' Every attachment definition is saved with the structured-XML attachment
                    ' type, whatever format it declares.
                    attachs =
                        config?.Attachments?.
                        Select(Function(a) New AtividadeAnexo With
                                                    {.Atividade = atividade, .Nome = a.Name, .AliasAnexo = a.Alias, .FormatoAnexo = a.Format, .TipoAnexo = Constantes.TipoAnexo.XMLEstruturado}).ToList()
                End If

                ' The activity's attachment list is replaced by the one built from the config, or
                ' by Nothing when the config has none.
                atividade.Anexos = attachs

                ' The whole config is serialized, including Id, Name and Attachments. ReadConfig
                ' overwrites those values from the activity when it reads them back.
                Dim jsonData As String = JsonConvert.SerializeObject(config)
                atividade.GravaConfiguracao(USERCODEKEY, jsonData)
                Services.Processo.Configuration.Atividade.Update(atividade)

                ' Verifica existencia do NODE associado para ser atualizado
                Dim node As Node = Services.Processo.Configuration.Node.GetInfo(atividade.PartId)
                ' The node is updated only when it links back to this activity. A blank name
                ' titles it "CodePython", a null Description keeps the node's current text, and
                ' IsConfigured follows IsTested.
                If node IsNot Nothing AndAlso atividade.Id = node.ActivityId Then
                    node.Title = If(String.IsNullOrWhiteSpace(atividade.Nome), "CodePython", atividade.Nome)
                    node.Description = If(config.Description, node.Description)
                    node.IsConfigured = config.IsTested
                    Services.Processo.Configuration.Node.Update(node)
                End If
            End If
        End If
    End Sub

    Friend Function Run(ByVal sourcePath As String, ByVal params As Dictionary(Of String, String)) As (Boolean, String)
        ' A null argument is replaced by an empty dictionary, so run always receives a dictionary.
        If params Is Nothing Then
            params = New Dictionary(Of String, String)
        End If
        Return IronPythonRunner(sourcePath, params)
    End Function

    ''' <summary>
    ''' Prepare the parameters to be send for the code execution,
    ''' based on the item parameter context
    ''' </summary>
    ''' <param name="config"></param>
    ''' <param name="context"></param>
    ''' <returns></returns>
    Friend Function PrepareParams(ByVal config As UserCodePythonConfig, ByVal context As Execucao.ItemParametro) As Dictionary(Of String, String)
        If config Is Nothing Then
            Throw New ArgumentNullException(NameOf(config))
        End If

        If context Is Nothing Then
            Throw New ArgumentNullException(NameOf(context))
        End If

        config = config.Clone()

        Dim result As Dictionary(Of String, String) = New Dictionary(Of String, String)
        If config.Parameters IsNot Nothing AndAlso config.Parameters.Any() Then
            For Each param As UserCodeConfig.UserCodeParameter In config.Parameters
                ' Each value is resolved against the execution context. Dictionary.Add throws on a
                ' duplicate parameter name and on a null name.
                result.Add(param.Name, Tools.TrataCamposDinamicos(param.Value, context))
            Next
        End If
        Return result
    End Function


    ''' <summary>
    ''' Usado para anexar os dados no ItemProcesso pois quando executa a logic do
    ''' código do usuário é executado com "MoveAnexo" FALSE e ele ainda nÒo existe no banco de dados
    ''' </summary>
    ''' <param name="itemParametro"></param>
    ''' <param name="data"></param>
    ''' <param name="name"></param>
    ''' <param name="alias"></param>
    ''' <param name="description"></param>
    ''' <param name="access"></param>
    Public Sub SaveAttachment(ByVal itemParametro As Execucao.ItemParametro, ByVal data As XNode, ByVal name As String, ByVal [alias] As String, Optional ByVal description As String = Nothing, Optional ByVal access As String = Nothing)

        ' Name and alias are both required, and whitespace-only values are rejected as well.
        If String.IsNullOrWhiteSpace(name) Then
            Throw New ArgumentException("Null or Empty attachment name is not allowed.", NameOf(name))
        End If

        If String.IsNullOrWhiteSpace([alias]) Then
            Throw New ArgumentException("Null or Empty attachment alias is not allowed.", NameOf([alias]))
        End If

        ' The user id falls back to 0 when there is no current user.
        Dim userId As Integer = 0
        If AdvancedManagement.UserInfoManager.CurrentUser IsNot Nothing Then
            userId = AdvancedManagement.UserInfoManager.CurrentUser.Id
        End If

        Dim itemContent As String = Nothing
        ' For example, <R><a>1</a></R> is written unindented and prefixed with an XML declaration.
        ' Null data leaves Content empty.
        If data IsNot Nothing Then
            itemContent = data.ToString(SaveOptions.DisableFormatting)
            itemContent = $"<?xml version=""1.0"" encoding=""ISO-8859-1""?>{itemContent}"
        End If

        ' The attachment is tied to the activity, item, process, subprocess and step taken from
        ' itemParametro, so itemParametro and its ItemProcesso must not be null.
        Dim manager As AnexoItem = New AnexoItem With {
                    .AliasAtiv = [alias],
                    .AtividadeId = itemParametro.AtividadeId,
                    .Ativo = True,
                    .Content = If(itemContent, String.Empty),
                    .Descricao = If(description, String.Empty).Trim(),
                    .Inclusao = Now,
                    .Item = itemParametro.ItemProcesso.Item,
                    .ListaAcesso = If(access, String.Empty),
                    .Modulo = "UserCodePython",
                    .Nome = name,
                    .NomeArquivo = String.Empty,
                    .ProcessoId = itemParametro.ItemProcesso.ProcessoId,
                    .TipoAnexo = Constantes.TipoAnexo.XMLEstruturado,
                    .UserId = userId,
                    .SubProcessId = Services.ItemProcesso.SubProcess.GetSubProcessId(itemParametro),
                    .EtapaId = itemParametro.StepId}

        Services.ItemWorkflow.Anexo.Create(manager)

    End Sub

    Friend Function ProcessSourcePath(ByVal [alias] As String, ByVal content As String, ByVal resultType As UserCodePythonConfig.UserCodePythonResultMode) As String
        Dim result As StringBuilder = New StringBuilder()

        result.Append($"<{[alias]}>")

        If resultType = UserCodePythonConfig.UserCodePythonResultMode.SingleValue OrElse resultType = UserCodePythonConfig.UserCodePythonResultMode.MultiValues Then
            ' Both value modes describe a single Value field, and content is not read.
            result.Append($"<Value type=""A"" pkey=""0"" sourcepath=""{[alias]}/Item/@Value""/>")
        ElseIf resultType = UserCodePythonConfig.UserCodePythonResultMode.SingleXML Then
            Dim singleXml As XElement = XElement.Parse(content)
            For Each child As XElement In singleXml.Elements()
                result.Append($"<{child.Name} type=""A"" pkey=""0"" sourcepath=""{[alias]}/{singleXml.Name}/@{child.Name}""/>")
            Next
        ElseIf resultType = UserCodePythonConfig.UserCodePythonResultMode.MultiXML Then
            ' In multi-item XML, the fields are taken from the first child element only.
            Dim firstXmlItem As XElement = XElement.Parse(content).Elements().FirstOrDefault()
            For Each child As XElement In firstXmlItem.Elements()
                result.Append($"<{child.Name} type=""A"" pkey=""0"" sourcepath=""{[alias]}/{firstXmlItem.Name}/@{child.Name}""/>")
            Next
        ElseIf resultType = UserCodePythonConfig.UserCodePythonResultMode.SingleJSON Then
            Dim singleJson As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(content)
            For Each element As KeyValuePair(Of String, Object) In singleJson
                result.Append($"<{element.Key} type=""A"" pkey=""0"" sourcepath=""{[alias]}/Item/@{element.Key}""/>")
            Next
        ElseIf resultType = UserCodePythonConfig.UserCodePythonResultMode.MultiJSON Then
            ' In a JSON array, the fields are taken from the first object only.
            Dim firstJsonItem As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of List(Of Dictionary(Of String, Object)))(content).FirstOrDefault()
            For Each element As KeyValuePair(Of String, Object) In firstJsonItem
                result.Append($"<{element.Key} type=""A"" pkey=""0"" sourcepath=""{[alias]}/Item/@{element.Key}""/>")
            Next
        End If

        result.Append($"</{[alias]}>")

        Return result.ToString()
    End Function

    ''' <summary>
    ''' Builds the data XML that the field description above points into, wrapped in the alias
    ''' element. For example, alias Out with MultiValues "a,b" gives
    ''' &lt;Out&gt;&lt;Item&gt;&lt;Value&gt;a&lt;/Value&gt;&lt;/Item&gt;&lt;Item&gt;&lt;Value&gt;b&lt;/Value&gt;&lt;/Item&gt;&lt;/Out&gt;.
    ''' </summary>
    Friend Function ProcessResult(ByVal [alias] As String, ByVal content As String, ByVal resultType As UserCodePythonConfig.UserCodePythonResultMode) As String
        Dim result As StringBuilder = New StringBuilder()

        result.Append($"<{[alias]}>")

        If resultType = UserCodePythonConfig.UserCodePythonResultMode.SingleValue Then
            result.Append("<Item>")
            result.Append("<Value>")
            result.Append(content)
            result.Append("</Value>")
            result.Append("</Item>")
        ElseIf resultType = UserCodePythonConfig.UserCodePythonResultMode.MultiValues Then
            ' The split does not trim, so "a, b" yields " b". Empty content yields one item with
            ' an empty Value.
            Dim multiValues() As String = content.Split(","c)
            For i As Integer = 0 To multiValues.Length - 1
                Dim multiValue As String = multiValues(i)
                result.Append("<Item>")
                result.Append("<Value>")
                result.Append(multiValue)
                result.Append("</Value>")
                result.Append("</Item>")
            Next
        ElseIf resultType = UserCodePythonConfig.UserCodePythonResultMode.SingleXML Then
            result.Append(content)
        ElseIf resultType = UserCodePythonConfig.UserCodePythonResultMode.MultiXML Then
            ' The parsed root element is dropped, and each of its children is copied unindented
            ' under the alias element.
            Dim multiXmlItem As XElement = XElement.Parse(content)
            For Each item As XElement In multiXmlItem.Elements()
                result.Append(item.ToString(SaveOptions.DisableFormatting))
            Next
        ElseIf resultType = UserCodePythonConfig.UserCodePythonResultMode.SingleJSON Then
            Dim singleJson As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(content)
            result.Append(ProcessResultJson(singleJson))
        ElseIf resultType = UserCodePythonConfig.UserCodePythonResultMode.MultiJSON Then
            ' Each object in the array becomes its own Item element.
            Dim multiJsonItem As List(Of Dictionary(Of String, Object)) = JsonConvert.DeserializeObject(Of List(Of Dictionary(Of String, Object)))(content)
            For Each item As Dictionary(Of String, Object) In multiJsonItem
                result.Append(ProcessResultJson(item))
            Next
        End If

        result.Append($"</{[alias]}>")

        Return result.ToString()
    End Function

    ''' <summary>
    ''' Wraps one JSON object as an Item element. Keys are reduced to letters, digits and
    ''' underscores, and values are escaped. For example, {"Order Id":"A&amp;B"} gives
    ''' &lt;Item&gt;&lt;OrderId&gt;A&amp;amp;B&lt;/OrderId&gt;&lt;/Item&gt;, and a null value gives
    ''' an empty element.
    ''' </summary>
    Private Function ProcessResultJson(ByVal dictionary As Dictionary(Of String, Object)) As String
        Dim result As StringBuilder = New StringBuilder()
        result.Append("<Item>")
        For Each element As KeyValuePair(Of String, Object) In dictionary
            result.Append($"<{RemoveSpecialCaracters(element.Key)}>{System.Security.SecurityElement.Escape(element.Value?.ToString())}</{RemoveSpecialCaracters(element.Key)}>")
        Next
        result.Append("</Item>")
        Return result.ToString()
    End Function

    ''' <summary>
    ''' Keeps only letters, digits and underscores. For example, "Order Id_2!" becomes "OrderId_2".
    ''' </summary>
    Public Function RemoveSpecialCaracters(text As String) As String
        ' Char.IsLetterOrDigit accepts Unicode letters and digits too, not only ASCII ones.
        Return New String(text.Where(Function(x) Char.IsLetterOrDigit(x) OrElse x = "_"c).ToArray())
    End Function
End Module
