Imports System.Collections.Generic
Imports System.Linq
Imports SELVILOR.Alvitix.Objects

''' <summary>
''' Builds one combined create script for the form, runs it, then runs the drop script and
''' writes the description file.
''' </summary>
Public Module DatabaseCreation

    ''' <summary>
    '''     Create the database objects for the Form which is being published
    '''     by the live form processor module.
    ''' </summary>
    Public Sub CreateDatabase(formInfo As Form, fieldsInfo As IEnumerable(Of FormField))
        Dim sqlScript As String = String.Empty
        Dim fieldNames As New List(Of String)
        Dim compatibility As Boolean = formInfo.CompatibleFormat

        ' When the record id is calculated by the DB, the order in which fields are
        ' created makes no difference, but if the record id is calculated by the form
        '(form hidden field) we must ensure that the record id and the creator/version
        ' fields are the first ones in the table definition, otherwise meaningless ids
        ' may be generated.
        ' For safety, we will always create these fields first.

        ' Always create the additional form metadata fields.
        sqlScript &= DBFactory.CreateDatabaseFields(compatibility, formInfo.TableName)

        ' Add the form fields to the input script
        Dim currentFields = From f In fieldsInfo Where Not f.Delete Select f
        ' currentFields is a deferred query, so it is evaluated again when BuildProject
        ' enumerates it and reflects any Delete flags changed by then.
        sqlScript = sqlScript & DBFactory.CreateDbScript(currentFields)

        If formInfo.VersioningEnabled Then
            sqlScript = sqlScript & DBFactory.BuildRecordHistoryTable(formInfo.TableName)
        End If

        ' If the audit info should be stored in an external table
        ' build the audit table.
        If formInfo.AuditingEnabled AndAlso formInfo.AuditAsInternal = False Then
            ' Internal auditing adds no table here; only external auditing appends the audit
            ' table script.
            sqlScript &= DBFactory.BuildAuditTable(formInfo.TableName)
        End If

        ' Runs as one script in a fixed order: metadata fields, form fields, history table,
        ' audit table.
        DBFactory.ExecuteScript(sqlScript)

        Dim dropScript = DBFactory.BuildDropScript(formInfo.TableName, compatibility)

        ' Execute the script to drop the database objects.
        DBFactory.ExecuteScript(dropScript)

        ' Build the form's description file.
        BuildProject(formInfo, currentFields)
    End Sub

    ''' <summary>
    '''     Create a form's description file.
    ''' </summary>
    Private Sub BuildProject(formInfo As Form, formFields As IEnumerable(Of FormField))
        Dim projectFolder As String = Build.CreateSolutionFolderStructure(formInfo)
        DBFactory.CreateProjectFile(projectFolder, formInfo, formFields)
    End Sub
End Module
