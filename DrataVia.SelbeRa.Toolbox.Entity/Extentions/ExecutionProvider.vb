' Finds every FormExecutionProvider implementation in the assemblies located in the folder of the
' assembly that defines FormExecutionProvider, using MEF composition, and hands them out as an
' array. The shared AttExecutionProviders instance is built once, when ExecutionProviders is first
' used, so the folder is scanned only once per application domain and the set does not change
' afterwards. GetProviders returns Nothing instead of an empty array, so callers must check for
' it. FormExecutionProvider carries InheritedExport, so any concrete subclass is exported without
' its own attribute.
Imports System
Imports DrataVia.Monitoring

Namespace Extentions

    Public Class ExecutionProviders

        ''' <summary>
        ''' Initialised with the type, so an exception while composing surfaces as a
        ''' TypeInitializationException on first access and leaves the type unusable afterwards.
        ''' </summary>
        Private Shared allProviders As New AttExecutionProviders

        Public Shared Function GetProviders() As DrataVia.SelbeRa.Toolbox.Entity.Extentions.FormExecutionProvider()
            If allProviders IsNot Nothing Then
                ' Nothing and an empty array both collapse to Nothing, so callers need only one
                ' check.
                If allProviders.Providers Is Nothing OrElse Not allProviders.Providers.Any() Then
                    Return Nothing
                End If
                Return allProviders.Providers
            End If
            Return Nothing
        End Function

        Public NotInheritable Class AttExecutionProviders
            Public Sub New()
                Try
                    Using catalog As New System.ComponentModel.Composition.Hosting.AggregateCatalog()
                        ' EscapedCodeBase is a file URI; going through Uri.LocalPath turns it into
                        ' a file-system path whose directory is then scanned.
                        Dim fi As New System.Uri(GetType(DrataVia.SelbeRa.Toolbox.Entity.Extentions.FormExecutionProvider).Assembly.EscapedCodeBase)
                        ' Get the current executing path
                        Dim path As String = System.IO.Path.GetDirectoryName(fi.LocalPath)

                        ' Add this data to the catalog
                        catalog.Catalogs.Add(New System.ComponentModel.Composition.Hosting.DirectoryCatalog(path))
                        ' Compose the parts
                        System.ComponentModel.Composition.AttributedModelServices.ComposeParts(New System.ComponentModel.Composition.Hosting.CompositionContainer(catalog), Me)
                    End Using
                Catch exc As System.Reflection.ReflectionTypeLoadException
                    ' Only type-load failures are rewritten; the text lists each non-null loaded
                    ' type and each loader exception, and the details reach the caller only as
                    ' this message.
                    Dim errorInfo As New System.Text.StringBuilder
                    errorInfo.AppendLine()
                    errorInfo.AppendLine("Error searching libraries for Lorvavex attachment columns!")
                    errorInfo.AppendLine("Error caught when loading the library information.")
                    errorInfo.AppendLine("Error details --->")
                    For Each exctp As Type In exc.Types
                        If exctp Is Nothing OrElse String.IsNullOrWhiteSpace(exctp.ToString) Then
                            Continue For
                        End If
                        errorInfo.AppendLine(String.Format("Type Info : {0}", exctp.ToString))
                    Next
                    For Each item As System.Exception In exc.LoaderExceptions
                        If item Is Nothing OrElse String.IsNullOrWhiteSpace(item.Message) Then
                            Continue For
                        End If
                        errorInfo.AppendLine(String.Format("Exception message : {0}", item.Message))
                        errorInfo.AppendLine(String.Format("Exception details : {0}", item.ToString))
                    Next
                    errorInfo.AppendLine("--- End of  details ---")
                    Throw New System.Exception(errorInfo.ToString)
                End Try
            End Sub

            ''' <summary>
            ''' ImportMany sets this to an array holding one instance per exported provider,
            ''' possibly empty.
            ''' </summary>
            <System.ComponentModel.Composition.ImportMany()> _
            Public Property Providers() As DrataVia.SelbeRa.Toolbox.Entity.Extentions.FormExecutionProvider()
        End Class

    End Class


    <Serializable, System.ComponentModel.Composition.InheritedExportAttribute()> _
    Public MustInherit Class FormExecutionProvider

        Public MustOverride Property Identifier() As String
        ''' <summary>
        ''' Providers run in ascending Order; Identifier appears in the warning logged when a
        ''' provider throws.
        ''' </summary>
        Public MustOverride Property Order() As Integer

        ''' <summary>
        ''' item is passed by reference, so a provider may replace the object the caller goes on to
        ''' use.
        ''' </summary>
        Public MustOverride Sub ProcessExecution(ByRef item As IValueObject, ByVal formAlias As String, ByVal moment As ExecutionMoment)

    End Class
End Namespace
