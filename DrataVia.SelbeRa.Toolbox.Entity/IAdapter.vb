' Declares the data-access contract around value objects. It covers a connection alias and the
' value object type to work with. It runs commands that return nothing, one item or a
' ValueObjectList. It offers key-based save, get and delete, full and parent-filtered listing, and
' lookup of command text by key.
Imports DrataVia.DataAccess.Controls.DACommand

Public Interface IAdapter

#Region "Properties"
    Property ConnectionAlias As String
#End Region

#Region "Methods"
    Sub SetValueObjectType(objType As Type)
    Sub Execute(Command As DrataVia.DataAccess.Controls.DACommand)
    Function GetItemByCommand(ByVal Command As DrataVia.DataAccess.Controls.DACommand) As IValueObject
    Function GetListByCommand(ByVal Command As DrataVia.DataAccess.Controls.DACommand) As ValueObjectList
    Function ListByFormParentID(ByVal ParentGUID As String) As ValueObjectList
    Function GetListBySQL(ByVal CommandText As String) As ValueObjectList
    Function Save(Item As IValueObject) As IValueObject
    Function DeleteByPK(Item As IValueObject) As Boolean
    Function GetByPK(Item As IValueObject) As IValueObject
    Function List() As ValueObjectList
    Function CloneValueObject() As IValueObject
    Function GetCommandText(ByVal Key As String) As String

#End Region

End Interface
