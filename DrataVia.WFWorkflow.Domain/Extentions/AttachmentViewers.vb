' Finds the attachment viewers exported for composition and looks one up by its identifier.
' Composition runs once, in the constructor of the nested provider, which the shared field creates
' on first use of the class. The provider scans the folder of the assembly that defines the viewer
' type and reports any type-load failure as one exception with the details as text. GetViewer then
' searches the imported array without composing again.
Imports System.ComponentModel.Composition
Imports WF = DrataVia.WFWorkflow.Objects
Imports System.ComponentModel.Composition.Hosting
Imports System.Reflection
Imports System.Text

Namespace Extentions
''' <summary>
''' This class loads up all attachment viewers that have been imported into the project
''' </summary>
Public Class AttachmentViewers

    Public NotInheritable Class AttViewerProviders

        <ImportMany()>
        Public Property Columns() As WF.ModuleAttachmentViewer()

        Public Sub New()

            Try
                Using catalog As New AggregateCatalog()

                    ' The directory comes from the assembly that defines the viewer type, not from
                    ' this class, and DirectoryCatalog reads the .dll files found there.
                    Dim dllLocation As String = System.IO.Path.GetDirectoryName(New Uri( _
                    GetType(WF.ModuleAttachmentViewer).Assembly.EscapedCodeBase _
                   ).LocalPath)

                    catalog.Catalogs.Add(New DirectoryCatalog(dllLocation))

                    Dim Providers As New CompositionContainer(catalog)
                    AttributedModelServices.ComposeParts(Providers, Me)

                End Using
            Catch reflectionEx As ReflectionTypeLoadException

                Dim builder As New StringBuilder()
                builder.AppendLine()
                builder.AppendLine("Error searching libraries for Lorvavex attachment viewers!")
                builder.AppendLine("Error caught when loading the library information.")
                builder.AppendLine("Error details --->")

                For Each reflectError As Type In reflectionEx.Types
                    If reflectError IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(reflectError.ToString()) Then builder.AppendLine(String.Format("Type Info : {0}", reflectError.ToString()))
                Next

                For Each loaderEx As Exception In reflectionEx.LoaderExceptions
                    If loaderEx IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(loaderEx.Message) Then
                        builder.AppendLine(String.Format("Exception message : {0}", loaderEx.Message))
                        builder.AppendLine(String.Format("Exception details : {0}", loaderEx.ToString()))
                    End If
                Next

                builder.AppendLine("--- End of  details ---")

                Throw New Exception(builder.ToString())

            End Try


        End Sub

    End Class

    Private Shared allViewers As New AttViewerProviders()

    Public Shared Function GetViewer(ByVal identifier As String) As WF.ModuleAttachmentViewer
        ' Matching is ordinal and ignores case, so "PDF" and "pdf" find the same viewer; when
        ' several viewers share an identifier the first in import order wins, and no match gives
        ' Nothing.
        Return (From colum In allViewers.Columns Where colum.Identifier.Equals(identifier, StringComparison.OrdinalIgnoreCase)).Select(Function(i) i).FirstOrDefault()
    End Function

End Class
End Namespace
