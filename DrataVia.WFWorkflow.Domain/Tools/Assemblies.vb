' Loads module types from the assembly and type named in each module's AssemblyInfo, and caches
' per module id the type, one created instance and interface checks. GetModuleInstance and
' HasModuleInterface both go through GetModuleAssemblyType, so a cached type spares reloading the
' assembly.
Imports DrataVia.WFWorkflow.Objects

Namespace Tools
    Public Module Assemblies
        ''' <summary>
        ''' AssemblyInfo is read as "file|type name". The file part is trimmed and loaded from the
        ''' WFWorkflow.ModulesPath setting when there is no HTTP context, otherwise from the site's
        ''' bin folder. The type name is used untrimmed.
        ''' </summary>
        Public Function GetModuleAssemblyType(ByVal moduleId As Integer) As Type
            Dim cacheKey = $"Lorvavex.ModuleAssemblyTypeCache.{moduleId}"
            Dim tipo = Library.CacheManagement.GetFromCache(cacheKey)
            If tipo IsNot Nothing Then Return DirectCast(tipo, Type)

            Dim modinfo = Modulo.GetInfo(moduleId)
            Dim asm As Reflection.Assembly
            If Web.HttpContext.Current Is Nothing Then
                Dim path = Library.Settings.GetSetting("WFWorkflow.ModulesPath", String.Empty)
                asm = Reflection.Assembly.LoadFrom(IO.Path.Combine(path, modinfo.AssemblyInfo.Split("|"c)(0).Trim()))
            Else
                asm = Reflection.Assembly.LoadFrom(ValdaRex.Management.Settings.AppSettings.Paths.RootPhysical & "bin\" & modinfo.AssemblyInfo.Split("|"c)(0).Trim())
            End If
            Dim result = asm.GetType(modinfo.AssemblyInfo.Split("|"c)(1))
            ' A SerializationException while caching is ignored, so the value is still returned
            ' but is rebuilt on the next call.
            Try
                Library.CacheManagement.SaveToCache(cacheKey, result)
            Catch ex As System.Runtime.Serialization.SerializationException

            End Try
            Return result
        End Function

        Public Function GetModuleInstance(ByVal moduleId As Integer) As Object
            Dim cacheKey = $"Lorvavex.ModuleAssemblyInstanceCache.{moduleId}"
            Dim instance = Library.CacheManagement.GetFromCache(cacheKey)
            If instance IsNot Nothing Then Return instance

            ' While the entry stays cached, every call for the same module id gets this same
            ' instance.
            instance = Activator.CreateInstance(GetModuleAssemblyType(moduleId))
            Try
                Library.CacheManagement.SaveToCache(cacheKey, instance)
            Catch ex As System.Runtime.Serialization.SerializationException

            End Try
            Return instance
        End Function

        Public Function HasModuleInterface(ByVal moduleId As Integer, ByVal interfaceName As String) As Boolean
            Dim cacheKey = $"Lorvavex.ModuleAssemblyHasInterface.{moduleId}.{interfaceName}"
            Dim tipo = Library.CacheManagement.GetFromCache(cacheKey)
            ' A cached False is a boxed value that is not Nothing, so negative results are also
            ' served from the cache.
            If tipo IsNot Nothing Then Return CBool(tipo)

            tipo = (GetModuleAssemblyType(moduleId).GetInterface(interfaceName) IsNot Nothing)
            Try
                Library.CacheManagement.SaveToCache(cacheKey, tipo)
            Catch ex As System.Runtime.Serialization.SerializationException

            End Try
            Return CBool(tipo)
        End Function

    End Module
End Namespace
