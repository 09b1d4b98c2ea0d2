Imports System.ComponentModel.Composition
Imports System.ComponentModel.Composition.Hosting
Imports System.ComponentModel.Composition.Primitives

''' <summary>
''' Discovers MEF exports in the folder that holds this assembly (the site's bin), as
''' ContextProviders does. One container serves the whole process, so shared parts are created
''' once.
''' </summary>
Public NotInheritable Class MEFHelper

    Private Shared ReadOnly syncObj As New Object
    Private Shared _Container As CompositionContainer
    Private Shared ReadOnly _Lists As New Dictionary(Of Type, Object)

    Private Sub New()
    End Sub

    Private Shared ReadOnly Property Container As CompositionContainer
        Get
            If _Container Is Nothing Then
                SyncLock syncObj
                    If _Container Is Nothing Then
                        Dim dir As String = System.IO.Path.GetDirectoryName(New Uri(GetType(MEFHelper).Assembly.EscapedCodeBase).LocalPath)
                        _Container = New CompositionContainer(BinCatalog(dir))
                    End If
                End SyncLock
            End If
            Return _Container
        End Get
    End Property

    ''' <summary>
    ''' The exports of every assembly in the folder. An assembly with types that its runtime can't
    ''' load (Mono's System.Web has no health-monitoring events), or whose attributes it can't read,
    ''' gives the exports of its other types.
    ''' </summary>
    Public Shared Function BinCatalog(dir As String) As ComposablePartCatalog
        Dim catalog As New AggregateCatalog()
        For Each file As String In System.IO.Directory.GetFiles(dir, "*.dll")
            Try
                Dim asm As Reflection.Assembly = Reflection.Assembly.LoadFrom(file)
                Dim types As IEnumerable(Of Type)
                Try
                    types = asm.GetTypes()
                Catch ex As Reflection.ReflectionTypeLoadException
                    types = ex.Types
                End Try
                catalog.Catalogs.Add(New TypeCatalog(types.Where(AddressOf Loads)))
            Catch ex As BadImageFormatException
            End Try
        Next
        Return catalog
    End Function

    ''' <summary>
    ''' A type whose members and attributes the runtime can read.
    ''' </summary>
    Private Shared Function Loads(t As Type) As Boolean
        If t Is Nothing Then Return False
        Try
            t.GetCustomAttributes(False)
            For Each member As Reflection.MemberInfo In t.GetMembers(Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Static)
                member.GetCustomAttributes(False)
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Every export of T found in the bin folder. With useCache the first list found for T is kept
    ''' and returned again on later calls.
    ''' </summary>
    Public Shared Function List(Of T)(Optional useCache As Boolean = False) As IEnumerable(Of T)
        If useCache Then
            SyncLock syncObj
                If _Lists.ContainsKey(GetType(T)) Then Return CType(_Lists(GetType(T)), IEnumerable(Of T))
            End SyncLock
        End If

        Dim result As IEnumerable(Of T) = Container.GetExportedValues(Of T)().ToArray()

        If useCache Then
            SyncLock syncObj
                _Lists(GetType(T)) = result
            End SyncLock
        End If
        Return result
    End Function

    ''' <summary>
    ''' Fills the Import and ImportMany members of an existing object.
    ''' </summary>
    Public Shared Sub ComposeParts(part As Object)
        Container.ComposeParts(part)
    End Sub

End Class
