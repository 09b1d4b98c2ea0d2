' Concrete, serializable holders for the sort and filter contracts declared in DrataVia.Data. Each
' constructor copies its arguments into private backing fields, and each property only reads or
' replaces one field, so no value is checked, converted or copied. Calling code builds filters and
' sort keys by constructing these objects, and a SubFilter gathers any mix of IFilter instances in
' its own list through AddFilter. Because every class is marked Serializable, whatever sits in
' Value, LowValue, HighValue or Values must itself be serializable for an instance to be
' serialized.
Option Strict

Imports System
Imports System.Collections
Imports System.Collections.Generic
Namespace ORMEngine

''' <summary>
''' Holds one sort key; nothing checks that PropertyName is non-empty or names a real property.
''' </summary>
<Serializable()> Public Class SortCriteria

    Implements DrataVia.Data.ISortCriteria

    ''' <summary>
    ''' This is the only constructor, so code that needs a parameterless one, such as XmlSerializer,
    ''' cannot create the class.
    ''' </summary>
    Sub New(ByVal PropertyName As String, ByVal Ascending As Boolean)

        MyBase.New()

        _Ascending = Ascending
        _PropertyName = PropertyName

    End Sub

    Private _Ascending As Boolean

    Public Property Ascending() As Boolean Implements DrataVia.Data.ISortCriteria.Ascending
        Get
            Return _Ascending
        End Get
        Set(ByVal Value As Boolean)
            _Ascending = Value
        End Set
    End Property

    Private _PropertyName As String

    Public Property PropertyName() As String Implements DrataVia.Data.ISortCriteria.PropertyName
        Get
            Return _PropertyName
        End Get
        Set(ByVal Value As String)
            _PropertyName = Value
        End Set
    End Property
End Class

''' <summary>
''' Stores two untyped bounds; neither their order nor their types are checked, so a LowValue above
''' HighValue, mixed types or Nothing are kept as given.
''' </summary>
<Serializable()> Public Class RangeFilter
    Implements DrataVia.Data.IListRangeFilter

    Sub New(ByVal PropertyName As String, ByVal LowValue As Object, ByVal HighValue As Object)

        MyBase.New()

        _HighValue = HighValue
        _LowValue = LowValue
        _PropertyName = PropertyName

    End Sub

    Private _HighValue As Object

    Public Property HighValue() As Object Implements DrataVia.Data.IListRangeFilter.HighValue
        Get
            Return _HighValue
        End Get
        Set(ByVal Value As Object)
            _HighValue = Value
        End Set
    End Property

    Private _LowValue As Object

    Public Property LowValue() As Object Implements DrataVia.Data.IListRangeFilter.LowValue
        Get
            Return _LowValue
        End Get
        Set(ByVal Value As Object)
            _LowValue = Value
        End Set
    End Property

    Private _PropertyName As String

    Public Property PropertyName() As String Implements DrataVia.Data.IListRangeFilter.PropertyName
        Get
            Return _PropertyName
        End Get
        Set(ByVal Value As String)
            _PropertyName = Value
        End Set
    End Property
End Class

''' <summary>
''' Names two properties plus how to compare them; CompareToPropertyName is a property name, not a
''' value to compare against.
''' </summary>
<Serializable()> Public Class CompareFilter
    Implements DrataVia.Data.IListCompareFilter

    ''' <summary>
    ''' Type is IListCompareFilter.CompareType, a separate enum from IListFilter.CompareType even
    ''' where names and numbers match, so under Option Strict one cannot be passed for the other
    ''' without an explicit conversion.
    ''' </summary>
    Sub New(ByVal PropertyName As String, ByVal CompareToPropertyName As String, ByVal Type As IListCompareFilter.CompareType)

        MyBase.New()

        _CompareToPropertyName = CompareToPropertyName
        _PropertyName = PropertyName
        _Type = Type

    End Sub


    Private _CompareToPropertyName As String

    Public Property CompareToPropertyName() As String Implements DrataVia.Data.IListCompareFilter.CompareToPropertyName
        Get
            Return _CompareToPropertyName
        End Get
        Set(ByVal Value As String)
            _CompareToPropertyName = Value
        End Set
    End Property

    Private _PropertyName As String

    Public Property PropertyName() As String Implements DrataVia.Data.IListCompareFilter.PropertyName
        Get
            Return _PropertyName
        End Get
        Set(ByVal Value As String)
            _PropertyName = Value
        End Set
    End Property

    Private _Type As IListCompareFilter.CompareType

    Public Property Type() As IListCompareFilter.CompareType Implements DrataVia.Data.IListCompareFilter.Type
        Get
            Return _Type
        End Get
        Set(ByVal Value As IListCompareFilter.CompareType)
            _Type = Value
        End Set
    End Property
End Class

