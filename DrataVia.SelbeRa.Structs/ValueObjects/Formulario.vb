' Holds one form record: the class attribute maps it to table FFOR_FORMULARIO in SelbeRa, and each
' DMPProperty or DMPIdProperty maps a property to a column. The fields are read and written only
' through their properties. Two instances count as the same form when both are exactly Formulario
' and their Id values match, and the hash code follows that same rule.
Option Strict On
Option Explicit On
Option Infer Off
Imports DrataVia.Objects.Interfaces
Imports DrataVia.DataMapper.DMPAttributes

Namespace ValueObjects

	''' <summary>
	''' Serializable means every field must stay a serializable type, or serializing an instance
	''' fails.
	''' </summary>
	<Serializable()> _
	<DMPTableClass("SelbeRa", "FFOR_FORMULARIO")> _
	   Public Class Formulario

		Private _Id As Integer
		Private _PortalId As Integer
		Private _AreaId As Integer
		Private _Titulo As String
		Private _Apelido As String
		Private _SystemForm As Boolean
		''' <summary>
		''' Nothing here means the form has no publication date.
		''' </summary>
		Private _DataPublicacao As Date?
		Private _Publicador As Integer
		''' <summary>
		''' Unlike Publicador, which defaults to 0, Editor can hold Nothing when no editor is set.
		''' </summary>
		Private _Editor As Integer?
		Private _TextoFechamento As String
		Private _UrlRedirect As String

		<DMPIdProperty("FOR_N_CODIGO", 0, False)> Public Overridable Property Id() As Integer
			Get
				Return _Id
			End Get
			Set(ByVal Value As Integer)
				_Id = Value
			End Set
		End Property

		<DMPProperty("FOR_N_POR_N_CODIGO", 0, Nothing, False, False)> Public Overridable Property PortalId() As Integer
			Get
				Return _PortalId
			End Get
			Set(ByVal Value As Integer)
				_PortalId = Value
			End Set
		End Property

		<DMPProperty("FOR_N_ARE_N_CODIGO", 0, Nothing, False, False)> Public Overridable Property AreaId() As Integer
			Get
				Return _AreaId
			End Get
			Set(ByVal Value As Integer)
				_AreaId = Value
			End Set
		End Property

		<DMPProperty("FOR_C_TITULO", 0, Nothing, False, False)> Public Overridable Property Titulo() As String
			Get
				Return _Titulo
			End Get
			Set(ByVal Value As String)
				_Titulo = Value
			End Set
		End Property

		<DMPProperty("FOR_C_APELIDO", 0, Nothing, False, False)> Public Overridable Property Apelido() As String
			Get
				Return _Apelido
			End Get
			Set(ByVal Value As String)
				_Apelido = Value
			End Set
		End Property

		<DMPProperty("FOR_B_SYSTEMFORM", 0, Nothing, False, False)> Public Overridable Property SystemForm() As Boolean
			Get
				Return _SystemForm
			End Get
			Set(ByVal Value As Boolean)
				_SystemForm = Value
			End Set
		End Property

		<DMPProperty("FOR_D_PUBLICACAO", 0, Nothing, False, False)> Public Overridable Property DataPublicacao() As Date?
			Get
				Return _DataPublicacao
			End Get
			Set(ByVal Value As Date?)
				_DataPublicacao = Value
			End Set
		End Property

		<DMPProperty("FOR_N_USU_PUBLICADOR", 0, Nothing, False, False)> Public Overridable Property Publicador() As Integer
			Get
				Return _Publicador
			End Get
			Set(ByVal Value As Integer)
				_Publicador = Value
			End Set
		End Property

		<DMPProperty("FOR_N_USU_EDITOR", 0, Nothing, False, False)> Public Property Editor() As System.Nullable(Of Integer)
			Get
				Return _Editor
			End Get
			Set(ByVal Value As System.Nullable(Of Integer))
				_Editor = Value
			End Set
		End Property

		''' <summary>
		''' TextoFechamento and UrlRedirect have no DMPProperty attribute, unlike the properties
		''' above, so these attributes map neither of them to a column.
		''' </summary>
		Public Overridable Property TextoFechamento() As String
			Get
				Return _TextoFechamento
			End Get
			Set(ByVal Value As String)
				_TextoFechamento = Value
			End Set
		End Property

		Public Overridable Property UrlRedirect() As String
			Get
				Return _UrlRedirect
			End Get
			Set(ByVal Value As String)
				_UrlRedirect = Value
			End Set
		End Property

		Public Overrides Function Equals(ByVal obj As Object) As Boolean
			' The type must match exactly, so a subclass instance never equals a Formulario. For
			' example, two Formulario objects with Id 5 are equal, but a subclass object with Id 5
			' is not.
			If obj Is Nothing OrElse Not obj.GetType Is GetType(Formulario) Then Return False
			If Me.Id = CType(obj, Formulario).Id Then
				Return True
			Else
				Return False
			End If
		End Function

		Public Overrides Function GetHashCode() As Integer
			' The hash is the Id, which keeps it consistent with Equals; changing Id while the
			' object sits in a hashed collection loses it there.
			Return Me.Id
		End Function
	End Class

End Namespace
