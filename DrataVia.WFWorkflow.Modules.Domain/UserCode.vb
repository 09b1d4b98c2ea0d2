Imports System.CodeDom.Compiler
Imports System.Reflection
Imports System.Text
Imports System.Xml.Linq
Imports Newtonsoft.Json
Imports DrataVia.AccessManagement
Imports DrataVia.WFWorkflow.Modules.Objects
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.WFWorkflow.Objects.Execucao
Imports DrataVia.WFWorkflow.Services

''' <summary>
''' Custom code step: the user writes the body of one method (C# or VB.NET) that receives the
''' step context and the configured parameters. The method is wrapped in a class implementing
''' Abstractions.IUserCode, compiled, and run; its return is kept as an attachment under ResultAlias.
''' </summary>
Public Module UserCode
    Private Const USERCODEKEY As String = "usercodeconfig"
    Private Const USERCODEMARKER As String = "##USERCODE##"
    Private Const CLASSNAME As String = "UserCodeAction"
    Private Const CONTEXTTYPE As String = "DrataVia.WFWorkflow.Modules.Domain.UserCode.UserCodeExecutionContext"

    Public Const ModuleGuid As String = "9E900659-89D6-4134-9C0A-2DBB53166824"

    ' Compiled code by language and code hash, so a step runs without compiling again.
    Private ReadOnly CompiledCache As New System.Collections.Concurrent.ConcurrentDictionary(Of String, Assembly)

#Region "Classes"
    ''' <summary>
    ''' What the user code receives: the step's settings, the item it runs for (Nothing when it runs
    ''' for a test or later, as a due execution), its parameter values, and what it returns.
    ''' </summary>
    Public Class UserCodeExecutionContext
        Public ReadOnly Property Config As UserCodeConfig
        Public ReadOnly Property ExecParams As ExecParametros
        ''' <summary>The value returned by the user method (Nothing for ResultMode None).</summary>
        Public Property Result As Object
        ''' <summary>What the step returns to the engine; the user code may change it.</summary>
        Public Property [Return] As RetornoAtividade = RetornoAtividade.OK
        ''' <summary>The result as written to the attachment, once Complete has run.</summary>
        Public Property ResultXml As XElement

        Public Sub New(config As UserCodeConfig, execParams As ExecParametros)
            If config Is Nothing Then Throw New ArgumentNullException(NameOf(config))
            Me.Config = config
            Me.ExecParams = execParams
        End Sub

        Public ReadOnly Property ItemParams As ItemParametro
            Get
                Return ExecParams?.ItemInfo
            End Get
        End Property

        ''' <summary>
        ''' Value of the parameter at index, read from the item (Value) or, without an item, from
        ''' TestValue, and converted to the parameter's type.
        ''' </summary>
        Public Function Argument(index As Integer) As Object
            Dim param = Config.Parameters(index)
            Dim text As String = If(ItemParams IsNot Nothing, Tools.TrataCamposDinamicos(param.Value, ItemParams), param.TestValue)
            Dim paramType As Type = If(String.IsNullOrWhiteSpace(param.Type), GetType(String), Type.GetType(param.Type, False, True))
            If paramType Is Nothing OrElse paramType Is GetType(String) Then Return text
            If String.IsNullOrEmpty(text) Then Return If(paramType.IsValueType, Activator.CreateInstance(paramType), Nothing)
            Return Convert.ChangeType(text, paramType, System.Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Called by the compiled code after the user method: turns Result into the attachment XML
        ''' and, when the step runs for an item, saves it there.
        ''' </summary>
        Public Function Complete() As RetornoAtividade
            If Config.ResultMode <> UserCodeConfig.UserCodeResultMode.None Then
                Me.ResultXml = ProcessResult(Config.ResultAlias, Result, Config.ResultMode)
                If ItemParams IsNot Nothing Then
                    SaveAttachment(ItemParams, Me.ResultXml, Config.Name, Config.ResultAlias, $"Dados gerados a partir da atividade {Config.Name}")
                End If
            End If
            Return Me.Return
        End Function
    End Class

    ''' <summary>
    ''' Context of a due execution: the settings come prepared (PrepareConfig), with the values
    ''' already read from the item, and there is no item to attach the result to.
    ''' </summary>
    Public Class DueExecUserCodeExecutionContext
        Inherits UserCodeExecutionContext

        Public Sub New(config As UserCodeConfig)
            MyBase.New(config, Nothing)
        End Sub
    End Class

    <Serializable>
    Public Class CompilationMessage
        ''' <summary>"error", "warning" or "info".</summary>
        Public Property Kind As String
        ''' <summary>Line and column within the user's code; 0 when the message is about the generated part.</summary>
        Public Property Line As Integer
        Public Property Column As Integer
        Public Property Text As String
    End Class

    Public Class CompilationResults
        Public Property Messages As New List(Of CompilationMessage)
        Public Property Attachments As IEnumerable(Of UserCodeConfig.AttachmentDefinition) = New List(Of UserCodeConfig.AttachmentDefinition)
        Friend Property CompiledAssembly As Assembly

        Public ReadOnly Property HasErrors As Boolean
            Get
                Return Messages.Any(Function(m) "error".Equals(m.Kind))
            End Get
        End Property
    End Class
#End Region

#Region "Configuration"
    Public Function ReadConfig(ByVal atividadeId As Integer) As UserCodeConfig
        Dim result As UserCodeConfig = Nothing
        Dim atividade As Atividade = Services.Processo.Configuration.Atividade.GetInfo(atividadeId)
        If atividade IsNot Nothing Then
            Dim jsonData As String = atividade.LeConfiguracao(Of String)(USERCODEKEY, String.Empty)
            If Not String.IsNullOrWhiteSpace(jsonData) Then
                result = JsonConvert.DeserializeObject(Of UserCodeConfig)(jsonData)
                Dim node As Node = Services.Processo.Configuration.Node.GetInfo(atividade.PartId)
                If node IsNot Nothing AndAlso atividade.Id = node.ActivityId Then
                    result.Description = node.Description
                    result.IsTested = node.IsConfigured
                End If
            Else
                result = New UserCodeConfig()
            End If
            result.Id = atividadeId
            result.Name = If(String.IsNullOrWhiteSpace(atividade.Nome), "Code", atividade.Nome)
            If atividade.Anexos IsNot Nothing AndAlso atividade.Anexos.Count > 0 Then
                result.Attachments = atividade.Anexos.Select(Function(a) New UserCodeConfig.AttachmentDefinition With {.Name = a.Nome, .Alias = a.AliasAnexo, .Format = a.FormatoAnexo}).ToList()
            End If
        End If
        Return result
    End Function

    Public Sub SaveConfig(ByVal config As UserCodeConfig)
        If config Is Nothing OrElse config.Id <= 0 Then Return
        Dim atividade As Atividade = Services.Processo.Configuration.Atividade.GetInfo(config.Id)
        If atividade Is Nothing Then Return

        atividade.Nome = config.Name
        Dim attachs As List(Of AtividadeAnexo) = Nothing
        If config.ResultMode <> UserCodeConfig.UserCodeResultMode.None AndAlso config.Attachments.Any() Then
            attachs = config.Attachments.Select(Function(a) New AtividadeAnexo With {.Atividade = atividade, .Nome = a.Name, .AliasAnexo = a.Alias, .FormatoAnexo = a.Format, .TipoAnexo = Constantes.TipoAnexo.XMLEstruturado}).ToList()
        End If
        atividade.Anexos = attachs
        atividade.GravaConfiguracao(USERCODEKEY, JsonConvert.SerializeObject(config))
        Services.Processo.Configuration.Atividade.Update(atividade)

        Dim node As Node = Services.Processo.Configuration.Node.GetInfo(atividade.PartId)
        If node IsNot Nothing AndAlso atividade.Id = node.ActivityId Then
            node.Title = If(String.IsNullOrWhiteSpace(atividade.Nome), "Code", atividade.Nome)
            node.Description = If(config.Description, node.Description)
            ' Only code that passed a test counts as configured.
            node.IsConfigured = config.IsTested
            Services.Processo.Configuration.Node.Update(node)
        End If
    End Sub

    ''' <summary>
    ''' Settings for a due execution: the parameter values are read from the item now and kept in
    ''' Value and TestValue, so the run needs no item.
    ''' </summary>
    Public Function PrepareConfig(ByVal config As UserCodeConfig, ByVal context As ItemParametro) As String
        If config Is Nothing Then Throw New ArgumentNullException(NameOf(config))
        If context Is Nothing Then Throw New ArgumentNullException(NameOf(context))

        Dim obj = config.Clone()
        For Each param In obj.Parameters
            param.Value = Tools.TrataCamposDinamicos(param.Value, context)
            param.TestValue = param.Value
        Next
        Return JsonConvert.SerializeObject(obj)
    End Function

    Public Function ParsePreparedConfig(ByVal prepared As String) As UserCodeConfig
        If prepared Is Nothing Then Throw New ArgumentNullException(NameOf(prepared))
        Return JsonConvert.DeserializeObject(Of UserCodeConfig)(prepared)
    End Function
#End Region

#Region "Code"
    Private Function IsVB(config As UserCodeConfig) As Boolean
        Return config.Language = UserCodeConfig.UserCodeLanguage.VBNET
    End Function

    Private Function ResultType(config As UserCodeConfig) As String
        Select Case config.ResultMode
            Case UserCodeConfig.UserCodeResultMode.Text : Return "System.String"
            Case UserCodeConfig.UserCodeResultMode.Xml : Return "System.Xml.Linq.XElement"
            Case UserCodeConfig.UserCodeResultMode.TextArray : Return If(IsVB(config), "System.String()", "System.String[]")
        End Select
        Return Nothing
    End Function

    Private Function ParamType(param As UserCodeConfig.UserCodeParameter) As String
        Return If(String.IsNullOrWhiteSpace(param.Type), "System.String", param.Type)
    End Function

    ''' <summary>
    ''' The user method: its header, a comment line with the ##USERCODE## marker where the user's
    ''' code goes, and its end.
    ''' </summary>
    Public Function GetMethodStructure(ByVal config As UserCodeConfig) As String
        Dim result As New StringBuilder()
        Dim returnType As String = ResultType(config)
        If IsVB(config) Then
            Dim args = {$"ByVal context As {CONTEXTTYPE}"}.Concat(config.Parameters.Select(Function(p) $"ByVal {p.Name} As {ParamType(p)}"))
            result.AppendLine(If(returnType Is Nothing, $"Public Sub Execute({String.Join(", ", args)})", $"Public Function Execute({String.Join(", ", args)}) As {returnType}"))
            result.AppendLine($"    ' {USERCODEMARKER}")
            result.AppendLine(If(returnType Is Nothing, "End Sub", "End Function"))
        Else
            Dim args = {$"{CONTEXTTYPE} context"}.Concat(config.Parameters.Select(Function(p) $"{ParamType(p)} {p.Name}"))
            result.AppendLine($"public {If(returnType, "void")} Execute({String.Join(", ", args)})")
            result.AppendLine("{")
            result.AppendLine($"    // {USERCODEMARKER}")
            result.AppendLine("}")
        End If
        Return result.ToString()
    End Function

    ''' <summary>
    ''' The whole source: the class implementing IUserCode, whose Run calls the user method with the
    ''' configured parameters and completes the context. codeLine gets the line where the user's code starts.
    ''' </summary>
    Private Function BuildSource(config As UserCodeConfig, ByRef codeLine As Integer) As String
        Dim method = GetMethodStructure(config).Split({vbCrLf, vbLf}, StringSplitOptions.None)
        Dim markerIndex = Array.FindIndex(method, Function(l) l.Contains(USERCODEMARKER))
        Dim args = String.Join("", config.Parameters.Select(Function(p, i) If(IsVB(config), $", CType(context.Argument({i}), {ParamType(p)})", $", ({ParamType(p)})context.Argument({i})")))
        Dim runCall = $"Execute(context{args})"
        If config.ResultMode <> UserCodeConfig.UserCodeResultMode.None Then runCall = $"context.Result = {runCall}"

        Dim head As New List(Of String)
        If IsVB(config) Then
            head.AddRange({"Imports System", "Imports System.Collections.Generic", "Imports System.Linq", "Imports System.Xml.Linq",
                           $"Public Class {CLASSNAME}", "    Implements DrataVia.WFWorkflow.Modules.Domain.Abstractions.IUserCode",
                           $"    Public Function Run(ByVal context As {CONTEXTTYPE}) As DrataVia.WFWorkflow.Objects.Constantes.RetornoAtividade Implements DrataVia.WFWorkflow.Modules.Domain.Abstractions.IUserCode.Run",
                           $"        {runCall}", "        Return context.Complete()", "    End Function"})
        Else
            head.AddRange({"using System;", "using System.Collections.Generic;", "using System.Linq;", "using System.Xml.Linq;",
                           $"public class {CLASSNAME} : DrataVia.WFWorkflow.Modules.Domain.Abstractions.IUserCode", "{",
                           $"    public DrataVia.WFWorkflow.Objects.Constantes.RetornoAtividade Run({CONTEXTTYPE} context)", "    {",
                           $"        {runCall};", "        return context.Complete();", "    }"})
        End If
        head.AddRange(method.Take(markerIndex))
        codeLine = head.Count + 1

        Dim source As New StringBuilder()
        head.ForEach(Sub(l) source.AppendLine(l))
        source.AppendLine(If(config.Code, String.Empty))
        method.Skip(markerIndex + 1).ToList().ForEach(Sub(l) source.AppendLine(l))
        source.AppendLine(If(IsVB(config), "End Class", "}"))
        Return source.ToString()
    End Function

    ''' <summary>
    ''' Compiles the code. With checkOnly the assembly is only made to report the messages;
    ''' otherwise it is kept for the runs of the same code.
    ''' </summary>
    Public Function Compile(ByVal config As UserCodeConfig, ByVal checkOnly As Boolean) As CompilationResults
        Dim result As New CompilationResults()
        Dim key As String = $"{config.Language}|{config.ResultMode}|{String.Join(",", config.Parameters.Select(Function(p) ParamType(p) & " " & p.Name))}|{_ModulesHelper.ComputeHash(config.Code)}"
        Dim cached As Assembly = Nothing
        If Not checkOnly AndAlso CompiledCache.TryGetValue(key, cached) Then
            result.CompiledAssembly = cached
            Return result
        End If

        Dim codeLine As Integer
        Dim source As String = BuildSource(config, codeLine)
        Dim codeLines As Integer = If(config.Code, String.Empty).Split(ControlChars.Lf).Length
        Dim options As New CompilerParameters() With {.GenerateInMemory = True, .GenerateExecutable = False}
        For Each t In {GetType(Object), GetType(Enumerable), GetType(Xml.XmlDocument), GetType(XElement), GetType(Microsoft.VisualBasic.Constants), GetType(UserCode), GetType(RetornoAtividade), GetType(UserCodeConfig)}
            If Not options.ReferencedAssemblies.Contains(t.Assembly.Location) Then options.ReferencedAssemblies.Add(t.Assembly.Location)
        Next

        Try
            Using provider As CodeDomProvider = If(IsVB(config), CType(New Microsoft.VisualBasic.VBCodeProvider(), CodeDomProvider), New Microsoft.CSharp.CSharpCodeProvider())
                Dim compiled = provider.CompileAssemblyFromSource(options, source)
                For Each err As CompilerError In compiled.Errors
                    ' Positions are given within the user's code; messages about the generated lines get none.
                    Dim line As Integer = err.Line - codeLine + 1
                    If line < 1 OrElse line > codeLines Then line = 0
                    result.Messages.Add(New CompilationMessage With {.Kind = If(err.IsWarning, "warning", "error"), .Line = line, .Column = If(line > 0, err.Column, 0), .Text = $"{err.ErrorNumber}: {err.ErrorText}"})
                Next
                If Not result.HasErrors Then
                    result.CompiledAssembly = compiled.CompiledAssembly
                    If Not checkOnly Then CompiledCache(key) = result.CompiledAssembly
                End If
            End Using
        Catch ex As Exception
            ' No compiler for the language on this server, for instance.
            result.Messages.Add(New CompilationMessage With {.Kind = "error", .Text = ex.Message})
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Compiles and runs the code with the test values; on success the results carry the
    ''' attachment the step will produce.
    ''' </summary>
    Public Function Test(ByVal config As UserCodeConfig) As CompilationResults
        Dim result = Compile(config, True)
        If result.HasErrors Then Return result
        Try
            Dim context As New UserCodeExecutionContext(config, Nothing)
            Run(result.CompiledAssembly, context)
            If context.ResultXml IsNot Nothing Then
                result.Messages.Add(New CompilationMessage With {.Kind = "info", .Text = context.ResultXml.ToString(SaveOptions.DisableFormatting)})
                result.Attachments = {New UserCodeConfig.AttachmentDefinition With {.Name = config.Name, .Alias = config.ResultAlias, .Format = ProcessSourcePath(config.ResultAlias, context.ResultXml)}}
            End If
        Catch ex As Exception
            Dim inner = If(TypeOf ex Is TargetInvocationException AndAlso ex.InnerException IsNot Nothing, ex.InnerException, ex)
            result.Messages.Add(New CompilationMessage With {.Kind = "error", .Text = inner.Message})
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Runs the step's code for the context; a code that does not compile throws.
    ''' </summary>
    Public Function Execute(ByVal context As UserCodeExecutionContext) As RetornoAtividade
        If context Is Nothing Then Throw New ArgumentNullException(NameOf(context))
        Dim compiled = Compile(context.Config, False)
        If compiled.HasErrors Then
            Throw New ApplicationException("User code does not compile: " & String.Join("; ", compiled.Messages.Where(Function(m) m.Kind = "error").Select(Function(m) m.Text)))
        End If
        Return Run(compiled.CompiledAssembly, context)
    End Function

    Private Function Run(compiled As Assembly, context As UserCodeExecutionContext) As RetornoAtividade
        Dim action = CType(Activator.CreateInstance(compiled.GetType(CLASSNAME, True)), Abstractions.IUserCode)
        Return action.Run(context)
    End Function
#End Region

#Region "Result"
    ''' <summary>
    ''' The result under the alias: a text or each text of an array as Item/Value, an XML element as is.
    ''' </summary>
    Friend Function ProcessResult(ByVal [alias] As String, ByVal value As Object, ByVal resultType As UserCodeConfig.UserCodeResultMode) As XElement
        Dim result As New XElement(If(String.IsNullOrWhiteSpace([alias]), "Result", [alias]))
        Select Case resultType
            Case UserCodeConfig.UserCodeResultMode.Text
                result.Add(New XElement("Item", New XElement("Value", If(value, String.Empty).ToString())))
            Case UserCodeConfig.UserCodeResultMode.TextArray
                For Each entry As String In If(TryCast(value, IEnumerable(Of String)), New String() {})
                    result.Add(New XElement("Item", New XElement("Value", If(entry, String.Empty))))
                Next
            Case UserCodeConfig.UserCodeResultMode.Xml
                If value IsNot Nothing Then result.Add(value)
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Field definitions of the attachment format: one field per element of the result's first item.
    ''' </summary>
    Friend Function ProcessSourcePath(ByVal [alias] As String, ByVal content As XElement) As String
        Dim result As New StringBuilder()
        result.Append($"<{content.Name}>")
        Dim first As XElement = content.Elements().FirstOrDefault()
        If first IsNot Nothing Then
            For Each child As XElement In first.Elements()
                result.Append($"<{child.Name} type=""A"" pkey=""0"" sourcepath=""{content.Name}/{first.Name}/@{child.Name}""/>")
            Next
        End If
        result.Append($"</{content.Name}>")
        Return result.ToString()
    End Function

    Private Sub SaveAttachment(ByVal itemParametro As ItemParametro, ByVal data As XElement, ByVal name As String, ByVal [alias] As String, ByVal description As String)
        Dim userId As Integer = 0
        If AdvancedManagement.UserInfoManager.CurrentUser IsNot Nothing Then
            userId = AdvancedManagement.UserInfoManager.CurrentUser.Id
        End If

        Dim anexo As AnexoItem = New AnexoItem With {
                    .AliasAtiv = [alias],
                    .AtividadeId = itemParametro.AtividadeId,
                    .Ativo = True,
                    .Content = $"<?xml version=""1.0"" encoding=""ISO-8859-1""?>{data.ToString(SaveOptions.DisableFormatting)}",
                    .Descricao = If(description, String.Empty).Trim(),
                    .Inclusao = Now,
                    .Item = itemParametro.ItemProcesso.Item,
                    .ListaAcesso = String.Empty,
                    .Modulo = "UserCode",
                    .Nome = If(name, [alias]),
                    .NomeArquivo = String.Empty,
                    .ProcessoId = itemParametro.ItemProcesso.ProcessoId,
                    .TipoAnexo = Constantes.TipoAnexo.XMLEstruturado,
                    .UserId = userId,
                    .SubProcessId = Services.ItemProcesso.SubProcess.GetSubProcessId(itemParametro),
                    .EtapaId = itemParametro.StepId}

        Services.ItemWorkflow.Anexo.Create(anexo)
    End Sub
#End Region

End Module
