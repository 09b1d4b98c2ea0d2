' Compiles a Visual Basic source file into an assembly with the CodeDom VB provider and reports
' the result as text. MakeAssembly builds compiler parameters from its arguments, runs the
' compile, and joins any compiler errors and output lines into one string. An empty result means
' nothing was reported, or that an exception was raised and only logged through Monitoring.Events.
Imports System.CodeDom.Compiler
Imports Microsoft.VisualBasic.CompilerServices

Public Class Compiler

    Public Function MakeAssembly(ByVal SourceCode As String, ByVal AssemblyFile As String, ByVal ClassName As String, ByVal References As ArrayList, Optional ByVal Debug As Boolean = False, Optional ByVal OverWriteCompilerOptions As String = "") As String

        Dim strCodeCompilerErrors As String = ""
        Dim strNameSpace As String = ""

        Try

            Dim strCompilerOptions As String

            Dim oCompiler As ICodeCompiler = (New Microsoft.VisualBasic.VBCodeProvider).CreateCompiler

            Dim oParams As New CompilerParameters
            oParams.GenerateExecutable = True

            oParams.OutputAssembly = AssemblyFile
            oParams.MainClass = strNameSpace & ClassName

            ' References must hold only strings, because ToArray(GetType(String)) throws for any
            ' other element, and that exception lands in the Catch below.
            oParams.ReferencedAssemblies.AddRange(References.ToArray(GetType(String)) _
                                                  )

            ' Debug builds get symbols and no optimisation, and release builds get the reverse.
            If Debug = False Then
                strCompilerOptions = "/debug- " & "/optimize+ "
            Else
                strCompilerOptions = "/debug+ " & "/optimize- "
            End If

            ' With Debug False the option string becomes "/target:library /debug- /optimize+ ".
            oParams.CompilerOptions = "/target:library" & " " & strCompilerOptions

            'Permitir passar as opções de compilação como parâmetro 
            If Not OverWriteCompilerOptions.Equals("") Then
                ' A non-empty override replaces the whole option string, including /target:library
                ' and the debug flags, rather than adding to it.
                oParams.CompilerOptions = OverWriteCompilerOptions
            End If

            ' SourceCode goes to CompileAssemblyFromFile, so it holds a path to a source file, not
            ' the code itself.
            Dim objCompiler As CompilerResults = oCompiler.CompileAssemblyFromFile(oParams, SourceCode)

            ' Any entry in Errors, warnings included, or any output line makes the result
            ' non-empty.
            If objCompiler.Errors.Count > 0 Or objCompiler.Output.Count > 0 Then
                Dim objCompilerError As CompilerError
                Dim strErr As String = "Errors: "
                For Each objCompilerError In objCompiler.Errors
                    strErr &= objCompilerError.ErrorText & Microsoft.VisualBasic.vbCrLf
                Next

                Dim strOutput As String = "Outputs: "
                Dim intOutput As Integer
                For intOutput = 0 To objCompiler.Output.Count - 1
                    strOutput &= objCompiler.Output.Item(intOutput) & Microsoft.VisualBasic.vbCrLf
                Next

                strCodeCompilerErrors = strErr & strOutput

                Monitoring.Events.Raise(Monitoring.EventTypes.Information, "SelbeRa.Engine.Compiler.MakeAssembly", "Compile completed", Monitoring.EventCodes.StackList, Nothing)

            End If

        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Information, "SelbeRa.Engine.Compiler.MakeAssembly", ex.ToString, Monitoring.EventCodes.StackList, Nothing)
        End Try

        ' Success and a caught exception both leave this empty, so callers cannot tell them apart
        ' by this value alone.
        Return strCodeCompilerErrors

    End Function

End Class
