' Base for theme providers that supply style and script resources, chosen by an admin flag.
' ResourceInfo holds one resource's text, type, source files and modification time.
' EmbeddedResourceInfo fills those from a resource embedded in an assembly, using the assembly
' file itself for the file name and time.
#Region " ThemeResourceProviderBase "
Imports System
Imports System.Collections.Generic
Imports System.Reflection
Imports System.IO
Imports System.ComponentModel.Composition

''' <summary>
''' InheritedExport lets MEF discover every subclass under this base type.
''' </summary>
<InheritedExport()>
Public MustInherit Class ThemeResourceProviderBase

    ' public methods
    Public Overridable Function GetStyles(ByVal admin As Boolean) As IEnumerable(Of ResourceInfo)
        ' The base returns Nothing rather than an empty sequence, and GetScripts does the same.
        Return Nothing
    End Function

    Public Overridable Function GetScripts(ByVal admin As Boolean) As IEnumerable(Of ResourceInfo)
        Return Nothing
    End Function

    Public Class ResourceInfo

        ' public properties
        Public Overridable Property LastModified As DateTime
        Public Overridable Property FileType As ResourceFileType
        Public Overridable Property Content As String
        Public Overridable Property Filenames As String()

        Public Enum ResourceFileType As Integer
            CssStylesheet = 0
            Javascript = 1
            LessStylesheet = 2
            TypeScript = 3
        End Enum

    End Class

    Public Class EmbeddedResourceInfo
        Inherits ResourceInfo

        Public Sub New(ByVal type As Type, ByVal name As String, filetype As ResourceInfo.ResourceFileType)
            Me.New(type.Assembly, name, filetype)
        End Sub
        Public Sub New(ByVal assembly As Assembly, ByVal name As String, filetype As ResourceInfo.ResourceFileType)
            Using stream As Stream = assembly.GetManifestResourceStream(name)
                MyBase.FileType = filetype
                ' Initialize filesize and date from assembly file
                Dim filename = New Uri(assembly.EscapedCodeBase).LocalPath
                Dim fi = New FileInfo(filename)

                If fi.Exists Then
                    Filenames = New String() {filename}
                    LastModified = fi.LastWriteTime
                End If

                ' A name missing from the manifest gives a Nothing stream, reported as
                ' KeyNotFoundException naming the resource and the assembly.
                If stream IsNot Nothing Then
                    Using reader As New StreamReader(stream)
                        MyBase.Content = reader.ReadToEnd()
                    End Using
                Else
                    Throw New KeyNotFoundException(String.Format("EmbeddedResource '{0}' not found at assembly '{1}'", name, assembly.FullName))
                End If
            End Using
        End Sub


    End Class


End Class
#End Region
