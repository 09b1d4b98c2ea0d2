Imports Lorvavex.Forms.Engine.Configuration
Imports Lorvavex.Forms.Engine.FormsCompiler
Imports Lorvavex.Forms.Objects
Imports Lorvavex.Forms.Toolbox
Imports DrataVia.Library
Imports DrataVia.Monitoring
Imports DrataVia.Objects
Imports DrataVia.ValdaRex.PortalCore
Imports System.Text
Imports Lorvavex.Forms.Management
Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.Management.Settings

Namespace Compatibility

    ''' <summary>
    ''' Classe destinada a validação dos cadastros de exportação de documentos com as funções de scripts
    ''' </summary>
    Public Module Export

        ''' <summary>
        ''' Verifica se os campos obrigatórios estão marcados corretamente, caso não, cria os campos compatíveis necessários para
        ''' aproveitar a chamada das funções anteriores a harmonização da V750
        ''' </summary>
        ''' <param name="publishForm">Objeto <see cref="PublishedForm"/> a ter o cadastro de exportação avaliado</param>
        Public Sub CheckExportCompatibleElements(ByVal publishForm As Objects.PublishedForm)

            Try

                ' The setting defaults to True, so the procedures are created unless
                ' "Lorvavex.Forms.KeepCompatibleConfigurations" is explicitly set to false.
                Dim keepMigrationConfig As Boolean = DrataVia.Library.Settings.GetSetting(Of Boolean)("Lorvavex.Forms.KeepCompatibleConfigurations", True)

                If Not keepMigrationConfig Then
                    Return
                End If

                CreateCompatibleProcedures(publishForm)

            Catch ex As Exception
                ' Any failure, including the SQL run, is logged as an event and swallowed, so
                ' callers never get an exception from this routine.
                Events.Raise(EventTypes.Error, "Forms.CompatibleScripts", ex.ToString(), EventCodes.GeneralError, Nothing)
            End Try

        End Sub

        ''' <summary>
        ''' Cria os procedimentos necessários para execução de operações alinhadas com o processamento padrão realizado a partir da V750
        ''' </summary>
        ''' <param name="publishForm">Objeto <see cref="PublishedForm"/> a ter o cadastro de exportação avaliado</param>
        Private Sub CreateCompatibleProcedures(ByVal publishForm As Objects.PublishedForm)

            ' These defaults are used when no field of the form is flagged as that key column. A
            ' flagged field's Apelido replaces the default.
            Dim idField As String = "Id"
            Dim guidField As String = "GUID"
            Dim userIdField As String = "ZUserId"
            Dim parentGUIDField As String = "ParentGUID"

            Dim sbFieldNames As New StringBuilder
            Dim sbFieldVariables As New StringBuilder
            Dim sbFieldsDeclaration As New StringBuilder
            Dim sbFieldUpdates As New StringBuilder

            ' Key fields are kept out of the lists. Every other field is added to all four lists
            ' in the same order, so names, variables, declarations and updates line up by
            ' position.
            For Each controlField As Structs.ControlConfig In ConfigurationManager.GetFieldsConfiguration(publishForm, True)

                If controlField.IsIdField Then
                    idField = controlField.Apelido
                ElseIf controlField.IsGUIDField Then
                    guidField = controlField.Apelido
                ElseIf controlField.IsUserIdField Then
                    userIdField = controlField.Apelido
                ElseIf controlField.IsParentGUIDField Then
                    parentGUIDField = controlField.Apelido
                Else

                    ' A separator is written before every item except the first, so no list ends
                    ' with a comma. For example, fields A and B give "A, B", "@A, @B" and "A=@A,
                    ' B=@B".
                    If sbFieldNames.Length > 0 Then
                        sbFieldNames.Append(", ")
                        sbFieldVariables.Append(", ")
                        ' Declarations put one parameter per line.
                        sbFieldsDeclaration.AppendLine(",")
                        sbFieldUpdates.Append(", ")
                    End If

                    sbFieldNames.Append(controlField.Apelido)
                    sbFieldVariables.Append(String.Format("@{0}", controlField.Apelido))
                    sbFieldsDeclaration.Append($"    @{controlField.Apelido} {GetDBType(controlField)}")
                    sbFieldUpdates.Append($"{controlField.Apelido}=@{controlField.Apelido}")

                End If

            Next

            ' The template is filled by plain text replacement. Every %%...%% placeholder it uses
            ' must be listed below.
            Dim deleteProcContent As String = FormsCompiler.ResourceReader.ReadResourceContent("delScript.res")

            deleteProcContent = deleteProcContent.Replace("%%TABLEALIAS%%", publishForm.Apelido)
            deleteProcContent = deleteProcContent.Replace("%%IDFIELDNAME%%", idField)
            deleteProcContent = deleteProcContent.Replace("%%GUIDFIELDNAME%%", guidField)
            deleteProcContent = deleteProcContent.Replace("%%USERIDFIELDNAME%%", userIdField)
            deleteProcContent = deleteProcContent.Replace("%%PARENTGUIDFIELDNAME%%", parentGUIDField)
            deleteProcContent = deleteProcContent.Replace("%%FIELDNAMES%%", sbFieldNames.ToString())
            deleteProcContent = deleteProcContent.Replace("%%FIELDVARIABLES%%", sbFieldVariables.ToString())
            deleteProcContent = deleteProcContent.Replace("%%FIELDSDECLARATION%%", sbFieldsDeclaration.ToString())
            deleteProcContent = deleteProcContent.Replace("%%FIELDUPDATES%%", sbFieldUpdates.ToString())

            ' The whole filled script is run in one call on the "SelbeRa" connection.
            DataTools.ExecuteSQL(deleteProcContent.ToString(), "SelbeRa")

        End Sub

        ''' <summary>
        ''' Retorna, de acordo com o campo informado, o tipo de dado correspondente no DB
        ''' </summary>
        ''' <param name="field">Objeto <see cref="Structs.ControlConfig"/> a ter suas informações de tipo retornadas</param>
        ''' <returns>
        ''' Nome do tipo do campo de dados
        ''' </returns>
        Private Function GetDBType(ByVal field As Structs.ControlConfig) As String

            Dim retType As String = FormsCompiler.DatabaseTools.GetDBType(field.DBType, field.Sensivel)

            ' Only nVarChar and sensitive fields get a length suffix. For example, a size of 500
            ' gives "nVarChar (500)", and any size above 2000, such as 4000, gives "nVarChar
            ' (MAX)".
            If retType = "nVarChar" OrElse field.Sensivel Then

                Dim fieldSize As Int32 = FormsCompiler.DatabaseTools.GetDBSize(field.DBType, field.DBMaxLenght, field.Sensivel)

                If fieldSize > 2000 Then
                    retType = $"{retType} (MAX)"
                Else
                    retType = $"{retType} ({fieldSize})"
                End If
            End If

            Return retType
        End Function

    End Module

End Namespace
