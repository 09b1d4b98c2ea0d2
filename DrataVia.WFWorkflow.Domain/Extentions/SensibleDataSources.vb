' Gathers the sensible data sources exported for composition and hands them out from one shared
' array. Composition happens once, in the constructor of the nested provider that the shared field
' creates on first use of the class. The catalog is built from the folder holding this assembly,
' and a type-load failure is rethrown as a single exception that describes each failing part.
' GetSources then reads that array.
Imports System.ComponentModel.Composition
Imports WF = DrataVia.WFWorkflow.Objects
Imports System.ComponentModel.Composition.Hosting
Imports System.Reflection
Imports System.Text

Namespace Extentions
''' <summary>
''' Get a list of all sensible data sources in the project
''' </summary>
Public Class SensibleDataSources

    Public NotInheritable Class SensibleDataProviders

        <ImportMany()> _
        Public Property Sources() As DrataVia.WFWorkflow.Objects.SensibleDataSource()

        Public Sub New()

            Try
                Using catalog As New AggregateCatalog()

                    ' The folder passed to the helper is the one containing this assembly, found
                    ' by converting its code base URI to a local path.
                    Dim dllLocation As String = System.IO.Path.GetDirectoryName(New Uri( _
                     GetType(SensibleDataSources).Assembly.EscapedCodeBase _
                    ).LocalPath)

                    catalog.Catalogs.Add(DrataVia.Library.MEFHelper.BinCatalog(dllLocation))

                    Dim Providers As New CompositionContainer(catalog)
                    AttributedModelServices.ComposeParts(Providers, Me)

                End Using
            Catch reflectionEx As ReflectionTypeLoadException

                Dim builder As New StringBuilder()
                builder.AppendLine()
                builder.AppendLine("Error searching libraries for Lorvavex sensible data values!")
                builder.AppendLine("Error caught when loading the library information.")
                builder.AppendLine("Error details --->")

                For Each reflectError As Type In reflectionEx.Types
                    If reflectError IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(reflectError.ToString()) Then builder.AppendLine(String.Format("Type Info : {0}", reflectError.ToString()))
                Next

                ' Each loader exception adds its message and its full text; entries that are
                ' Nothing or have blank messages are left out.
                For Each loaderEx As Exception In reflectionEx.LoaderExceptions
                    If loaderEx IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(loaderEx.Message) Then
                        builder.AppendLine(String.Format("Exception message : {0}", loaderEx.Message))
                        builder.AppendLine(String.Format("Exception details : {0}", loaderEx.ToString()))
                    End If
                Next

                builder.AppendLine("--- End of  details ---")

                ' Only ReflectionTypeLoadException is caught here; any other composition error
                ' leaves the constructor unchanged.
                Throw New Exception(builder.ToString())

            End Try


        End Sub

    End Class

    Private Shared allSources As New SensibleDataProviders()

    Public Shared Function GetSources() As DrataVia.WFWorkflow.Objects.SensibleDataSource()

        If allSources Is Nothing OrElse allSources.Sources.Count = 0 Then
            Return Nothing
        Else
            Return allSources.Sources
        End If

    End Function

End Class
End Namespace
