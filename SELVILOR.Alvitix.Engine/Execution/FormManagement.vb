' Wraps a per-form item manager from ClassManagement and passes create, read, update, delete,
' listing and value access straight to it, while building each form's field list and mobile
' definition itself from the last published configuration. The constructor stores the form id and
' looks up the manager once, and every forwarding member then uses that stored manager. IsLoaded
' reports whether that lookup returned a manager. GetFormFields and GetDefinition read only the
' form id and the fields passed in, not the manager.
Imports System.IO
Imports SELVILOR.Alvitix.Objects

Namespace Execution

    Public Class FormManagement
        Implements IAlvitixEngine

        Private itemManager As IAlvitixManagerForm
        Private _formId As Integer

        Public Sub New(ByVal formId As Integer)
            ' Passes 0 as the publish id to the two-argument constructor.
            Me.New(formId, 0)
        End Sub

        Public Sub New(ByVal pformId As Integer, ByVal publishId As Integer)
            Me._formId = pformId
            ' The lookup can leave the manager as Nothing, which IsLoaded reports; the forwarding
            ' members call it without a check, so callers should test IsLoaded first.
            itemManager = ClassManagement.GetManagerInstance(_formId, publishId)
        End Sub

        Public Function Create(ByVal itemInfo As SELVILOR.Alvitix.Objects.DBBaseObject) As Integer Implements IAlvitixEngine.Create
            Return itemManager.Create(itemInfo)
        End Function

        Public Sub Delete(ByVal itemId As Integer) Implements IAlvitixEngine.Delete
            itemManager.Delete(itemId)
        End Sub
        Public Function GetInfo(ByVal itemId As Integer) As SELVILOR.Alvitix.Objects.DBBaseObject Implements IAlvitixEngine.GetInfo
            Return itemManager.GetInfo(itemId)
        End Function
        Public Function GetObject() As SELVILOR.Alvitix.Objects.DBBaseObject Implements IAlvitixEngine.GetObject
            Return itemManager.GetObject()
        End Function
        Public Function GetObject(ByVal pkValue As Integer, ByVal fields As IEnumerable(Of FormField), ByVal values As Dictionary(Of String, Object)) As SELVILOR.Alvitix.Objects.DBBaseObject Implements IAlvitixEngine.GetObject
            ' The manager's overload takes the values before the fields, so the two arguments are
            ' passed in swapped order here.
            Return itemManager.GetObject(pkValue, values, fields)
        End Function

        Public Function ItemType() As System.Type Implements IAlvitixEngine.ItemType
            Return itemManager.ItemType()
        End Function

        Public ReadOnly Property IsLoaded() As Boolean Implements IAlvitixEngine.IsLoaded
            Get
                Return (Not (itemManager Is Nothing))
            End Get

        End Property

        Public Function List() As IEnumerable(Of DBBaseObject) Implements IAlvitixEngine.List
            Return itemManager.List()
        End Function

        Public Sub Update(ByVal itemInfo As SELVILOR.Alvitix.Objects.DBBaseObject) Implements IAlvitixEngine.Update
            itemManager.Update(itemInfo)
        End Sub
        Public Function GetFormFields() As IEnumerable(Of FormField) Implements IAlvitixEngine.GetFormFields
            ' The published configuration is found by form id alone, whatever publish id was used
            ' to get the manager.
            Dim publishedConfig = SELVILOR.Alvitix.Management.PublishedForm.GetLastPublishedConfig(Me._formId)

            Return SELVILOR.Alvitix.Management.FormField.ConvertToTypedFields(publishedConfig.Fields)
        End Function
        Public Function GetDefinition(ByVal formFields As IEnumerable(Of FormField)) As IEnumerable(Of Object) Implements IAlvitixEngine.GetDefinition
            Dim okButton As Boolean = False
            Dim ret As New List(Of Object)
            ' The top-level pass keeps ungrouped fields plus the group delimiters, sorted by
            ' Order; grouped fields are gathered under their delimiter further down instead of
            ' being listed here.
            For Each field In formFields.Where(Function(f) (String.IsNullOrWhiteSpace(f.GroupName)) OrElse f.[GetType]() Is GetType(GroupDelimeter)).[Select](Function(f) f).OrderBy(Function(f) f.Order)
                Dim fieldObject = field.GetMobileConfig

                ' A system field is shown only when its default value is not blank, and all other
                ' field kinds pass this check.
                If (TypeOf (field) IsNot SystemField) OrElse Not String.IsNullOrWhiteSpace(DirectCast(field, SystemField).DefaultValue) Then
                    If fieldObject IsNot Nothing Then
                        If field.[GetType]() Is GetType(ActionField) Then
                            ' A configured action field stands in for the OK button, so no default
                            ' one is added after the loop; the field itself is still added.
                            okButton = True
                        ElseIf field.[GetType]() Is GetType(GroupDelimeter) Then
                            Dim groupFields As New List(Of Object)
                            ' A group's members share the delimiter's GroupName, the delimiter
                            ' itself is left out by Id, and fields with no mobile config are
                            ' dropped.
                            For Each groupField In formFields.Where(Function(f) f.GroupName = field.GroupName And f.Id <> field.Id).[Select](Function(f) f).OrderBy(Function(f) f.Order)
                                Dim subField = groupField.GetMobileConfig
                                If subField IsNot Nothing Then
                                    groupFields.Add(subField)
                                End If
                            Next
                            ' The delimiter's mobile config must be a GroupObject, or DirectCast
                            ' throws.
                            DirectCast(fieldObject, GroupDelimeter.GroupObject).Fields = groupFields
                        End If
                        ret.Add(fieldObject)
                    End If
                End If
            Next
            ' The fallback OK action is built from Defaults and added after the sorted loop, so it
            ' always comes last in the list.
            If Not okButton Then
                Dim ok As New ActionField
                ok.ColumnName = Defaults.OKButtonValue
                ok.DefaultValue = Defaults.OKButtonValue
                ok.FormId = Me._formId
                ok.Id = -100
                ok.Name = Defaults.OKButtonValue
                ok.Order = 9999
                ok.Title = Defaults.OKButtonText
                ret.Add(ok.GetMobileConfig)
            End If
            Return ret
        End Function
        Public Function GetXMLData(ByVal loadedItem As SELVILOR.Alvitix.Objects.DBBaseObject) As String Implements IAlvitixEngine.GetXMLData
            Return itemManager.GetXMLData(loadedItem)
        End Function

        Public Function GetValue(ByVal itemInfo As SELVILOR.Alvitix.Objects.DBBaseObject, ByVal propertyName As String) As Object Implements IAlvitixEngine.GetValue
            Return itemManager.GetValue(itemInfo, propertyName)
        End Function

        Public Sub SetValue(ByRef itemInfo As SELVILOR.Alvitix.Objects.DBBaseObject, ByVal propertyName As String, ByVal value As Object) Implements IAlvitixEngine.SetValue
            itemManager.SetValue(itemInfo, propertyName, value)
        End Sub
    End Class
End Namespace
