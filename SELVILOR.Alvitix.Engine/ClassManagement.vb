' Resolves a form and publish id to an object from a compiled dynamic assembly and creates one of
' three class flavours (objects, UI or manager) by namespace prefix. Assemblies are cached per
' class name and publish id, each candidate is checked against its embedded verification class,
' and the chain falls back from cache to the DLL on disk to a fresh build. The cache is
' module-wide state that other engine code can fill through CacheCompiledAssembly.
Imports SELVILOR.Alvitix.Management
Imports SELVILOR.Alvitix.Objects
' Objects and Management both hold a PublishedForm; this is the management one.
Imports PublishedForm = SELVILOR.Alvitix.Management.PublishedForm
Imports System.Reflection

Public Module ClassManagement

    ''' <summary>
    ''' One entry per class name and publish id; the namespace is not in the key, so all three
    ''' flavours share one assembly.
    ''' </summary>
    Private _assemblyCollection As New Dictionary(Of String, Reflection.Assembly)

    Public Function GetObjectInstance(formId As Integer, Optional publishId As Integer = 0) As Object
        Return GetClassInstance(formId, publishId, "Alvitix.Dynamic.Objects")
    End Function

    Public Function GetUIInstance(formId As Integer, Optional publishId As Integer = 0) As Object
        Return GetClassInstance(formId, publishId, "Alvitix.Dynamic.UI")
    End Function

    Public Function GetManagerInstance(formId As Integer, Optional publishId As Integer = 0) As IAlvitixManagerForm
        Return GetClassInstance(formId, publishId, "Alvitix.Dynamic.Management")
    End Function

    ''' <summary>
    ''' Valid only when the assembly's Alvitix.Dynamic.Verification class reports the same publish
    ''' id; any publishid of zero or less fails.
    ''' </summary>
    Private Function CheckAssemblyId(bin As System.Reflection.Assembly, classname As String, publishid As Integer) As Boolean
        Dim toReturn As Boolean = False
        If bin IsNot Nothing AndAlso publishid > 0 Then
            Dim ivf As AssemblyVerification = TryCast(CreateInstance(bin, classname, "Alvitix.Dynamic.Verification"), AssemblyVerification)
            If ivf IsNot Nothing Then
                toReturn = ivf.GetPublishId = publishid
            End If
        End If
        Return toReturn
    End Function

    Private Function GetClassInstance(formId As Integer, publishId As Integer, namespaceName As String) As Object
        ' A publishId of 0 means the latest published configuration for the form.
        If publishId = 0 Then publishId = PublishedForm.GetLastPublishedConfigId(formId)
        Dim ClassName As String = Tools.GetClassName(formId, publishId)
        Dim assemblyIdentifier As String = GetAssemblyIdentifier(ClassName, publishId)
        Dim assemblyKey As String = assemblyIdentifier
        Dim assembly As Assembly = Nothing

        If _assemblyCollection.ContainsKey(assemblyKey) Then
            assembly = _assemblyCollection(assemblyKey)
            ' A cached assembly is re-verified on every call and ignored if the check fails.
            If Not CheckAssemblyId(assembly, ClassName, publishId) Then
                assembly = Nothing
            End If
        End If

        If assembly Is Nothing Then
            Dim DllName As String = Tools.GetAssemblyFullPath(ClassName)

            If System.IO.File.Exists(DllName) Then
                assembly = Assembly.LoadFrom(DllName)

                ' A DLL on disk is cached only after it verifies, so a stale build is never
                ' stored.
                If CheckAssemblyId(assembly, ClassName, publishId) Then
                    CacheCompiledAssembly(assembly, ClassName, publishId)
                Else
                    assembly = Nothing
                End If
            End If
        End If

        If assembly Is Nothing Then
            ' Building happens only when neither the cache nor disk gave a verified assembly.
            Build.BuildForm(formId, publishId)
        End If

        ' After a build, an instance is created only if the cache now holds this key; otherwise
        ' Nothing is returned.
        If assembly IsNot Nothing OrElse _assemblyCollection.ContainsKey(assemblyKey) Then
            If assembly Is Nothing Then
                assembly = _assemblyCollection(assemblyKey)
            End If
            Return CreateInstance(assembly, ClassName, namespaceName)
        Else
            Return Nothing
        End If
    End Function

    Private Function GetAssemblyIdentifier(className As String, publishId As Integer) As String
        ' For example, class "Invoice" with publish id 7 gives the key "invoice.7".
        Return $"{className.ToLower}.{publishId}"
    End Function

    ''' <summary>
    ''' A blank class name gives Nothing; otherwise the name is qualified with the namespace, e.g.
    ''' "Alvitix.Dynamic.UI.Invoice".
    ''' </summary>
    Private Function CreateInstance(oAssembly As Assembly, className As String, namespaceName As String) As Object
        If String.IsNullOrWhiteSpace(className) Then
            Return Nothing
        ElseIf String.IsNullOrWhiteSpace(namespaceName) Then
            Return oAssembly.CreateInstance(className)
        Else
            Return oAssembly.CreateInstance($"{namespaceName}.{className}")
        End If
    End Function

    Friend Sub CacheCompiledAssembly(bin As System.Reflection.Assembly, classname As String, publishid As Integer)
        If bin IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(classname) Then
            Dim assemblyKey As String = GetAssemblyIdentifier(classname, publishid)
            ' An existing entry for the same key is replaced.
            If _assemblyCollection.ContainsKey(assemblyKey) Then
                _assemblyCollection(assemblyKey) = bin
            Else
                _assemblyCollection.Add(assemblyKey, bin)
            End If
        End If
    End Sub

End Module
