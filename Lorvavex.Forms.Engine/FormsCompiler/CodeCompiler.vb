' Compiles generated source text into in-memory assemblies at run time, caches each assembly under
' a class name, and creates instances of types from the cached assembly. Compile builds its
' reference list from three sources: a fixed set of framework DLLs, the caller's list plus
' Newtonsoft.Json.dll, and the loaded assemblies that ImportAssembly accepts. Before that, it
' preloads matching DLLs from the bin path. The hash methods are separate from compiling:
' NeedsRecompile reads hashes that only SaveHash writes, so a compile shows up there only after
' SaveHash is called. The three dictionaries are module-level state shared by every caller in the
' process, and Convert, ParameterConverter and AndAlso are expression-tree helpers that retarget
' or combine lambdas.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.IO
Imports Lorvavex.Forms.Interfaces
Imports Lorvavex.Forms.Objects
Imports System.Text.RegularExpressions
Imports System.Reflection
Imports DrataVia.Monitoring

Namespace FormsCompiler
    Public Module CodeCompiler

        ''' <summary>
        ''' Compiled assemblies keyed by the class name passed to Compile; a failed compile leaves
        ''' the name absent, because Compile removes the old entry before compiling.
        ''' </summary>
        Private _compiledClasses As Dictionary(Of String, Assembly) = New Dictionary(Of String, Assembly)
        ''' <summary>
        ''' Combined configuration hash from GetConfigHash, keyed by the generic class name that
        ''' NeedsRecompile and SaveHash derive from the form's Apelido.
        ''' </summary>
        Private _compiledHASH As Dictionary(Of String, String) = New Dictionary(Of String, String)
        ''' <summary>
        ''' Hash of the raw, unnormalised FormLayout, keyed the same way as the combined hash.
        ''' </summary>
        Private _compiledLayout As Dictionary(Of String, String) = New Dictionary(Of String, String)

        ''' <summary>
        ''' One hasher shared by GetConfigHash, NeedsRecompile and SaveHash, so stored and freshly
        ''' computed hashes always come from the same GetHash.
        ''' </summary>
        Private _HashCalculator As DrataVia.Library.Encryption.Hash = New DrataVia.Library.Encryption.Hash

        ''' <summary>
        ''' Drops only the cached assembly; stored hashes stay, so afterwards IsCompiled is False
        ''' while NeedsRecompile can still return False for an unchanged form.
        ''' </summary>
        Friend Sub ClearCompiled(className As String)
            If _compiledClasses.ContainsKey(className) Then
                _compiledClasses.Remove(className)
            End If
        End Sub

        ''' <summary>
        ''' True only for names whose last Compile call succeeded and that ClearCompiled has not
        ''' removed since.
        ''' </summary>
        Friend Function IsCompiled(className As String) As Boolean
            Return _compiledClasses.ContainsKey(className)
        End Function

        ''' <summary>
        ''' Normalises the four configuration texts and hashes them joined with underscores. Null or
        ''' blank becomes empty, CRLF and CR breaks are removed, and outer whitespace is trimmed.
        ''' Example: layout "A" + vbCrLf and configs " B ", with the other two empty, give "A_B__"
        ''' before hashing, so line-ending and padding differences do not change the result.
        ''' </summary>
        Private Function GetConfigHash(formConfig As FormularioConfig) As String
            Dim layout As String = If(String.IsNullOrWhiteSpace(formConfig.FormLayout), String.Empty, formConfig.FormLayout)
            Dim configs As String = If(String.IsNullOrWhiteSpace(formConfig.Configuration), String.Empty, formConfig.Configuration)
            Dim dataSources As String = If(String.IsNullOrWhiteSpace(formConfig.DataSources), String.Empty, formConfig.DataSources)
            Dim execConfig As String = If(String.IsNullOrWhiteSpace(formConfig.ExecConfig), String.Empty, formConfig.ExecConfig)

            ' vbCrLf must be removed before vbCr; in the other order the CR would go first and
            ' leave a lone LF that the CRLF replacement no longer matches.
            layout = layout.Replace(vbCrLf, String.Empty).Replace(vbCr, String.Empty).Trim()
            configs = configs.Replace(vbCrLf, String.Empty).Replace(vbCr, String.Empty).Trim()
            dataSources = dataSources.Replace(vbCrLf, String.Empty).Replace(vbCr, String.Empty).Trim()
            execConfig = execConfig.Replace(vbCrLf, String.Empty).Replace(vbCr, String.Empty).Trim()

            Dim estruct As String = $"{layout}_{configs}_{dataSources}_{execConfig}"
            Return _HashCalculator.GetHash(estruct)
        End Function

        ''' <summary>
        ''' Returns True when either stored hash is missing, when the raw layout hash differs, or
        ''' when the normalised combined hash differs; it never consults _compiledClasses.
        ''' </summary>
        Friend Function NeedsRecompile(formConfig As FormularioConfig) As Boolean
            Dim classname = CompilerTools.GetClassName(formConfig.Apelido, 0, CompilerTools.ClassNameType.Generic)
            If Not _compiledHASH.ContainsKey(classname) OrElse Not _compiledLayout.ContainsKey(classname) Then
                Return True
            ElseIf Not _compiledLayout(classname).Equals(_HashCalculator.GetHash(formConfig.FormLayout)) Then
                Return True
            Else
                Return Not GetConfigHash(formConfig).Equals(_compiledHASH(classname))
            End If
        End Function

        ''' <summary>
        ''' Records both hashes for the generic class name, overwriting earlier values, whatever the
        ''' outcome of any compile; after this NeedsRecompile returns False until the form's texts
        ''' change.
        ''' </summary>
        Friend Sub SaveHash(formConfig As FormularioConfig)
            Dim classname = CompilerTools.GetClassName(formConfig.Apelido, 0, CompilerTools.ClassNameType.Generic)
            Dim newHash As String = GetConfigHash(formConfig)

            If _compiledHASH.ContainsKey(classname) Then
                _compiledHASH(classname) = newHash
            Else
                _compiledHASH.Add(classname, newHash)
            End If

            If _compiledLayout.ContainsKey(classname) Then
                _compiledLayout(classname) = _HashCalculator.GetHash(formConfig.FormLayout)
            Else
                _compiledLayout.Add(classname, _HashCalculator.GetHash(formConfig.FormLayout))
            End If
        End Sub

        ''' <summary>
        ''' Supplies the Entity Framework and data-annotation DLLs as the caller list that Compile
        ''' merges with framework and loaded assemblies; always compiles as VB.NET.
        ''' </summary>
        Friend Function CompileCRUD(classname As String, codesource As String) As Boolean
            Dim asm As New List(Of String)
            asm.Add("System.Configuration.dll")
            asm.Add("EntityFramework.dll")
            asm.Add("EntityFramework.SqlServer.dll")
            asm.Add("System.ComponentModel.DataAnnotations.dll")
            Return Compile(classname, codesource, DynCodeLanguage.VBNet, asm)
        End Function

        ''' <summary>
        ''' Same as CompileCRUD but with System.Web.Extensions.dll in place of the Entity Framework
        ''' DLLs.
        ''' </summary>
        Friend Function Compile(classname As String, codesource As String) As Boolean
            Dim asm As New List(Of String)
            asm.Add("System.Configuration.dll")
            asm.Add("System.Web.Extensions.dll")
            asm.Add("System.ComponentModel.DataAnnotations.dll")
            Return Compile(classname, codesource, DynCodeLanguage.VBNet, asm)
        End Function

        ''' <summary>
        ''' Blank source returns False without touching the cache. Otherwise any cached assembly is
        ''' removed first, so on compile errors the name is left uncompiled rather than pointing at
        ''' the older assembly. Each compiler error is raised as its own error event before False is
        ''' returned.
        ''' </summary>
        Friend Function Compile(classname As String, codesource As String, language As DynCodeLanguage, Optional assemblies As List(Of String) = Nothing) As Boolean
            If String.IsNullOrWhiteSpace(codesource) Then
                Return False
            Else
                If _compiledClasses.ContainsKey(classname) Then _compiledClasses.Remove(classname)

                Using provider As System.CodeDom.Compiler.CodeDomProvider = CreateCodeProvider(language)
                    Dim parameters As New System.CodeDom.Compiler.CompilerParameters
                    With parameters
                        .WarningLevel = 4
                        ' The assembly lives only in memory, so the reference held in
                        ' _compiledClasses is the only way to reach it later.
                        .GenerateInMemory = True
                        .GenerateExecutable = False
                        .IncludeDebugInformation = True
                    End With

                    '' 1. GARANTA QUE TODOS OS ASSEMBLIES NECESSÁRIOS ESTÃO CARREGADOS
                    GuaranteeAllRequiredAssembliesAreLoaded(assemblies)

                    ' Tracks names already referenced so AddAssembly skips exact repeats; a bare
                    ' file name and a full path to the same DLL are still both added.
                    Dim addedAssemblies As New List(Of String)
                    ' 1. Adicione os assemblies da framework necessários.
                    AddAssembly(parameters, addedAssemblies, "System.dll")
                    AddAssembly(parameters, addedAssemblies, "System.Runtime.dll")
                    AddAssembly(parameters, addedAssemblies, "System.Core.dll")
                    AddAssembly(parameters, addedAssemblies, "System.Data.dll")
                    AddAssembly(parameters, addedAssemblies, "System.Net.Http.dll")
                    AddAssembly(parameters, addedAssemblies, "System.Web.dll")
                    AddAssembly(parameters, addedAssemblies, "System.Xml.dll")
                    AddAssembly(parameters, addedAssemblies, "System.Xml.Linq.dll")

                    ' 2. Adicione DLLs externos importantes (como Newtonsoft.Json)
                    If assemblies Is Nothing Then assemblies = New List(Of String)
                    ' The caller's list is changed in place, so a list passed in also gains
                    ' Newtonsoft.Json.dll; the entry is added after preloading, so here it only
                    ' affects which loaded assemblies ImportAssembly accepts.
                    If Not assemblies.Contains("Newtonsoft.Json.dll") Then assemblies.Add("Newtonsoft.Json.dll")

                    ' 3. Adiciona TODOS os outros assemblies carregados (DrataVia, Lorvavex.Forms...)
                    ' O ImportAssembly garantirá que apenas os DLLs específicos sejam importados.
                    For Each assem As String In AppDomain.CurrentDomain.GetAssemblies().Where(Function(a) ImportAssembly(a, assemblies)).Select(Function(a) a.Location)
                        ' Loaded assemblies are referenced by their full Location path, which
                        ' ImportAssembly has already required to be non-empty.
                        AddAssembly(parameters, addedAssemblies, assem)
                    Next

                    ' Warnings do not block success; only HasErrors decides whether the assembly
                    ' is cached.
                    Dim results As System.CodeDom.Compiler.CompilerResults = provider.CompileAssemblyFromSource(parameters, codesource)
                    If results.Errors.HasErrors Then
                        For Each obj In results.Errors
                            Events.Raise(EventTypes.Error, "Workflow.DataCodeCompiler", obj.ToString, EventCodes.WorkflowCodeCompilationError, Nothing)
                        Next
                        Return False
                    Else
                        ' The key was removed at the start of this call, so in a single call Add
                        ' does not meet an existing entry.
                        _compiledClasses.Add(classname, results.CompiledAssembly)
                        Return True
                    End If
                End Using
            End If
        End Function

        ''' <summary>
        ''' Decides from the file name, e.g. "C:\app\bin\Lorvavex.Forms.Objects.dll" is tested as
        ''' "Lorvavex.Forms.Objects.dll". Assemblies without a file path cannot be referenced and are
        ''' skipped; any exception also excludes the assembly.
        ''' </summary>
        Public Function ImportAssembly(ByVal ass As Assembly, ByVal assemblies As List(Of String)) As Boolean
            Try
                ' The "microsoft." test on the full name runs before the file name is looked at,
                ' so such assemblies are excluded even when the caller lists their DLL.
                If ass.FullName.ToLower.StartsWith("microsoft.") OrElse
                    String.IsNullOrWhiteSpace(ass.Location) Then
                    Return False
                Else
                    Dim aname = System.IO.Path.GetFileName(ass.Location)
                    ' Prefix tests are case-insensitive through ToLower, and the list match
                    ' compares the file name including ".dll", so list entries need the extension
                    ' to match here.
                    Return (aname.ToLower.StartsWith("wf.") OrElse
                            aname.ToLower.StartsWith("dratavia.") OrElse
                            aname.ToLower.StartsWith("lorvavex.") OrElse
                            assemblies.Contains(aname, StringComparer.InvariantCultureIgnoreCase))
                End If
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' GetType looks up a type whose full name equals className exactly; when no such type
        ''' exists it yields Nothing, and Activator.CreateInstance then throws instead of returning
        ''' Nothing.
        ''' </summary>
        Friend Function CreateInstance(className As String) As Object
            If _compiledClasses.ContainsKey(className) Then
                Return Activator.CreateInstance(_compiledClasses(className).GetType(className))
            Else
                Return Nothing
            End If
        End Function

        Friend Function CreateObjectInstance(className As String) As IFormsDataObject
            If _compiledClasses.ContainsKey(className) Then
                ' Same lookup with an "OBJ_" prefix, e.g. class name "Order" loads type
                ' "OBJ_Order" from the assembly cached under "Order".
                Return Activator.CreateInstance(_compiledClasses(className).GetType(String.Format("OBJ_{0}", className)))
            Else
                Return Nothing
            End If
        End Function

        Friend Function CreateCRUDInstance(className As String) As IDataCRUD
            If _compiledClasses.ContainsKey(className) Then
                ' Same pattern with a "CRUD_" prefix, e.g. "Order" loads "CRUD_Order".
                Return Activator.CreateInstance(_compiledClasses(className).GetType(String.Format("CRUD_{0}", className)))
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Both arguments are reference types changed in place; repeats are found by exact,
        ''' case-sensitive string match.
        ''' </summary>
        Public Sub AddAssembly(ByRef cp As System.CodeDom.Compiler.CompilerParameters, ByRef addedAssemblies As List(Of String), ByVal assemblyName As String)
            If Not addedAssemblies.Contains(assemblyName) Then
                cp.ReferencedAssemblies.Add(assemblyName)
                addedAssemblies.Add(assemblyName)
            End If
        End Sub

        ''' <summary>
        ''' Any language value other than VBNet yields a C# provider.
        ''' </summary>
        Public Function CreateCodeProvider(ByVal language As DynCodeLanguage) As System.CodeDom.Compiler.CodeDomProvider
            If language = DynCodeLanguage.VBNet Then
                Return New VBCodeProvider
            Else
                Return New Microsoft.CSharp.CSharpCodeProvider
            End If
        End Function

        ''' <summary>
        ''' Builds a list of required names from the bin DLLs that match the prefix pattern plus the
        ''' caller's entries. It then removes the simple names of matching assemblies already loaded
        ''' and tries AppDomain.Load on each remaining name. Nothing is attempted when the bin path
        ''' is blank or does not exist.
        ''' </summary>
        Public Sub GuaranteeAllRequiredAssembliesAreLoaded(ByVal allassemblies As IEnumerable(Of String))
            Const pat As String = "(?i)^(?:wf\.|dratavia\.|newtonsoft\.)" ' wf.*, dratavia.*, newtonsoft.*
            Dim paths = FindBinPath()
            If Not String.IsNullOrWhiteSpace(paths) AndAlso Directory.Exists(paths) Then
                ' Names are kept without extension, e.g. a bin file DrataVia.Monitoring.dll
                ' becomes "DrataVia.Monitoring", the same form as AssemblyName.Name of loaded
                ' assemblies.
                Dim reqList As List(Of String) =
                    Directory.GetFiles(paths, "*.dll")?.
                    Where(Function(f) Regex.IsMatch(Path.GetFileNameWithoutExtension(f), pat)).
                    Select(Function(f) Path.GetFileNameWithoutExtension(f)).
                    ToList()
                ' (Opcional) Inclua os que você já passou para o compilador (não obrigatório)
                If allassemblies?.Any() Then
                    For Each n In allassemblies
                        ' Entries, without a .dll suffix, are compared case-sensitively with the
                        ' simple names gathered below.
                        Dim simpleName As String = If(n.EndsWith(".dll", StringComparison.OrdinalIgnoreCase), n.Substring(0, n.Length - 4), n)
                        If Not reqList.Contains(simpleName) Then reqList.Add(simpleName)
                    Next
                End If
                ' 1.2 — Carregar assemblies já carregados na AppDomain, seguindo o mesmo padrão
                Dim loadedNames As String() =
                    AppDomain.CurrentDomain.GetAssemblies().
                    Where(Function(a) Regex.IsMatch(Path.GetFileNameWithoutExtension(a.FullName), pat)).
                    Select(Function(a) a.GetName().Name).
                    ToArray()
                ' 1.3 — O que está no requisito e ainda não foi carregado no AppDomain (tentativa prévia, mesma técnica)
                Dim missing = reqList.Except(loadedNames)
                ' Except uses case-sensitive string equality and drops duplicates, so each missing
                ' name is attempted once.
                If missing?.Any() Then
                    For Each name In missing
                        ' Failures are swallowed so one DLL that cannot load does not stop the
                        ' rest; Compile later references only assemblies actually present in the
                        ' AppDomain.
                        Try
                            ' Tenta forçar o carregamento de toda dependência
                            ' (.NET carrega só o necessário sob demanda; forçamos o preload)
                            AppDomain.CurrentDomain.Load(New AssemblyName(name))
                        Catch ex As Exception

                        End Try
                    Next
                End If
            End If
        End Sub

        ''' <summary>
        ''' RelativeSearchPath may be Nothing in hosts that do not set it, and callers then skip
        ''' preloading; the assembly-directory fallback runs only if reading the property throws.
        ''' </summary>
        Public Function FindBinPath() As String
            Try
                ' 1. O caminho mais apropriado em aplicações web com subpastas é RelativeSearchPath
                Return AppDomain.CurrentDomain.RelativeSearchPath
            Catch ex As Exception
                ' 2. Caso improvável: Obter diretório de instalação do próprio assembly se RelativeSearchPath falhar
                Dim asm As Assembly = GetType(CodeCompiler).Assembly
                ' CodeBase is preferred and turned from a file URI into a local path; Location is
                ' used when CodeBase is Nothing.
                Return Path.GetDirectoryName(New Uri(If(asm.CodeBase, asm.Location)).LocalPath)
            End Try
        End Function

        ''' <summary>
        ''' Rebuilds a lambda over TSource as one over TTarget by swapping the parameter and
        ''' re-resolving, by name, each member accessed directly on it. TTarget needs a property or
        ''' field for every such name, otherwise PropertyOrField throws. Example: x =&gt; x.Name
        ''' over TSource becomes x =&gt; x.Name over TTarget, keeping the parameter name x.
        ''' </summary>
        Public Function Convert(Of TSource, TTarget)(ByVal source As Expressions.Expression(Of Func(Of TSource, Object))) As Expressions.Expression(Of Func(Of TTarget, Object))
            If source Is Nothing Then
                Return Nothing
            Else
                Dim t As Expressions.ParameterExpression = Expressions.Expression.Parameter(GetType(TTarget), source.Parameters(0).Name)
                Dim c As New ParameterConverter() With {
                    .source = source.Parameters(0),
                    .target = t
                }
                Return Expressions.Expression.Lambda(Of Func(Of TTarget, Object))(c.Visit(source.Body), New Expressions.ParameterExpression() {t})
            End If
        End Function

        ''' <summary>
        ''' Same conversion for predicate lambdas.
        ''' </summary>
        Public Function Convert(Of TSource, TTarget)(ByVal source As Expressions.Expression(Of Func(Of TSource, Boolean))) As Expressions.Expression(Of Func(Of TTarget, Boolean))
            If source Is Nothing Then
                Return Nothing
            Else
                Dim t As Expressions.ParameterExpression = Expressions.Expression.Parameter(GetType(TTarget), source.Parameters(0).Name)
                Dim c As New ParameterConverter() With {
                    .source = source.Parameters(0),
                    .target = t
                }
                Return Expressions.Expression.Lambda(Of Func(Of TTarget, Boolean))(c.Visit(source.Body), New Expressions.ParameterExpression() {t})
            End If
        End Function

        ''' <summary>
        ''' Replaces one parameter with another while visiting a tree; source and target must both
        ''' be set before Visit is called.
        ''' </summary>
        Public Class ParameterConverter
            Inherits Expressions.ExpressionVisitor

            Public source As Expressions.ParameterExpression
            Public target As Expressions.ParameterExpression

            Protected Overrides Function VisitParameter(ByVal node As Expressions.ParameterExpression) As Expressions.Expression
                If node Is source Then
                    Return target
                End If
                Return MyBase.VisitParameter(node)
            End Function

            ''' <summary>
            ''' Member access on the source parameter is rebuilt by name, because the original
            ''' MemberInfo belongs to TSource and cannot be bound to a TTarget expression.
            ''' </summary>
            Protected Overrides Function VisitMember(ByVal node As Expressions.MemberExpression) As Expressions.Expression
                If node.Expression Is source Then
                    Return Expressions.Expression.PropertyOrField(target, node.Member.Name)
                End If
                Return MyBase.VisitMember(node)
            End Function
        End Class

        ''' <summary>
        ''' Combines two predicates into one lambda over a new parameter x by invoking each on x;
        ''' right is evaluated only when left is True.
        ''' </summary>
        Public Function [AndAlso](Of T)(left As Expressions.Expression(Of Func(Of T, Boolean)), right As Expressions.Expression(Of Func(Of T, Boolean))) As Expressions.Expression(Of Func(Of T, Boolean))

            Dim param As Expressions.ParameterExpression = Expressions.Expression.Parameter(GetType(T), "x")

            Return Expressions.Expression.Lambda(Of Func(Of T, Boolean))(
                Expressions.Expression.AndAlso(
                    Expressions.Expression.Invoke(left, param),
                    Expressions.Expression.Invoke(right, param)), param)

        End Function

    End Module
End Namespace
