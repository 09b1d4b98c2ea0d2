' Migrates one stored legacy form to the current configuration format. MigrateForm loads the
' form's configuration, makes sure its XML files exist and imports them, then republishes the form
' if it has a publication date. Each outcome, including a failed publish, comes back as a
' MigrationResult instead of an exception. On an unexpected exception it clears the configuration
' fields, asks FormConfigManager to roll the update back, and returns a generic migration error.
Imports DrataVia.AccessManagement
Imports DrataVia.AccessManagement.AdvancedManagement
Imports DrataVia.Objects
Imports Lorvavex.Forms.Objects
Imports Lorvavex.Forms.Structs
Imports Lorvavex.Forms.Management
Imports DrataVia.ValdaRex

Namespace Compatibility

    Public Module Migration

        Public Function MigrateForm(formId As Integer) As MigrationResult
            ' The label starts empty so the catch block can build its message even when loading
            ' the configuration throws.
            Dim errorReportListLabel = String.Empty
            Try
                Dim config As FormularioConfig = FormConfigManager.GetInfo(formId)
                errorReportListLabel = config.Titulo
                If Not XMLFiles.CheckExistsXMLFiles(config) Then
                    ' When the XML files are missing, the form is reported as failed without
                    ' attempting the import.
                    Return New MigrationResult With {.MigrationOK = False, .ErrorMessage = MngGlossary.GetText("errcfgnotfound"), .ConfigInfo = config}
                End If
                Dim imporResult As MigrationResult = XMLFiles.ImportXMLFiles(config)
                If imporResult.MigrationOK Then
                    ' Only forms with a publication date are recompiled. A form that imports but
                    ' fails to publish is reported as not migrated, with the compiler messages
                    ' sent to monitoring joined by "<br />".
                    If config.DataPublicacao IsNot Nothing Then
                        ' Publicar o formulário
                        Dim compileResult = FormsCompiler.CompilerTools.Publish(config, Nothing)
                        If Not compileResult.IsSuccess Then
                            Dim msg As String = String.Join("<br />", compileResult.ReturnMessages.Select(Function(r) r.Text))
                            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.PortalApplicationError, "Forms Import", msg)
                            imporResult.MigrationOK = False
                            imporResult.ErrorMessage = MngGlossary.GetText("errpublish")
                        End If
                    End If
                End If
                Return imporResult
            Catch ex As Exception
                ' The rollback has its own empty catch, so a failure there cannot hide the
                ' original exception, which is still logged and reported below.
                Try
                    Dim oConfig As FormularioConfig = FormConfigManager.GetInfo(formId)
                    oConfig.FormLayout = Nothing
                    oConfig.DataSources = Nothing
                    oConfig.Configuration = Nothing
                    oConfig.Editor = Nothing
                    oConfig.DataEdicao = Nothing
                    FormConfigManager.RollBackUpdate(oConfig)
                Catch
                End Try
                DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.PortalApplicationError, "Forms Migration", ex.ToString)
                ' The message identifies the form as title and id, for example "Contato[15]", or
                ' just "[15]" if the title was never read.
                Return New MigrationResult With {.MigrationOK = False, .ErrorMessage = String.Format(MngGlossary.GetText("errmigration"), $"{errorReportListLabel}[{formId}]")}
            End Try
        End Function

        Public Class MigrationResult

            Public Property MigrationOK As Boolean

            Public Property ErrorMessage As String

            Public Property Comment As String

            Public Property ConfigInfo As FormularioConfig

        End Class

    End Module

End Namespace
