' Gives access to one form's records through a CRUD class that is compiled at runtime. The
' constructor picks between the published version of the form and its live configuration, then
' builds the class name. It compiles the CRUD source only when that class is not yet compiled, and
' then creates the instance. Every other method passes its work to that instance, so none of them
' can run before the constructor has finished.
Imports System.Linq.Expressions
Imports Lorvavex.Forms.Engine.FormsCompiler
Imports Lorvavex.Forms.Interfaces

Namespace FormControl
    Public Class DataManager

        Public ReadOnly Property FormId As Integer
        Public ReadOnly Property InstanceId As Integer
        Public ReadOnly Property FormAlias As String
        Public ReadOnly Property Version As Integer
        Public ReadOnly Property ClassName As String
        Public ReadOnly Property DataCRUDClass As IDataCRUD

        Public Sub New(ByVal frmId As Integer, ByVal versionId As Integer)
            _FormId = frmId
            _Version = versionId
            ' A positive version reads the published form, which supplies both the alias and the
            ' source. Zero or a negative value takes the configuration branch instead, which
            ' generates the source and stores Version as 0, so -1 is recorded as 0 and InstanceId
            ' keeps its default.
            If Version > 0 Then
                Dim frm = Lorvavex.Forms.Management.PublishedForm.GetInfo(FormId, Version)
                _FormAlias = frm.Apelido
                _InstanceId = frm.InstanceId
                _ClassName = CompilerTools.GetClassName(FormAlias, Version, CompilerTools.ClassNameType.Generic)

                ' The compile check lets later DataManager objects for the same alias and version
                ' reuse the class that is already compiled.
                If Not CodeCompiler.IsCompiled(ClassName) Then
                    CodeCompiler.CompileCRUD(ClassName, frm.CRUDSource)
                End If
                _DataCRUDClass = CodeCompiler.CreateCRUDInstance(ClassName)
            Else

                Dim frmConfig = Management.FormConfigManager.GetInfo(frmId)

                _FormAlias = frmConfig.Apelido
                _Version = 0
                _ClassName = CompilerTools.GetClassName(FormAlias, Version, CompilerTools.ClassNameType.Generic)

                If Not CodeCompiler.IsCompiled(ClassName) Then
                    CodeCompiler.CompileCRUD(ClassName, CompilerTools.GenerateCRUDSource(frmConfig, 0))
                End If
                _DataCRUDClass = CodeCompiler.CreateCRUDInstance(ClassName)

            End If

        End Sub

        Public Function GetInfo(itemId As Integer) As IFormsDataObject
            Return DataCRUDClass.GetItem(itemId)
        End Function

        Public Function GetInfobyGUID(itemGUID As String) As IFormsDataObject
            Return DataCRUDClass.FindItem(Function(m) m.GUID = itemGUID)
        End Function

        Public Function ListChildren(parentGUID As String) As IEnumerable(Of IFormsDataObject)
            Return DataCRUDClass.ListChildren(parentGUID)
        End Function

        Public Function List() As IEnumerable(Of IFormsDataObject)
            ' ToArray runs the query at once, while GetBaseList returns the same query unexecuted
            ' so callers can add filters first.
            Return DataCRUDClass.List().ToArray
        End Function

        Public Function GetBaseList() As IQueryable(Of IFormsDataObject)
            Return DataCRUDClass.List()
        End Function

        Public Function ListDistinct(columnName As String) As IEnumerable(Of Object)
            ' A blank or null name returns Nothing rather than an empty sequence, so callers must
            ' check for it.
            If String.IsNullOrWhiteSpace(columnName) Then Return Nothing
            Return DataCRUDClass.ListDistinct(columnName).Select(Function(m) m)
        End Function

        Public Sub Save(itemId As Integer, properties As Dictionary(Of String, Object))
            Dim item As IFormsDataObject
            ' An id of 0 means a new object is created from ClassName, while any other id loads
            ' the existing item.
            If itemId <> 0 Then
                item = GetInfo(itemId)
            Else
                item = CodeCompiler.CreateObjectInstance(ClassName)
            End If
            If DrataVia.AccessManagement.AdvancedManagement.UserInfoManager.CurrentUser IsNot Nothing Then item.ZUserId = DrataVia.AccessManagement.AdvancedManagement.UserInfoManager.CurrentUser.Id
            If properties IsNot Nothing Then
                For Each keyName In properties.Keys
                    ' Keys with no matching public property are skipped silently, and a value of
                    ' the wrong type makes SetValue throw.
                    Dim prop = item.GetType().GetProperty(keyName)
                    If prop IsNot Nothing Then prop.SetValue(item, properties(keyName))
                Next
            End If
            DataCRUDClass.Save(item)
        End Sub
        Public Sub Save(ByVal baseobject As IFormsDataObject)
            DataCRUDClass.Save(baseobject)
        End Sub
        Public Sub Detach(ByRef entity As Lorvavex.Forms.Interfaces.IFormsDataObject)
            DataCRUDClass.Detach(entity)
        End Sub
        Public Sub Delete(itemId As Integer)
            DataCRUDClass.Delete(itemId)
        End Sub
    End Class
End Namespace
