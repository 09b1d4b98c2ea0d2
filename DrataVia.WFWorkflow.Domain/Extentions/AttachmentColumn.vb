' Finds the attachment columns exported for composition and hands them out from one shared array.
' The nested provider composes itself in its constructor, against a catalog built for the folder
' that holds this assembly, which fills its ImportMany property. It rethrows a type-load failure
' as one exception that lists the failing types and loader messages. The shared field creates that
' provider once, on first use of the class, and GetColumns only reads it.
Imports System.ComponentModel.Composition
Imports WF = DrataVia.WFWorkflow.Objects
Imports System.ComponentModel.Composition.Hosting
Imports System.Reflection
Imports System.Text

Namespace Extentions
''' <summary>
''' This class loads up all columns that have been imported into the project
''' </summary>
Public Class AttachmentColumn

    Public NotInheritable Class AttColumnProviders

        <ImportMany()> _
        Public Property Columns() As WF.AttachmentColumn()

        Public Sub New()

            Try
                Using catalog As New AggregateCatalog()

                    ' EscapedCodeBase is a URI, so it is parsed and its LocalPath taken before the
                    ' file name is cut off, leaving the directory that is handed to the catalog
                    ' below.
                    Dim dllLocation As String = System.IO.Path.GetDirectoryName(New Uri( _
                          GetType(AttachmentColumn).Assembly.EscapedCodeBase _
                         ).LocalPath)

                    catalog.Catalogs.Add(DrataVia.Library.MEFHelper.BinCatalog(dllLocation))

                    Dim Providers As New CompositionContainer(catalog)
                    AttributedModelServices.ComposeParts(Providers, Me)

                End Using
            Catch reflectionEx As ReflectionTypeLoadException

                Dim builder As New StringBuilder()
                builder.AppendLine()
                builder.AppendLine("Error searching libraries for Lorvavex attachment columns!")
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

    Private Shared allColumns As New AttColumnProviders()

    Public Shared Function GetColumns() As WF.AttachmentColumn()

        ' No imported columns gives Nothing, not an empty array, so callers must check for
        ' Nothing; otherwise every call returns the same shared array.
        If allColumns Is Nothing OrElse allColumns.Columns.Count = 0 Then
            Return Nothing
        Else
            Return allColumns.Columns
        End If

    End Function

End Class
End Namespace
