' Keeps two registries of workflow modules. LorvavexWorkflowModules imports module plugins through
' a MEF helper into one shared instance and answers queries by filtering to enabled modules and
' matching identifiers without regard to case. ModuleManager turns a module GUID into a loaded
' .NET type. It reads the module record, and if the "assembly|type" text is missing it derives it
' from the module's ASCX control and saves it. It then loads the assembly from beside this
' assembly and caches the type and its capability flags in a locked shared dictionary keyed by the
' lowercased GUID. Every public ModuleManager query goes through GetClassInfo, and the
' Get*Interface methods build a new instance on each call.
Option Strict Off
Option Explicit On
Imports System.ComponentModel.Composition
Imports DrataVia.Monitoring

Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.WFWorkflow.Objects.Abstractions

Namespace Engine
  Public Module LorvavexWorkflowModules
    ''' <summary>
    ''' Initialised with the module's shared state, so the MEF import runs once per process.
    ''' </summary>
    Private allmodules As New WFModuleComponents
    Public NotInheritable Class WFModuleComponents
      Public Sub New()
        Try
          ' Every module is kept: ListModules gives those enabled when asked (a licence read after the
          ' start enables its module). On an import error Modules stays Nothing and ListModules
          ' returns Nothing.
          _Modules = Library.MEFHelper.List(Of BaseWorkflowModule)(True)
        Catch ex As Exception
          ' The error is reported as an event and swallowed, leaving Modules as Nothing.
          Events.Raise(EventTypes.Error, "Lorvavex Workflow Modules Import", ex.ToString(), EventCodes.WF_WorkflowModules_Import)
        End Try
      End Sub

      <ImportMany()>
      Public ReadOnly Property Modules() As IEnumerable(Of BaseWorkflowModule)
    End Class

    Public Function ListModules() As BaseWorkflowModule()
      ' Returns Nothing instead of an empty array when no module is enabled, so callers must test
      ' for Nothing.
      If allmodules Is Nothing OrElse allmodules.Modules Is Nothing OrElse Not allmodules.Modules.Any(Function(m) m.Enabled) Then Return Nothing
      Return allmodules.Modules.Where(Function(m) m.Enabled).ToArray
    End Function
    Public Function GetWorkflowModule(moduleIdentifier As String) As BaseWorkflowModule
      Try
        ' If ListModules gives Nothing, the query throws and the Catch turns that into Nothing. A
        ' module whose Identifier is Nothing also ends here, and the Select only passes each match
        ' through.
        Return (From m In ListModules() Where m.Identifier.Equals(moduleIdentifier, StringComparison.InvariantCultureIgnoreCase) AndAlso m.Enabled).Select(Function(m As BaseWorkflowModule)
                                                                                                                                                             Return m
                                                                                                                                                           End Function).FirstOrDefault()
      Catch ex As Exception
        Return Nothing
      End Try
    End Function

  End Module

  Public Class ModuleManager

    ''' <summary>
    ''' Keys are lowercased GUIDs and entries are never removed, so each module type is resolved at
    ''' most once per process once cached.
    ''' </summary>
    Private Shared _loadedClasses As New Dictionary(Of String, TypeInfo)


    Public Class TypeInfo
      Public HasMobileInterface As Boolean
      Public HasBrowserInterface As Boolean
      Public HasBatchInterface As Boolean
      Public ComponentName As String
      Public ClassType As System.Type
    End Class

    Private Shared Function GetClassInfo(ByVal moduleGuid As String) As TypeInfo


      ' Only the lookup is locked. The slow load below runs unlocked, so two threads may resolve
      ' the same GUID at once, and the second insert is then skipped.
      SyncLock _loadedClasses
        If _loadedClasses.ContainsKey(moduleGuid.ToLower) Then
          Return _loadedClasses(moduleGuid.ToLower)
        End If
      End SyncLock

      Dim info As DrataVia.WFWorkflow.Objects.Modulo
      info = Modulo.GetInfobyGuid(moduleGuid.ToLower)

      If info Is Nothing Then Throw New Exception(String.Format("Cannot find information for module {0}!", moduleGuid.ToLower))

      ' Deriving AssemblyInfo needs the ASCX control loaded. Saving the result lets later runs
      ' skip that, but it is saved only when an ASCX file name exists.
      If String.IsNullOrWhiteSpace(info.AssemblyInfo) Then
        info.AssemblyInfo = GetAssemblyInfo(info.ASCXFile)
        If Not String.IsNullOrWhiteSpace(info.ASCXFile) Then
          Modulo.Update(info)
        End If
      End If


      If String.IsNullOrWhiteSpace(info.AssemblyInfo) Then
        Throw New Exception(String.Format("Cannot read assembly information for module {0} [{1}]!", info.Titulo, info.Id))
      End If

      ' AssemblyInfo is "assembly file|type name": "Acme.Mod.dll|Acme.Mod.Step" gives
      ' "Acme.Mod.dll" and "Acme.Mod.Step". Text without "|" makes index 1 throw.
      Dim fileAssembly As String = info.AssemblyInfo.Split("|")(0).Trim
      Dim typeName As String = info.AssemblyInfo.Split("|")(1).Trim

      ' Module assemblies are looked for in the folder of this assembly's own file, taken from its
      ' escaped code base as a local path.
      Dim codebasedir As String = System.IO.Path.GetDirectoryName(New System.Uri(GetType(ModuleManager).Assembly.EscapedCodeBase).LocalPath)

      Dim classType As System.Type = System.Reflection.Assembly.LoadFrom(System.IO.Path.Combine(codebasedir, fileAssembly)).GetType(typeName)

      If classType Is Nothing Then Throw New Exception(String.Format("Cannot find class {0} on {1}!", typeName, System.IO.Path.Combine(codebasedir, fileAssembly)))

      Dim typeInf As New TypeInfo
      typeInf.ClassType = classType
      ' GetInterface matches these interfaces by simple name. Browser support depends only on
      ' whether an ASCX file name is recorded.
      typeInf.HasBatchInterface = Not classType.GetInterface("IWFLLote") Is Nothing
      typeInf.HasBrowserInterface = Not String.IsNullOrWhiteSpace(info.ASCXFile)
      typeInf.HasMobileInterface = Not classType.GetInterface("IWFLMobile") Is Nothing
      typeInf.ComponentName = info.ASCXFile
      SyncLock _loadedClasses
        If Not _loadedClasses.ContainsKey(moduleGuid.ToLower) Then _loadedClasses.Add(moduleGuid.ToLower, typeInf)

        Return _loadedClasses(moduleGuid.ToLower)
      End SyncLock


    End Function

    Private Shared Function GetAssemblyInfo(ByVal ascxFileName As String) As String

      Try


        Dim userCtlPage As New System.Web.UI.Page
        Dim control As System.Web.UI.UserControl
        ' The control is compiled from the configured modules path plus "WFWorkflow/Modules/" and
        ' the file name.
        control = userCtlPage.LoadControl(String.Format("{0}WFWorkflow/Modules/{1}", ValdaRex.Management.Settings.AppSettings.Paths.Modules, ascxFileName))
        ' LoadControl gives an ASP.NET-generated type inheriting the code-behind class, hence
        ' BaseType. Its qualified name "Ns.Type, AsmName, Version=…" splits into "Ns.Type" and
        ' "AsmName", which becomes "AsmName.dll".
        Dim namespaceName As String = control.GetType().BaseType.AssemblyQualifiedName.Split(",")(0).Trim()
        Dim assemblyName As String = control.GetType().BaseType.AssemblyQualifiedName.Split(",")(1).Trim() + ".dll"
        Dim result As String = String.Format("{0}|{1}", assemblyName, namespaceName)
        Return result
      Catch ex As Exception

        ' Logged only as a warning; GetClassInfo then throws because AssemblyInfo stays blank.
        Events.Raise(EventTypes.Warning, "ModuleManager.GetAssemblyInfo", ex.ToString(), EventCodes.WF_ModuleManager_GetAssemblyInfo)

        Return Nothing
      End Try


    End Function

    Public Shared Function HasMobileInterface(ByVal moduleGuid As String) As Boolean
      Dim info As TypeInfo
      info = GetClassInfo(moduleGuid)
      ' GetClassInfo throws instead of returning Nothing when a module can't be resolved, so such
      ' errors reach the caller.
      If info Is Nothing Then Return False
      Return info.HasMobileInterface
    End Function

    Public Shared Function HasBrowserInterface(ByVal moduleGuid As String) As Boolean
      Dim info As TypeInfo
      info = GetClassInfo(moduleGuid)
      If info Is Nothing Then Return False
      Return info.HasBrowserInterface
    End Function

    Public Shared Function HasServiceInterface(ByVal moduleGuid As String, ByVal activityId As Integer) As Boolean
      Dim info As TypeInfo
      info = GetClassInfo(moduleGuid)
      If info Is Nothing Then Return False

      If info.ClassType.GetInterface("IWFLBlindExec") Is Nothing Then
        Return False
      End If
      ' The answer comes from running BlindExecute for the activity on a new instance, so any work
      ' that method does happens on each call.
      Dim classinstance As Object = System.Activator.CreateInstance(info.ClassType)
      Dim [myclass] As IWFLBlindExec = DirectCast(classinstance, IWFLBlindExec)
      If ([myclass] Is Nothing) Then
        Return False
      End If
      Return [myclass].BlindExecute(activityId)
    End Function

    Public Shared Function GetServiceInterface(ByVal moduleGuid As String) As IWFLBlindExec
      Dim info As TypeInfo
      info = GetClassInfo(moduleGuid)
      If info Is Nothing Then Return Nothing
      If info.ClassType.GetInterface("IWFLBlindExec") Is Nothing Then Return Nothing
      ' Activator.CreateInstance needs a public parameterless constructor, and no instance is
      ' cached.
      Dim classinstance As Object = System.Activator.CreateInstance(info.ClassType)
      Dim [myclass] As IWFLBlindExec = DirectCast(classinstance, IWFLBlindExec)
      Return [myclass]
    End Function
    Public Shared Function GetMobileInterface(ByVal moduleGuid As String) As IWFLMobile
      Dim info As TypeInfo
      info = GetClassInfo(moduleGuid)
      If info Is Nothing Then Return Nothing
      If info.ClassType.GetInterface("IWFLMobile") Is Nothing Then Return Nothing
      Dim classinstance As Object = System.Activator.CreateInstance(info.ClassType)
      Dim [myclass] As IWFLMobile = DirectCast(classinstance, IWFLMobile)
      Return [myclass]
    End Function
    Public Shared Function HasBatchInterface(ByVal moduleGuid As String) As Boolean
      Dim info As TypeInfo
      info = GetClassInfo(moduleGuid)
      If info Is Nothing Then Return False
      Return info.HasBatchInterface
    End Function

    Public Shared Function GetControlName(ByVal moduleGuid As String) As String
      Dim info As TypeInfo
      info = GetClassInfo(moduleGuid)
      ' No Nothing check is made, so a module that fails to resolve surfaces as GetClassInfo's
      ' exception.
      Return info.ComponentName
    End Function

  End Class

End Namespace
