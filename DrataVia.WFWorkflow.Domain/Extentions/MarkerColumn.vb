' Collects the marker columns exported for composition and hands them out from a shared array. The
' nested provider composes itself when constructed, using a DirectoryCatalog over the folder that
' holds this assembly. It turns a ReflectionTypeLoadException into one exception whose message
' lists the loaded types and loader errors. GetColumns reads the provider that the shared field
' builds once.
Imports System.ComponentModel.Composition
Imports WF = DrataVia.WFWorkflow.Objects
Imports System.ComponentModel.Composition.Hosting
Imports System.Reflection
Imports System.Text

Namespace Extentions
''' <summary>
''' This class loads up all columns that have been imported into the project
''' </summary>
Public Class MarkerColumn

    Public NotInheritable Class MarkerColumnProviders

        <ImportMany()> _
        Public Property Columns() As WF.MarkerColumn()

        Public Sub New()

            Try
                Using catalog As New AggregateCatalog()

                    Dim dllLocation As String = System.IO.Path.GetDirectoryName(New Uri( _
                GetType(MarkerColumn).Assembly.EscapedCodeBase _
               ).LocalPath)

                    catalog.Catalogs.Add(New DirectoryCatalog(dllLocation))

                    Dim Providers As New CompositionContainer(catalog)
                    AttributedModelServices.ComposeParts(Providers, Me)

                End Using
            Catch reflectionEx As ReflectionTypeLoadException

                Dim builder As New StringBuilder()
                builder.AppendLine()
                builder.AppendLine("Error searching libraries for Lorvavex marker columns!")
                builder.AppendLine("Error caught when loading the library information.")
                builder.AppendLine("Error details --->")

                ' Types holds Nothing for each type that failed to load, so those entries are
                ' skipped and only the loaded types are listed.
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

    ''' <summary>
    ''' Built by the shared initializer on first use of the class, so an exception from the
    ''' constructor reaches the caller wrapped in a TypeInitializationException.
    ''' </summary>
    Private Shared allColumns As New MarkerColumnProviders()

    Public Shared Function GetColumns() As WF.MarkerColumn()

        ' An empty import returns Nothing rather than an empty array.
        If allColumns Is Nothing OrElse allColumns.Columns.Count = 0 Then
            Return Nothing
        Else
            Return allColumns.Columns
        End If

    End Function

End Class
End Namespace
