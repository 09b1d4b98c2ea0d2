''' <summary>
''' Thrown when a property marked required is empty
''' </summary>
<Serializable>
Public Class RequiredException
    Inherits Exception
    Public ReadOnly Property PropertyName As String
    Public ReadOnly Property PropertyValue As String
    Private _Message As String
    ''' <summary>
    ''' Only the three-argument and deserialization constructors set _Message. The base Exception
    ''' is never given the message.
    ''' </summary>
    Public Overrides ReadOnly Property Message As String
        Get
            Return _Message
        End Get
    End Property
    Public Sub New(Message As String, FieldName As String, FieldValue As String)
        Me.PropertyName = FieldName
        Me.PropertyValue = FieldValue
        Me._Message = Message
    End Sub
    ''' <summary>
    ''' The runtime calls this when deserializing. It reads the base Exception state and the
    ''' message and property values from info.
    ''' </summary>
    Public Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
        Me._Message = info.GetString("RequiredMessage")
        Me.PropertyName = info.GetString("RequiredPropertyName")
        Me.PropertyValue = info.GetString("RequiredPropertyValue")
    End Sub
    Public Overrides Sub GetObjectData(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
        MyBase.GetObjectData(info, context)
        info.AddValue("RequiredMessage", Me._Message)
        info.AddValue("RequiredPropertyName", Me.PropertyName)
        info.AddValue("RequiredPropertyValue", Me.PropertyValue)
    End Sub
End Class

''' <summary>
''' Thrown when a property marked unique already exists in the database
''' </summary>
<Serializable>
Public Class UniqueException
    Inherits RequiredException
    ''' <summary>
    ''' This derives from RequiredException, so a Catch for RequiredException also catches it.
    ''' Put a Catch for UniqueException first to tell the two apart.
    ''' </summary>
    Public Sub New(Message As String, FieldName As String, FieldValue As String)
        MyBase.New(Message, FieldName, FieldValue)
    End Sub
    Public Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub
End Class
