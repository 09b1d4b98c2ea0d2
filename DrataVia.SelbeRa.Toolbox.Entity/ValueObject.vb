' Base record type whose public properties are written and read by name through reflection.
' SetProperty converts each incoming value to the property's type. Values for fields named by a
' subclass's non-public SensibleProperties property go through Library.Encryption.Encrypt unless
' they already start with the marker prefix. The empty flag is cleared once a non-default value is
' set on any property other than GUID. Clear resets every public property to a type default and
' raises the flag again.
Imports System.ComponentModel

<Serializable()>
Public Class ValueObject
  Implements IValueObject

  Private blnIsEmpty As Boolean

  ''' <summary>
  ''' Filled on the first read of SensibleFields and reused afterwards, so later changes to
  ''' SensibleProperties are not seen.
  ''' </summary>
  Private _sensibleFields As List(Of String) = Nothing
  Public ReadOnly Property SensibleFields As IEnumerable(Of String)
    Get
      If _sensibleFields Is Nothing Then
        _sensibleFields = New List(Of String)
        ' Subclasses without a non-public instance SensibleProperties property get an empty list;
        ' when present, its value is cast to IEnumerable and blank entries are dropped.
        Dim pProp As Reflection.PropertyInfo = Me.GetType().GetProperty("SensibleProperties", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        If pProp IsNot Nothing Then
          Dim oSensibleFields As Object = pProp.GetValue(Me)
          For Each FieldAttributeValue As Object In DirectCast(oSensibleFields, IEnumerable)
            If Not String.IsNullOrWhiteSpace(FieldAttributeValue) Then
              _sensibleFields.Add(FieldAttributeValue)
            End If
          Next
        End If
      End If
      Return _sensibleFields
    End Get
  End Property

  Public Sub Clear() Implements IValueObject.Clear
    Dim oProps As Reflection.PropertyInfo() = Me.GetType().GetProperties()
    For idx As Integer = 0 To oProps.Length - 1
      ' Strings become empty, Guid properties get a brand new Guid, and types outside
      ' GetPrimitive's list get Nothing.
      Dim bp As Object = GetPrimitive(oProps(idx).PropertyType)
      oProps(idx).SetValue(Me, bp, Nothing)
    Next
    blnIsEmpty = True
  End Sub

  Public Sub SetProperty(PropertyName As String, Value As Object) Implements IValueObject.SetProperty
    ' Nothing and blank values are skipped, so the literal token %%EMPTY%% is the only way to
    ' store an empty string.
    If Not String.IsNullOrWhiteSpace(Value) Then
      Try
        If CStr(Value).Equals("%%EMPTY%%", StringComparison.InvariantCultureIgnoreCase) Then
          Value = String.Empty
        End If
        ' An unknown property name or a failed conversion throws, and the empty Catch swallows it,
        ' leaving the property unchanged.
        Value = Convert.ChangeType(Value, Me.GetType().GetProperty(PropertyName).PropertyType)
        If SensibleFields.Contains(PropertyName) AndAlso Not String.IsNullOrWhiteSpace(Value) Then
          Dim sSensible As String = Value.ToString
          ' Values already starting with !@9! are stored unchanged; all others are passed through
          ' Encrypt first.
          If Not sSensible.StartsWith("!@9!") Then
            sSensible = Library.Encryption.Encrypt(sSensible, True)
          End If
          Me.GetType().GetProperty(PropertyName).SetValue(Me, sSensible, Nothing)
        Else
          Me.GetType().GetProperty(PropertyName).SetValue(Me, Value, Nothing)
        End If
      Catch ex As Exception
      End Try
    End If
    ' Setting an Int32 to 0 leaves the flag unchanged, while setting it to 5 clears it; a property
    ' named GUID (in any case) never clears it.
    If Value IsNot Nothing AndAlso Value.CompareTo(GetPrimitive(Value.GetType)) <> 0 AndAlso PropertyName.ToUpper <> "GUID" Then
      blnIsEmpty = False
    End If
  End Sub

  Private Shared Function GetPrimitive(objType As Type) As Object
    If objType Is GetType(System.Guid) Then
      Return Guid.NewGuid()
    End If
    Select Case Type.GetTypeCode(objType)
      Case TypeCode.String
        Return New String("")
      Case TypeCode.Int64
        Return New Int64()
      Case TypeCode.DateTime
        Return New DateTime()
      Case TypeCode.Boolean
        Return New [Boolean]()
      Case TypeCode.Int16
        Return New Int16()
      Case TypeCode.Int32
        Return New Int32()
      Case TypeCode.Decimal
        Return New [Decimal]()
      Case TypeCode.Double
        Return New [Double]()
      Case TypeCode.SByte
        Return New SByte()
      Case TypeCode.Byte
        Return New Byte()
      Case TypeCode.Char
        Return New Char()
      Case TypeCode.Single
        Return New [Single]()
      Case TypeCode.UInt16
        Return New UInt16()
      Case TypeCode.UInt32
        Return New UInt32()
      Case TypeCode.UInt64
        Return New UInt64()
      Case Else
        Return Nothing
    End Select
  End Function

  Public Function Clone() As Object Implements IValueObject.Clone
    ' Builds a fresh instance of the runtime type through its parameterless constructor, so no
    ' property values are carried over.
    Return Me.GetType().Assembly.CreateInstance(Me.GetType().FullName)
  End Function

  Public Sub Dispose() Implements IValueObject.Dispose
    GC.SuppressFinalize(Me)
  End Sub

  Public Function IsEmpty() As Boolean Implements IValueObject.IsEmpty
    Return blnIsEmpty
  End Function

  Public Function GetProperty(PropertyName As String) As Object Implements IValueObject.GetProperty
    Return Me.GetType().GetProperty(PropertyName).GetValue(Me, Nothing)
  End Function
End Class