''' <summary>
''' Tests one property against a fixed Value of any type; IgnoreCase is stored for every comparison
''' kind, whether or not the value is a string.
''' </summary>
<Serializable()> Public Class ListFilter
    Implements DrataVia.Data.IListFilter

    ''' <summary>
    ''' Parameters run name, kind, case flag, value, unlike the field order below, so positional
    ''' callers must follow this signature.
    ''' </summary>
    Sub New(ByVal PropertyName As String, ByVal Type As IListFilter.CompareType, ByVal IgnoreCase As Boolean, ByVal Value As Object)

        MyBase.New()

        _IgnoreCase = IgnoreCase
        _PropertyName = PropertyName
        _Type = Type
        _Value = Value

    End Sub


    Private _IgnoreCase As Boolean

    Public Property IgnoreCase() As Boolean Implements DrataVia.Data.IListFilter.IgnoreCase
        Get
            Return _IgnoreCase
        End Get
        Set(ByVal Value As Boolean)
            _IgnoreCase = Value
        End Set
    End Property


    Private _PropertyName As String

    Public Property PropertyName() As String Implements DrataVia.Data.IListFilter.PropertyName
        Get
            Return _PropertyName
        End Get
        Set(ByVal Value As String)
            _PropertyName = Value
        End Set
    End Property

    Private _Type As IListFilter.CompareType

    Public Property Type() As IListFilter.CompareType Implements DrataVia.Data.IListFilter.Type
        Get
            Return _Type
        End Get
        Set(ByVal Value As IListFilter.CompareType)
            _Type = Value
        End Set
    End Property

    Private _Value As Object

    Public Property Value() As Object Implements DrataVia.Data.IListFilter.Value
        Get
            Return _Value
        End Get
        Set(ByVal Value As Object)
            ' Inside this setter Value means the parameter, which shadows the property of the same
            ' name, so this stores the incoming object rather than reading the property.
            _Value = Value
        End Set
    End Property
End Class

''' <summary>
''' Values is a non-generic ArrayList, so its elements are untyped and may mix types or include
''' Nothing.
''' </summary>
<Serializable()> Public Class InFilter
    Implements DrataVia.Data.IListInFilter


    Sub New(ByVal PropertyName As String, ByVal Values As ArrayList, ByVal NotIn As Boolean)

        MyBase.New()

        _NotIn = NotIn
        _PropertyName = PropertyName
        ' The caller's ArrayList reference is kept, not copied, so later changes the caller makes
        ' to that list show through Values; Nothing is stored as given.
        _Values = Values

    End Sub


    Private _NotIn As Boolean

    Public Property NotIn() As Boolean Implements DrataVia.Data.IListInFilter.NotIn
        Get
            Return _NotIn
        End Get
        Set(ByVal Value As Boolean)
            _NotIn = Value
        End Set
    End Property

    Private _PropertyName As String

    Public Property PropertyName() As String Implements DrataVia.Data.IListInFilter.PropertyName
        Get
            Return _PropertyName
        End Get
        Set(ByVal Value As String)
            _PropertyName = Value
        End Set
    End Property

    Private _Values As ArrayList

    Public Property Values() As ArrayList Implements DrataVia.Data.IListInFilter.Values
        Get
            Return _Values
        End Get
        Set(ByVal Value As ArrayList)
            _Values = Value
        End Set
    End Property
End Class

''' <summary>
''' Gathers filters of any IFilter kind, including other filter classes in this file mixed together,
''' under one collection name.
''' </summary>
<Serializable()> Public Class SubFilter
    Implements DrataVia.Data.ISubFilter


    Sub New(ByVal CollectionName As String)

        MyBase.New()

        ' The list is created here, so a new instance starts with an empty list rather than
        ' Nothing.
        _ListFilters = New List(Of IFilter)()
        _CollectionName = CollectionName

    End Sub

    ''' <summary>
    ''' Appends to whatever list ListFilters currently holds, keeping insertion order and allowing
    ''' duplicates and Nothing; once ListFilters has been set to Nothing this throws
    ''' NullReferenceException.
    ''' </summary>
    Public Sub AddFilter(ByVal Filter As DrataVia.Data.IFilter) Implements DrataVia.Data.ISubFilter.AddFilter

        _ListFilters.Add(Filter)

    End Sub

    Private _CollectionName As String

    Public Property CollectionName() As String Implements DrataVia.Data.ISubFilter.CollectionName
        Get
            Return _CollectionName
        End Get
        Set(ByVal Value As String)
            _CollectionName = Value
        End Set
    End Property

    Private _ListFilters As Generic.List(Of DrataVia.Data.IFilter)

    Public Property ListFilters() As Generic.List(Of DrataVia.Data.IFilter) Implements DrataVia.Data.ISubFilter.ListFilters
        Get
            Return _ListFilters
        End Get
        Set(ByVal Value As Generic.List(Of DrataVia.Data.IFilter))
            ' Replaces the list wholesale with the given reference, so later AddFilter calls write
            ' into the caller's own list.
            _ListFilters = Value
        End Set
    End Property
End Class

End Namespace
