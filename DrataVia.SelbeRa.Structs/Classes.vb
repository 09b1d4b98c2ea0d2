' Groups a form data-source configuration with its XML and SQL builders, a plain access-list
' holder and a helper that reads the current user id. DataSourceFormConfig values move between XML
' and objects: RecuperaConfig reads a DATASOURCE element into an instance, GerarXml writes one
' back, and GerarScript turns the same instance into a SELECT statement. GerarScriptListarColunas
' stands apart and only picks a column-listing query by database provider.
Option Strict On
Option Explicit On
Imports System.Reflection
Imports DrataVia.Objects.Interfaces
Imports DrataVia.SelbeRa.Structs.ValueObjects
Imports System.Xml.Serialization
Imports System.Xml
Imports System.Xml.Linq
Imports System.Linq
Imports DrataVia.Monitoring
Imports System.Web
Imports DrataVia.Providers

<Serializable()> _
Public Class DataSourceFormConfig
	Private _DataSourceName As String
	Private _FormAlias As String
	Private _FormFields As String
	Private _FormFieldSort As String
	Private _SortAscending As String

	Public Property DataSourceName() As String
		Get
			Return Me._DataSourceName
		End Get
		Set(ByVal Value As String)
			Me._DataSourceName = Value
		End Set
	End Property

	Public Property FormAlias() As String
		Get
			Return Me._FormAlias
		End Get
		Set(ByVal Value As String)
			Me._FormAlias = Value
		End Set
	End Property

	Public Property FormFields() As String
		Get
			Return Me._FormFields
		End Get
		Set(ByVal Value As String)
			Me._FormFields = Value
		End Set
	End Property

	Public Property FormFieldSort() As String
		Get
			Return Me._FormFieldSort
		End Get
		Set(ByVal Value As String)
			Me._FormFieldSort = Value
		End Set
	End Property

	Public Property SortAscending() As String
		Get
			Return Me._SortAscending
		End Get
		Set(ByVal Value As String)
			Me._SortAscending = Value
		End Set
	End Property


	''' <summary>
	''' Returns Nothing only when the element itself is Nothing; otherwise each missing attribute or
	''' CONFIG child becomes Nothing through the ?. chain instead of throwing, so a partial element
	''' still yields an instance.
	''' </summary>
	Public Shared Function RecuperaConfig(ByVal xmlElement As XElement) As DataSourceFormConfig
		Dim dataSourceFormConfig As DataSourceFormConfig = Nothing
		If xmlElement IsNot Nothing Then
			dataSourceFormConfig = New DataSourceFormConfig
			dataSourceFormConfig.DataSourceName = xmlElement.Attribute("NAME")?.Value
			dataSourceFormConfig.FormAlias = xmlElement.Element("CONFIG")?.Element("FormAlias")?.Value
			dataSourceFormConfig.FormFields = xmlElement.Element("CONFIG")?.Element("FormFields")?.Value
			dataSourceFormConfig.FormFieldSort = xmlElement.Element("CONFIG")?.Element("FormFieldSort")?.Value
			dataSourceFormConfig.SortAscending = xmlElement.Element("CONFIG")?.Element("SortAscending")?.Value
		End If
		Return dataSourceFormConfig
	End Function

	''' <summary>
	''' Writes the NAME attribute and CONFIG children that RecuperaConfig reads, but the TYPE
	''' attribute and RETURNVALUES list it adds are not read back, and null or blank values return
	''' as empty strings rather than Nothing.
	''' </summary>
	Public Shared Function GerarXml(ByVal item As DataSourceFormConfig) As XElement
		If item Is Nothing Then
			Return Nothing
		End If
		Dim newXElm As New XElement("DATASOURCE", New XAttribute("TYPE", "FORMULARIO"),
					New XAttribute("NAME", IIf(String.IsNullOrWhiteSpace(item.DataSourceName), "", item.DataSourceName)),
					New XElement("CONFIG", New XElement("FormAlias", IIf(String.IsNullOrWhiteSpace(item.FormAlias), "", item.FormAlias)),
					New XElement("FormFields", IIf(String.IsNullOrWhiteSpace(item.FormFields), "", item.FormFields)),
					New XElement("FormFieldSort", IIf(String.IsNullOrWhiteSpace(item.FormFieldSort), "", item.FormFieldSort)),
					New XElement("SortAscending", IIf(String.IsNullOrWhiteSpace(item.SortAscending), "", item.SortAscending))),
					New XElement("RETURNVALUES"))
		' FormFields is split on commas to add one RETURNVALUE per field, owned by FormAlias; for
		' "Name, Age,," the blank pieces are skipped and two trimmed entries, Name and Age, are
		' written.
		Dim sort As String() = If(item.FormFields, String.Empty).Split(CChar(","))
		For i As Integer = 0 To sort.Count - 1
			If Not String.IsNullOrWhiteSpace(sort(i)) Then
				newXElm.Element("RETURNVALUES").Add(New XElement("RETURNVALUE",
				New XAttribute("NAME", sort(i).Trim()),
				New XAttribute("OWNER", If(item.FormAlias, String.Empty))))
			End If
		Next

		Return newXElm
	End Function

	''' <summary>
	''' Needs FormAlias, FormFields and FormFieldSort all non-blank; otherwise it raises an error
	''' event and returns Nothing.
	''' </summary>
	Public Shared Function GerarScript(ByVal item As DataSourceFormConfig) As String
		'select {0} from {1} order by {2}
		If item Is Nothing Then
			Return Nothing
		End If
		Dim sTemp As String = String.Empty
		If String.IsNullOrWhiteSpace(item.FormAlias) OrElse _
			String.IsNullOrWhiteSpace(item.FormFields) OrElse _
			String.IsNullOrWhiteSpace(item.FormFieldSort) Then
			Events.Raise(EventTypes.ErrorEvent, "DataSourceFormConfig.GerarScript", "Datasource form config is incorrect.", EventCodes.WFDatasorceFormConfig, Nothing)
			Return Nothing
		End If
		Dim ordAsc As Integer = 0
		' TryParse leaves 0 for blank or non-numeric text, so only "1" (plain ORDER BY) and "2"
		' (ORDER BY ... DESC) add sorting; any other value omits it even though FormFieldSort was
		' required above.
		Integer.TryParse(item.SortAscending, ordAsc)
		Dim strSortAsc As String = String.Empty
		If ordAsc = 1 Then
			strSortAsc = String.Format(" ORDER BY {0}", item.FormFieldSort)
		ElseIf ordAsc = 2 Then
			strSortAsc = String.Format(" ORDER BY {0} DESC", item.FormFieldSort)
		End If
		' Values are inserted as given: FormFields "A, B", FormAlias "T", FormFieldSort "A" and
		' SortAscending "2" give "SELECT A, B FROM T ORDER BY A DESC".
		Return String.Format("SELECT {0} FROM {1}{2}", item.FormFields, item.FormAlias, strSortAsc)
	End Function

	''' <summary>
	''' Both Oracle types share one query on user_tab_cols, while SQL Server uses SYS.COLUMNS or,
	''' for the 2000 type, SYSCOLUMNS; the other listed providers throw.
	''' </summary>
	Public Shared Function GerarScriptListarColunas(ByVal tableName As String, ByVal dbProviderType As ConnectionStringProvider.ProviderTypes) As String
		' A null name becomes empty and single quotes are doubled so the name stays inside the
		' quoted literal, e.g. A'B becomes A''B.
		Dim safeTableName As String = If(tableName, String.Empty).Replace("'", "''")
		Select Case dbProviderType
			Case ConnectionStringProvider.ProviderTypes.Informix_v1
				Throw New Exception("Informix read columns not implemented!")
			Case ConnectionStringProvider.ProviderTypes.MySQL_v1
				Throw New Exception("MySQL read columns not implemented!")
			Case ConnectionStringProvider.ProviderTypes.OleDb_v1
				Throw New Exception("OleDb read columns not implemented!")
			Case ConnectionStringProvider.ProviderTypes.Oracle_v1
				Return String.Format("SELECT column_name FROM user_tab_cols WHERE  table_name = '{0}'", safeTableName)
			Case ConnectionStringProvider.ProviderTypes.Oracle_v2
				Return String.Format("SELECT column_name FROM user_tab_cols WHERE  table_name = '{0}'", safeTableName)
			Case ConnectionStringProvider.ProviderTypes.SqlServer_v1
				Return String.Format("SELECT NAME FROM SYS.COLUMNS WHERE OBJECT_ID = OBJECT_ID('{0}')", safeTableName)
			Case ConnectionStringProvider.ProviderTypes.SqlServer_v2000
				Return String.Format("SELECT NAME FROM SYSCOLUMNS WHERE ID = OBJECT_ID('{0}')", safeTableName)
			Case ConnectionStringProvider.ProviderTypes.Sybase_v1
				Throw New Exception("Sybase read columns not implemented!")
			Case ConnectionStringProvider.ProviderTypes.Undefined_v1
				Throw New Exception("Undefined read columns not implemented!")
			' A provider value not listed above falls out of the Select, and the function returns
			' an empty string.
			Case Else

		End Select
		Return ""
	End Function

