' Lists and reads address-book entries and holds the settings that control how they are filtered,
' grouped and shown. The shared List and Read methods pick a UserBookBase implementation from the
' settings, and that implementation builds its own filters, using SetGroupingFilter and AddFilter
' for grouping. UserBookSettings either loads its own JSON, stored under "userbooksettings", or
' converts one of three older flat key sets. Save writes the settings back as camel-cased JSON
' under that same key. Each UserBookFieldSettings entry pairs a field key with display options and
' reads the matching value from an item.
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.DataMapper.Expressions
Imports DrataVia.ValdaRex.BaseModules.ValueObjects
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Serialization
Imports System.Text.RegularExpressions

Public Class UserBook
	''' <summary>
	''' When settings is Nothing this returns Nothing, so List and Read yield Nothing through the ?.
	''' operator instead of throwing. UseCustomItems alone decides between the custom-item source
	''' and the member source.
	''' </summary>
	Private Shared Function GetImplementation(settings As UserBookSettings) As UserBookBase
		If settings Is Nothing Then Return Nothing

		If settings.UseCustomItems Then
			Return New UserBookCustom
		Else
			Return New UserBookMembers
		End If
	End Function

	''' <summary>
	''' The optional range is passed through as the grouping argument, normally one of the labels
	''' from ListGroups.
	''' </summary>
	Public Shared Function List(settings As UserBookSettings, search As String, Optional range As String = Nothing) As IEnumerable(Of UserBookItem)
		Return GetImplementation(settings)?.List(settings, search, range)
	End Function

	Public Shared Function Read(settings As UserBookSettings, id As Integer) As UserBookItem
		Return GetImplementation(settings)?.Read(id)
	End Function


	''' <summary>
	''' The same eight letter ranges come back for any mode passed in. Each label has the
	''' single-letter-dash-single-letter form that SetGroupingFilter matches for first-letter
	''' grouping.
	''' </summary>
	Public Shared Function ListGroups(mode As UserBookSettings.GroupByOptions) As IEnumerable(Of String)
		Return {"A-C", "D-F", "G-I", "J-L", "M-O", "P-R", "S-U", "V-Z"}
	End Function

	Friend MustInherit Class UserBookBase
		Public MustOverride Function List(settings As UserBookSettings, search As String, grouping As String) As IEnumerable(Of UserBookItem)
		Public MustOverride Function Read(id As Integer) As UserBookItem

		Protected MustOverride Function GetGroupFieldName(settings As UserBookSettings) As String

		''' <summary>
		''' Returns filters unchanged when grouping is None or the grouping text is blank. Otherwise
		''' it may AND one extra filter onto the tree, on the field named by the subclass.
		''' </summary>
		Protected Function SetGroupingFilter(settings As UserBookSettings, filters As FilterItem, grouping As String) As FilterItem
			If settings.Grouping <> UserBookSettings.GroupByOptions.None AndAlso Not String.IsNullOrWhiteSpace(grouping) Then

				Dim groupFilter As IFilter = Nothing
				' The match is case-insensitive and anchored at both ends, so "a-c" matches but
				' "A-CD" and "AB-C" do not.
				Dim rangeItems As Match = Regex.Match(grouping, "(?is)^(?<start>[a-z])-(?<end>[a-z])$")
				If settings.Grouping = UserBookSettings.GroupByOptions.FirstLetter AndAlso rangeItems.Success Then
					' The end letter gets "ZZZ" appended, so "A-C" gives bounds "A" and "CZZZ". In
					' a plain alphabetical comparison, values starting with C such as "Cole" then
					' still fall inside the range.
					groupFilter = CreateRangeFilter(GetGroupFieldName(settings), rangeItems.Groups("start").Value, $"{rangeItems.Groups("end").Value}ZZZ")
				ElseIf settings.Grouping = UserBookSettings.GroupByOptions.Company Then
					groupFilter = CreateFilter(GetGroupFieldName(settings), IListFilter.CompareType.Equals, grouping, True)
				End If

				If groupFilter IsNot Nothing Then
					filters = AddFilter(filters, groupFilter)
				End If
			End If

			Return filters
		End Function

		''' <summary>
		''' The first filter becomes the root FilterItem. Each later one is appended to the root's
		''' AndFilter list, so every filter must hold. A Nothing filter leaves the tree as it was.
		''' </summary>
		Protected Function AddFilter(filters As FilterItem, f As IFilter) As FilterItem
			If f IsNot Nothing Then
				If filters Is Nothing Then
					filters = New FilterItem(f)
				Else
					filters.AndFilter.Add(New FilterItem(f))
				End If
			End If
			Return filters
		End Function
	End Class

	<Serializable>
	Public Class UserBookSettings
		Inherits ModuleSettingsBase(Of UserBookSettings)

		Public Enum GroupByOptions
			None
			FirstLetter
			Company
			Area
		End Enum

		Public Sub New()
			' These defaults give each known field key a fixed Order, starting at 0 for image. The
			' keys must match the lookups in GetField and the Select Case in ReadValue.
			Me.Fields = {New UserBookFieldSettings("image") With {.DisplayInDetails = True, .DisplayInList = True},
			             New UserBookFieldSettings("name") With {.Order = 1, .DisplayInDetails = True, .DisplayInList = True, .Link = UserBookFieldSettings.LinkOptions.Details},
			             New UserBookFieldSettings("company") With {.Order = 2, .DisplayInDetails = True},
			             New UserBookFieldSettings("area") With {.Order = 3, .DisplayInDetails = True},
			             New UserBookFieldSettings("extension") With {.Order = 4, .DisplayInDetails = True, .Title = $"{MngGlossary.GetText("extension")} "},
			             New UserBookFieldSettings("email") With {.Order = 5, .DisplayInDetails = True, .DisplayInList = True, .Link = UserBookFieldSettings.LinkOptions.Email},
			             New UserBookFieldSettings("hometelephone") With {.Order = 6, .DisplayInDetails = True},
			             New UserBookFieldSettings("mobiletelephone") With {.Order = 7, .DisplayInDetails = True},
			             New UserBookFieldSettings("worktelephone") With {.Order = 8, .DisplayInDetails = True},
			             New UserBookFieldSettings("jobtitle") With {.Order = 9, .DisplayInDetails = True},
			             New UserBookFieldSettings("free1") With {.Order = 10},
			             New UserBookFieldSettings("free2") With {.Order = 11}}
		End Sub

		''' <summary>
		''' Converts the older user-book key set. The empty Catch keeps whatever was already applied
		''' when a value fails to convert or a field lookup returns Nothing.
		''' </summary>
		Private Sub ImportUserBookSettings(values As Hashtable)
			Me.HideSearch = False

			Try
				Me.ListInactiveUsers = ReadValue(values, "listinactiveusers", Me.ListInactiveUsers)
				Me.ListSystemUsers = ReadValue(values, "listsystemusers", Me.ListSystemUsers)
				Me.OpenListInPopup = ReadValue(values, "popupreturn", Me.OpenListInPopup)

				' The flag can only turn first-letter grouping on. A false value leaves the
				' existing Grouping alone.
				If (ReadValue(values, "groupbyinitials", False)) Then
					Me.Grouping = GroupByOptions.FirstLetter
				End If

				If values.ContainsKey("showhomephone") Then Me.GetField("hometelephone").DisplayInList = values("showhomephone")
				If values.ContainsKey("showemail") Then Me.GetField("email").DisplayInList = values("showemail")
				If values.ContainsKey("showphoto") Then Me.GetField("image").DisplayInList = values("showphoto")
				If values.ContainsKey("showext") Then Me.GetField("extension").DisplayInList = values("showext")
				If values.ContainsKey("showworkphone") Then Me.GetField("worktelephone").DisplayInList = values("showworkphone")
				If values.ContainsKey("showarea") Then Me.GetField("area").DisplayInList = values("showarea")
				If values.ContainsKey("showmobile") Then Me.GetField("mobiletelephone").DisplayInList = values("showmobile")
				' A true value links the name to email and a false value links it to the details
				' view. Both values go through CBool.
				If values.ContainsKey("namelinktoemail") Then Me.GetField("name").Link = If(CBool(values("namelinktoemail")), UserBookFieldSettings.LinkOptions.Email, UserBookFieldSettings.LinkOptions.Details)

			Catch
			End Try
		End Sub

		''' <summary>
		''' Converts the older phone-book key set and switches to custom items that are listed on
		''' load. The stored values are assigned straight to Boolean and String properties, which
		''' relies on late-bound conversion.
		''' </summary>
		Private Sub ImportPhoneBookSettings(values As Hashtable)
			Me.UseCustomItems = True
			Me.ListOnLoad = True

			Try
				If values.ContainsKey("groupbyinitials") AndAlso values("groupbyinitials") Then
					Me.Grouping = GroupByOptions.FirstLetter
				End If
				' This check comes after the initials check, so when both flags are true, Company
				' grouping wins.
				If values.ContainsKey("groupbycategory") AndAlso values("groupbycategory") Then
					Me.Grouping = GroupByOptions.Company
				End If
				If values.ContainsKey("popupreturn") Then Me.OpenListInPopup = values("popupreturn")
				If values.ContainsKey("showarea") Then Me.GetField("area").DisplayInList = values("showarea")
				If values.ContainsKey("showcategory") Then Me.GetField("company").DisplayInList = values("showcategory")
				If values.ContainsKey("showemail") Then Me.GetField("email").DisplayInList = values("showemail")
				If values.ContainsKey("showext") Then Me.GetField("extension").DisplayInList = values("showext")
				If values.ContainsKey("showhomephone") Then Me.GetField("hometelephone").DisplayInList = values("showhomephone")
				If values.ContainsKey("showworkphone") Then Me.GetField("worktelephone").DisplayInList = values("showworkphone")
				If values.ContainsKey("showmobile") Then Me.GetField("mobiletelephone").DisplayInList = values("showmobile")
				If values.ContainsKey("showjobtitle") Then Me.GetField("jobtitle").DisplayInList = values("showjobtitle")

				Dim field As UserBookFieldSettings
				field = Me.GetField("free1")
				If values.ContainsKey("showfree1") Then field.DisplayInList = values("showfree1")
				If values.ContainsKey("free1title") Then field.Title = values("free1title")

				field = Me.GetField("free2")
				If values.ContainsKey("showfree2") Then field.DisplayInList = values("showfree2")
				If values.ContainsKey("free2title") Then field.Title = values("free2title")

			Catch
			End Try
		End Sub

		''' <summary>
		''' Converts the older contacts key set. It has the same field mapping as the phone-book
		''' import but no grouping keys and no company column.
		''' </summary>
		Private Sub ImportContactsSettings(values As Hashtable)
			Me.UseCustomItems = True
			Me.ListOnLoad = True

			Try
				If values.ContainsKey("showarea") Then Me.GetField("area").DisplayInList = values("showarea")
				If values.ContainsKey("showemail") Then Me.GetField("email").DisplayInList = values("showemail")
				If values.ContainsKey("showhomephone") Then Me.GetField("hometelephone").DisplayInList = values("showhomephone")
				If values.ContainsKey("showworkphone") Then Me.GetField("worktelephone").DisplayInList = values("showworkphone")
				If values.ContainsKey("showmobile") Then Me.GetField("mobiletelephone").DisplayInList = values("showmobile")
				If values.ContainsKey("showjobtitle") Then Me.GetField("jobtitle").DisplayInList = values("showjobtitle")

				Dim field As UserBookFieldSettings
				field = Me.GetField("free1")
				If values.ContainsKey("showfree1") Then field.DisplayInList = values("showfree1")
				If values.ContainsKey("free1title") Then field.Title = values("free1title")

				field = Me.GetField("free2")
				If values.ContainsKey("showfree2") Then field.DisplayInList = values("showfree2")
				If values.ContainsKey("free2title") Then field.Title = values("free2title")

			Catch
			End Try
		End Sub

		Protected Overrides Sub OnLoad(values As Hashtable)
			' For a Nothing table, the ?. chain yields Nothing and the test fails. An empty table
			' also fails the test, so the constructor defaults stay. The order of the ElseIf chain
			' decides the format: a table holding "userbooksettings" is always read as JSON, even
			' if it also has older keys.
			If values?.Keys?.Count > 0 Then
				If values.ContainsKey("userbooksettings") Then
					Me.LoadSettings(values)
				ElseIf values.ContainsKey("rendertable") Then
					Me.ImportContactsSettings(values)
				ElseIf values.ContainsKey("groupbycategory") Then
					Me.ImportPhoneBookSettings(values)
				ElseIf values.ContainsKey("listinactiveusers") Then
					Me.ImportUserBookSettings(values)
				End If
			End If
		End Sub


		Private Sub LoadSettings(values As Hashtable)
			' TryCast gives Nothing for a non-string value, and that case skips population just
			' like an empty string does.
			Dim settings As String = TryCast(values("userbooksettings"), String)
			If Not String.IsNullOrEmpty(settings) Then
				' PopulateObject writes only the JSON properties that are present onto this
				' existing instance, so absent ones keep their defaults. Json.NET's
				' case-insensitive name matching lets the camel-cased names written by Save be
				' read back.
				JsonConvert.PopulateObject(settings, Me)
			End If
		End Sub

		Public Overrides Function Save() As Boolean
			Dim values As New Hashtable
			' JsonIgnore keeps InConfigMode, DisplayPhoto and each field's Name out of this
			' string.
			values.Add("userbooksettings", JsonConvert.SerializeObject(Me, New JsonSerializerSettings() With {.ContractResolver = New CamelCasePropertyNamesContractResolver()}))
			Return Me.Save(Me.Id, values)
		End Function

		<JsonIgnore>
		Friend Property InConfigMode As Boolean

		Public Property UseCustomItems As Boolean

		Public Property ListInactiveUsers As Boolean

		Public Property ListSystemUsers As Boolean

		Public Property Grouping As GroupByOptions

		Public Property HideSearch As Boolean

		Public Property ListOnLoad As Boolean

		Public Property OpenListInPopup As Boolean

		Public Property OpenDetailsInline As Boolean

		<JsonIgnore>
		Friend ReadOnly Property DisplayPhoto As Boolean
			Get
				' Custom items never show a photo. Otherwise the result is the image field's
				' DisplayInList value, or False when no image field exists.
				If Me.UseCustomItems Then Return False

				Return (From f As UserBookFieldSettings In Me.Fields
				        Where "image".Equals(f.Key, StringComparison.InvariantCultureIgnoreCase)
				        Select f.DisplayInList).FirstOrDefault
			End Get
		End Property

		Public Property Fields As IEnumerable(Of UserBookFieldSettings)

		''' <summary>
		''' The key comparison ignores case, and the result is Nothing when no field matches. The
		''' import methods dereference the result directly and rely on their Try blocks.
		''' </summary>
		Friend Function GetField(key As String) As UserBookFieldSettings
			Return (From f As UserBookFieldSettings In Me.Fields
			        Where f.Key.Equals(key, StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault
		End Function

		<Serializable>
		Public Class UserBookFieldSettings
			Public Sub New(key As String)
				_key = key
			End Sub

			Public Enum LinkOptions
				None
				Details
				Email
			End Enum

			Private _key As String
			Public ReadOnly Property Key As String
				Get
					Return _key
				End Get
			End Property

			<JsonIgnore>
			Friend ReadOnly Property Name As String
				Get
					' An Empty string replaces a Nothing glossary result, so callers always get a
					' string.
					Return If(MngGlossary.GetText(Me.Key), "")
				End Get
			End Property

			Public Property Order As Integer

			Public Property DisplayInList As Boolean

			Public Property DisplayInDetails As Boolean

			Public Property Title As String

			Public Property Link As LinkOptions

			''' <summary>
			''' Unlike GetField, this match is case-sensitive. The "image" key and any unknown key
			''' give Nothing.
			''' </summary>
			Public Function ReadValue(item As UserBookItem) As String
				Dim result As String = Nothing
				Select Case Me.Key
					Case "name" : result = item.Name
					Case "company" : result = item.Company
					Case "area" : result = item.Area
					Case "extension" : result = item.Extension
					Case "email" : result = item.Email
					Case "hometelephone" : result = item.HomeTelephone
					Case "mobiletelephone" : result = item.MobileTelephone
					Case "worktelephone" : result = item.WorkTelephone
					Case "jobtitle" : result = item.JobTitle
					Case "free1" : result = item.Free1
					Case "free2" : result = item.Free2
				End Select
				Return result
			End Function
		End Class
	End Class
End Class
