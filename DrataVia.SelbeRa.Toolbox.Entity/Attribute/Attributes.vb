' Declares metadata attributes that code can read back through reflection. Six class-level
' attributes each hold one command text string. The other attributes go on properties and attach a
' field name, a control type string, a database type value, or a size, scale or precision number.
' The class-level types all implement ICommandText, so a consumer can treat them alike and tell
' them apart by Key. Every attribute here has AllowMultiple false and Inherited true, so a target
' carries at most one of each kind, and derived types see those placed on their bases when
' attributes are read with inheritance. NonSave, IsNotNull, IsPK and IsIdentity have no members;
' their meaning lies only in whether they are present.
Imports System.ComponentModel

Namespace Attribute

    ''' <summary>
    ''' Naglowek atrybutu wskazujacego procedure usuwania pola
    ''' </summary>
    <System.AttributeUsage(AttributeTargets.Class, AllowMultiple:=False, Inherited:=True)>
    Public Class ProcDelete
        Inherits System.Attribute
        Implements ICommandText

        ''' <summary>
        ''' Set once by the constructor; no setter exists, so the text cannot change after the
        ''' attribute instance is built.
        ''' </summary>
        Private strCommandText As String

        ''' <summary>
        ''' Attribute arguments must be compile-time constants, so the command text is fixed where
        ''' the attribute is applied to a class.
        ''' </summary>
        Public Sub New(ByVal CommandText As String)
            strCommandText = CommandText
        End Sub

        Public ReadOnly Property CommandText() As String Implements ICommandText.CommandText
            Get
                Return strCommandText
            End Get
        End Property

        ''' <summary>
        ''' Key comes from the runtime type, so it reads "ProcDelete" here, and a class derived from
        ''' this attribute would report its own name instead.
        ''' </summary>
        Public ReadOnly Property Key() As String Implements ICommandText.Key
            Get
                Return Me.GetType.Name
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Naglowek atrybutu wskazujacego procedure odczytania listy
    ''' </summary>
    <System.AttributeUsage(AttributeTargets.Class, AllowMultiple:=False, Inherited:=True)>
    Public Class ProcList
        Inherits System.Attribute
        Implements ICommandText

        ''' <summary>
        ''' Holds the command text exactly as written at the usage site, with no check for empty or
        ''' missing text.
        ''' </summary>
        Private strCommandText As String

        Public Sub New(ByVal CommandText As String)
            strCommandText = CommandText
        End Sub

        Public ReadOnly Property CommandText() As String Implements ICommandText.CommandText
            Get
                Return strCommandText
            End Get
        End Property

        ''' <summary>
        ''' Same type-name rule: Key is "ProcList", which keeps it distinct from the other four
        ''' fixed-key attributes in this file.
        ''' </summary>
        Public ReadOnly Property Key() As String Implements ICommandText.Key
            Get
                Return Me.GetType.Name
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Naglowek atrybutu wskazujacego procedure odczytania listy
    ''' </summary>
    <System.AttributeUsage(AttributeTargets.Class, AllowMultiple:=False, Inherited:=True)>
    Public Class ProcGetByParent
        Inherits System.Attribute
        Implements ICommandText

        ''' <summary>
        ''' Stored unchanged; the attribute does not validate or parse the command text.
        ''' </summary>
        Private strCommandText As String

        Public Sub New(ByVal CommandText As String)
            strCommandText = CommandText
        End Sub

        Public ReadOnly Property CommandText() As String Implements ICommandText.CommandText
            Get
                Return strCommandText
            End Get
        End Property

        ''' <summary>
        ''' Returns "ProcGetByParent", so lookups keyed on Key find this attribute under its class
        ''' name.
        ''' </summary>
        Public ReadOnly Property Key() As String Implements ICommandText.Key
            Get
                Return Me.GetType.Name
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Naglowek atrybutu wskazujacego procedure odczytania szczegolowych dannych
    ''' </summary>
    <System.AttributeUsage(AttributeTargets.Class, AllowMultiple:=False, Inherited:=True)>
    Public Class ProcGetInfo
        Inherits System.Attribute
        Implements ICommandText

        ''' <summary>
        ''' Command text for this attribute, exposed through ICommandText like the other command
        ''' attributes.
        ''' </summary>
        Private strCommandText As String

        Public Sub New(ByVal CommandText As String)
            strCommandText = CommandText
        End Sub

        Public ReadOnly Property CommandText() As String Implements ICommandText.CommandText
            Get
                Return strCommandText
            End Get
        End Property

        ''' <summary>
        ''' Returns "ProcGetInfo" by the same runtime type-name rule.
        ''' </summary>
        Public ReadOnly Property Key() As String Implements ICommandText.Key
            Get
                Return Me.GetType.Name
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Naglowek atrybutu wskazujacego procedure zapisu pola
    ''' </summary>
    <System.AttributeUsage(AttributeTargets.Class, AllowMultiple:=False, Inherited:=True)>
    Public Class ProcSave
        Inherits System.Attribute
        Implements ICommandText

        ''' <summary>
        ''' Command text stored without validation, readable only through the CommandText property.
        ''' </summary>
        Private strCommandText As String


        Public Sub New(ByVal CommandText As String)
            strCommandText = CommandText
        End Sub


        Public ReadOnly Property CommandText() As String Implements ICommandText.CommandText
            Get
                Return strCommandText
            End Get
        End Property

        ''' <summary>
        ''' Returns "ProcSave"; renaming this class would change the key consumers see.
        ''' </summary>
        Public ReadOnly Property Key() As String Implements ICommandText.Key
            Get
                Return Me.GetType.Name
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Naglowek atrybutu wskazujacego procedure generycznej
    ''' </summary>
    <System.AttributeUsage(AttributeTargets.Class, AllowMultiple:=False, Inherited:=True)>
    Public Class ProcGeneric
        Inherits System.Attribute
        Implements ICommandText

        ''' <summary>
        ''' Command text, returned unchanged by CommandText.
        ''' </summary>
        Private strCommandText As String
        ''' <summary>
        ''' Caller-chosen key; unlike the other command attributes, Key does not come from the type
        ''' name.
        ''' </summary>
        Private strKey As String

        ''' <summary>
        ''' The key comes first and the command text second. Both are String, so swapping them at a
        ''' usage site compiles and silently exchanges the two values.
        ''' </summary>
        Public Sub New(ByVal Key As String, ByVal CommandText As String)
            strCommandText = CommandText
            strKey = Key
        End Sub


        Public ReadOnly Property CommandText() As String Implements ICommandText.CommandText
            Get
                Return strCommandText
            End Get
        End Property

        ''' <summary>
        ''' Returns the caller's string, which can be any value, even one equal to another
        ''' attribute's type name. AllowMultiple false still limits a class to one ProcGeneric.
        ''' </summary>
        Public ReadOnly Property Key() As String Implements ICommandText.Key
            Get
                Return strKey
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Naglowek atrybutu wskazujacego nazwe pola w obiekcie bazowym
    ''' </summary>
    <System.AttributeUsage(AttributeTargets.Property, AllowMultiple:=False, Inherited:=True)>
    Public Class FieldName
        Inherits System.Attribute

        ''' <summary>
        ''' Field name attached to the decorated property, kept exactly as given.
        ''' </summary>
        Private strFieldName As String

        Public Sub New(ByVal FieldName As String)
            strFieldName = FieldName
        End Sub

        ''' <summary>
        ''' Read-only, so the mapping is fixed once the attribute is constructed.
        ''' </summary>
        Public ReadOnly Property FieldName() As String
            Get
                Return strFieldName
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Naglowek atrybutu wskazujacego typ pola w formatce
    ''' </summary>
    <System.AttributeUsage(AttributeTargets.Property, AllowMultiple:=False, Inherited:=True)>
    Public Class ControlType
        Inherits System.Attribute

        ''' <summary>
        ''' Free-form string; this type places no limits on which values are accepted.
        ''' </summary>
        Private strControlType As String

        Public Sub New(ByVal ControlType As String)
            strControlType = ControlType
        End Sub

        ''' <summary>
        ''' Returns the stored string unchanged.
        ''' </summary>
        Public ReadOnly Property ControlType() As String
            Get
                Return strControlType
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Naglowek atrybutu wskazujacego wartosc niezapisywana
    ''' </summary>
    <System.AttributeUsage(AttributeTargets.Property, AllowMultiple:=False, Inherited:=True)>
    Public Class NonSave
        Inherits System.Attribute

    End Class

    ''' <summary>
    ''' Naglowek atrybutu wskazujacego pole ktore nie jest puste
    ''' </summary>
    <System.AttributeUsage(AttributeTargets.Property, AllowMultiple:=False, Inherited:=True)>
    Public Class IsNotNull
        Inherits System.Attribute

    End Class

    ''' <summary>
    ''' Naglowek atrybutu wskazujacego pole ktore jest kluczem
    ''' </summary>
    <System.AttributeUsage(AttributeTargets.Property, AllowMultiple:=False, Inherited:=True)>
    Public Class IsPK
        Inherits System.Attribute

    End Class

    ''' <summary>
    ''' Naglowek atrybutu wskazujacego pole ktore jest kluczem autoincrement
    ''' </summary>
    <System.AttributeUsage(AttributeTargets.Property, AllowMultiple:=False, Inherited:=True)>
    Public Class IsIdentity
        Inherits System.Attribute

    End Class

    ''' <summary>
    ''' Naglowek atrybutu wskazujacego typ pola w bazie danych
    ''' </summary>
    <System.AttributeUsage(AttributeTargets.Property, AllowMultiple:=False, Inherited:=True)>
    Public Class DbType
        Inherits System.Attribute

        ''' <summary>
        ''' Holds a DATypes value from the data-access library, fixed at the attribute's usage site.
        ''' </summary>
        Private objType As DrataVia.DataAccess.Controls.DATypes

        Public Sub New(ByVal DbType As DrataVia.DataAccess.Controls.DATypes)
            objType = DbType
        End Sub

        Public ReadOnly Property DbType() As DrataVia.DataAccess.Controls.DATypes
            Get
                Return objType
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Naglowek atrybutu wskazujacego rozmiar pola w bazie danych
    ''' </summary>
    <System.AttributeUsage(AttributeTargets.Property, AllowMultiple:=False, Inherited:=True)>
    Public Class Size
        Inherits System.Attribute

        ''' <summary>
        ''' Stored as given; the constructor accepts any Integer, including zero or negative values.
        ''' </summary>
        Private lngSize As Integer

        Public Sub New(ByVal Size As Integer)
            lngSize = Size
        End Sub

        Public ReadOnly Property Size() As Integer
            Get
                Return lngSize
            End Get
        End Property
    End Class


    ''' <summary>
    ''' Naglowek atrybutu wskazujacego skale pola w bazie danych
    ''' </summary>
    <System.AttributeUsage(AttributeTargets.Property, AllowMultiple:=False, Inherited:=True)>
    Public Class Scale
        Inherits System.Attribute

        ''' <summary>
        ''' Scale value, stored with no range check against Size or Precision.
        ''' </summary>
        Private lngScale As Integer

        Public Sub New(ByVal Scale As Integer)
            lngScale = Scale
        End Sub

        Public ReadOnly Property Scale() As Integer
            Get
                Return lngScale
            End Get
        End Property
    End Class


    ''' <summary>
    ''' Naglowek atrybutu wskazujacego precyzje pola w bazie danych
    ''' </summary>
    <System.AttributeUsage(AttributeTargets.Property, AllowMultiple:=False, Inherited:=True)>
    Public Class Precision
        Inherits System.Attribute

        ''' <summary>
        ''' Precision value; nothing here relates it to Scale, so any combination can be declared.
        ''' </summary>
        Private lngPrecision As Integer

        Public Sub New(ByVal Precision As Integer)
            lngPrecision = Precision
        End Sub

        Public ReadOnly Property Precision() As Integer
            Get
                Return lngPrecision
            End Get
        End Property
    End Class


End Namespace
