' Holds four serializable filter descriptions: a value range, a comparison between two properties,
' a single-value test and a membership test. Each one exposes its settings through its matching
' IList…Filter interface. Every constructor removes each "(0)" from the property name it receives.
' Every PropertyName getter passes that stored name through NHibernateProxy.GetPropertyName on
' each read. Settings are fixed at construction because no property has a setter.
Imports DrataVia.DataMapper.DMPAttributes.Interfaces

Namespace Adapter
	Public Class Filters
		<Serializable>
		Public Class RangeFilter
			Implements IListRangeFilter

			''' <summary>
			''' Both bounds are stored exactly as given, and nothing here checks their order or
			''' whether either one is Nothing.
			''' </summary>
			Public ReadOnly Property HighValue As Object Implements IListRangeFilter.HighValue
			Public ReadOnly Property LowValue As Object Implements IListRangeFilter.LowValue
			''' <summary>
			''' Returns the stored name mapped through NHibernateProxy.GetPropertyName on every
			''' read, not the constructor argument as passed.
			''' </summary>
			Public ReadOnly Property PropertyName As String Implements IListRangeFilter.PropertyName
				Get
					Return NHibernateProxy.GetPropertyName(_PropertyName)
				End Get
			End Property
			''' <summary>
			''' Holds the name after "(0)" removal, before the NHibernateProxy mapping.
			''' </summary>
			Private _PropertyName As String

			Public Sub New(PropertyName As String, LowValue As Object, HighValue As Object)
				_HighValue = HighValue
				_LowValue = LowValue
				' Removes every "(0)", so "Lines(0).Amount" is stored as "Lines.Amount". A Nothing
				' name throws here, which the Expressions factories avoid by rejecting blank names
				' first.
				_PropertyName = PropertyName.Replace("(0)", String.Empty)
			End Sub
		End Class
		<Serializable>
		Public Class CompareFilter
			Implements IListCompareFilter

			''' <summary>
			''' Unlike PropertyName, this name keeps any "(0)" and is returned without the
			''' NHibernateProxy mapping.
			''' </summary>
			Public ReadOnly Property CompareToPropertyName As String Implements IListCompareFilter.CompareToPropertyName
			Public ReadOnly Property PropertyName As String Implements IListCompareFilter.PropertyName
				Get
					Return NHibernateProxy.GetPropertyName(_PropertyName)
				End Get
			End Property
			Private _PropertyName As String
			Public ReadOnly Property Type As IListCompareFilter.CompareType Implements IListCompareFilter.Type

			Public Sub New(PropertyName As String, CompareToPropertyName As String, Type As IListCompareFilter.CompareType)
				_CompareToPropertyName = CompareToPropertyName
				_PropertyName = PropertyName.Replace("(0)", String.Empty)
				_Type = Type
			End Sub

		End Class
		<Serializable>
		Public Class ListFilter
			Implements IListFilter

			Public ReadOnly Property IgnoreCase As Boolean Implements IListFilter.IgnoreCase
			Public ReadOnly Property PropertyName As String Implements IListFilter.PropertyName
				Get
					Return NHibernateProxy.GetPropertyName(_PropertyName)
				End Get
			End Property
			Private _PropertyName As String
			Public ReadOnly Property Type As IListFilter.CompareType Implements IListFilter.Type

			''' <summary>
			''' Stored as given and checked against nothing, so Nothing is accepted as a value.
			''' </summary>
			Public ReadOnly Property Value As Object Implements IListFilter.Value

			Public Sub New(PropertyName As String, Type As IListFilter.CompareType, IgnoreCase As Boolean, Value As Object)
				_IgnoreCase = IgnoreCase
				_PropertyName = PropertyName.Replace("(0)", String.Empty)
				_Type = Type
				_Value = Value
			End Sub
		End Class
		<Serializable>
		Public Class InFilter
			Implements IListInFilter

			Public ReadOnly Property NotIn As Boolean Implements IListInFilter.NotIn
			Public ReadOnly Property PropertyName As String Implements IListInFilter.PropertyName
				Get
					Return NHibernateProxy.GetPropertyName(_PropertyName)
				End Get
			End Property
			Private _PropertyName As String
			''' <summary>
			''' The caller's ArrayList reference is kept, not copied, so later changes the caller
			''' makes to that list show through Values.
			''' </summary>
			Public ReadOnly Property Values As ArrayList Implements IListInFilter.Values

			Public Sub New(PropertyName As String, Values As ArrayList, NotIn As Boolean)
				_NotIn = NotIn
				_PropertyName = PropertyName.Replace("(0)", String.Empty)
				_Values = Values
			End Sub
		End Class
	End Class
End Namespace