End Class

''' <summary>
''' Plain serializable holder of ids and two access-list strings, with no logic or validation.
''' </summary>
<Serializable()> _
Public Class ListFormsStruct
	Private intId As Integer
	Private intProcessoId As Integer
	Private strListaAcesso As String
	Private strListaAcessoExclusao As String
	Private intPartId As Integer

	Public Property Id() As Integer
		Get
			Return intId
		End Get
		Set(ByVal Value As Integer)
			intId = Value
		End Set
	End Property

	Public Property ProcessoId() As Integer
		Get
			Return intProcessoId
		End Get
		Set(ByVal Value As Integer)
			intProcessoId = Value
		End Set
	End Property

	Public Property ListaAcesso() As String
		Get
			Return strListaAcesso
		End Get
		Set(ByVal Value As String)
			strListaAcesso = Value
		End Set
	End Property

	Public Property ListaAcessoExclusao() As String
		Get
			Return strListaAcessoExclusao
		End Get
		Set(ByVal Value As String)
			strListaAcessoExclusao = Value
		End Set
	End Property

	Public Property PartId() As Integer
		Get
			Return intPartId
		End Get
		Set(ByVal Value As Integer)
			intPartId = Value
		End Set
	End Property

End Class

Public Module Tools

	''' <summary>
	''' When UserInfoManager has no current user it returns 0, because Nothing converts to the
	''' Integer default.
	''' </summary>
	Public Function GetCurrentUserID() As Integer
		Dim currentUserInfo As IUserInfo = DrataVia.AccessManagement.AdvancedManagement.UserInfoManager.CurrentUser
		If (currentUserInfo IsNot Nothing) Then
			Return currentUserInfo.Id
		Else
			Return Nothing
		End If
	End Function

End Module
