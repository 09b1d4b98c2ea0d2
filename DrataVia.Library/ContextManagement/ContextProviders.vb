' Discovers context replacement providers through MEF and hands them out as a cached,
' priority-ordered list. A shared CTXProviders instance is built when ContextProviders is first
' used. Its constructor composes itself against a catalog built from the directory of this
' library's assembly, which fills Providers with the exported ContextReplacementProviderBase
' subclasses. GetProviders keeps the enabled ones, sorts them and caches the result.
Imports System.ComponentModel.Composition
Imports System.ComponentModel.Composition.Hosting

Namespace ContextManagement
    Public NotInheritable Class ContextProviders
        Public Shared Function GetProviders() As IEnumerable(Of ContextReplacementProviderBase)
            ' The cached array is returned as is, so Enabled and Priority are read only on the
            ' first successful call; later changes neither drop nor re-sort a provider.
            If _ProviderList IsNot Nothing Then
                Return _ProviderList
            Else
                ' Providers may be Nothing or empty when nothing was composed; then Nothing is
                ' returned and nothing is cached, so callers must check for Nothing.
                If _ProviderCollection.Providers?.Any Then
                    _ProviderList = _ProviderCollection.Providers _
                            .Where(Function(p) p.Enabled) _
                            .Select(Function(p) p) _
                            .OrderByDescending(Function(p) p.Priority).ToArray()

                    Return _ProviderList
                Else
                    Return Nothing
                End If
            End If
        End Function

        Public NotInheritable Class CTXProviders
            <ImportMany()> _
            Public Property Providers As ContextReplacementProviderBase()

            Public Sub New()
                Try
                    Using catalog As New AggregateCatalog()
                        ' EscapedCodeBase is a file URI, and LocalPath turns it back into a path,
                        ' so the catalog covers the folder holding this assembly's file.
                        Dim dir As String = System.IO.Path.GetDirectoryName(New Uri(GetType(CTXProviders).Assembly.EscapedCodeBase).LocalPath)
                        catalog.Catalogs.Add(MEFHelper.BinCatalog(dir))
                        Dim container = New CompositionContainer(catalog)
                        container.ComposeParts(Me)
                    End Using
                Catch ex As System.Reflection.ReflectionTypeLoadException
                    Dim errorMessage As New System.Text.StringBuilder()
                    errorMessage.AppendLine()
                    errorMessage.AppendLine("Error searching libraries for providers !")
                    errorMessage.AppendLine("Error caught when loading the library information.")
                    errorMessage.AppendLine("Error details --->")
                    ' Display each type and each loader exception.
                    For Each ti As Type In ex.Types
                        If Not ti Is Nothing AndAlso Not String.IsNullOrWhiteSpace(ti.ToString()) Then
                            errorMessage.AppendLine($"Type Info : {ti.ToString()}")
                        End If
                    Next
                    For Each exSub In ex.LoaderExceptions
                        If Not exSub Is Nothing AndAlso Not String.IsNullOrWhiteSpace(exSub.Message) Then
                            errorMessage.AppendLine($"Exception message : {exSub.Message}")
                            errorMessage.AppendLine($"Exception details : {exSub.ToString()}")
                        End If
                    Next
                    errorMessage.AppendLine("--- End of  details ---")
                    ' Type-load failures become one exception whose message lists each loaded type
                    ' and each loader exception. It is thrown from the shared field initializer,
                    ' so it surfaces when ContextProviders is first used.
                    Throw New Exception(errorMessage.ToString())
                End Try
            End Sub


        End Class

        Private Shared _ProviderCollection As New CTXProviders()
        Private Shared _ProviderList As IEnumerable(Of ContextReplacementProviderBase) = Nothing
    End Class
End Namespace
