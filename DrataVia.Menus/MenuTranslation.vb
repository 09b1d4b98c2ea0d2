' Stores and reads menu translation records through DataMapping, exposing them as shared methods
' that forward to one private manager instance. The shared field initializer builds that manager
' before any shared method runs, and its constructor may register a configured connection alias
' for the MenuTranslation value object type, so every later DataMapping call sees that mapping.
' Each manager operation catches any exception, reports it through Events.Raise as an Exception
' event, and returns a sentinel (-1, False or Nothing) instead of rethrowing.
Imports DrataVia.Data
Imports DrataVia.Library
Imports DrataVia.Monitoring
Imports DrataVia.Security
Imports DrataVia.ValueObjects


''' <summary> 
''' MenuTranslation Class provides methods to 
''' manage MenuTranslation information and content. 
''' </summary> 
Public Class MenuTranslation
	''' <summary>
	''' Created once per application domain; all shared methods below share this instance, so the
	''' connection mapping is set up only once.
	''' </summary>
	Private Shared _TranslationManager As New MenuTranslationManager()
	Private Class MenuTranslationManager

		Public Sub New()
			Dim ConnAlias As String

			' The empty default means a missing setting leaves DataMapping's existing connection
			' choice for the type untouched.
			ConnAlias = DrataVia.Library.Settings.GetSetting("WFFramework.ConnectionAlias", "")

			If ConnAlias <> "" Then
				'The following line ensures that if the Framework objects are used the Configured connection is used.
				DataMapping.AddConnStringMapping(GetType(DrataVia.ValueObjects.MenuTranslation).FullName, ConnAlias)
			End If
		End Sub

		''' <summary>
		''' The returned value is whatever Id the passed object holds once AddItem returns; -1 is
		''' returned only after an exception has been raised as an event.
		''' </summary>
		Public Function AddTranslation(ByVal MenuTranslationInfo As DrataVia.ValueObjects.MenuTranslation) As Integer
			'Add a new MenuTranslation Item to MenuTranslation Table
			Try
				DataMapping.AddItem(MenuTranslationInfo, "") 'Insert Entry in Database Table. 
				Return MenuTranslationInfo.Id
			Catch ex As System.Exception
				Events.Raise(EventTypes.Exception, "MenuTranslation Management", "AddMenuTranslation Error : " & ex.Message, EventCodes.Framework, ex)
				Return -1
			End Try
		End Function

		Public Function DeleteMenuTranslation(ByVal MenuTranslationId As Integer) As Boolean
			Try
				' The integer key is passed as text, e.g. 42 becomes "42"; True only means
				' DeleteItem did not throw.
				DataMapping.DeleteItem(GetType(DrataVia.ValueObjects.MenuTranslation), CStr(MenuTranslationId), "") 'Delete Entry in Database Table. 
				Return True
			Catch ex As System.Exception
				Events.Raise(EventTypes.Exception, "MenuTranslation Management", "DeleteMenuTranslation Error : " & ex.Message, EventCodes.Framework, ex)
				Return False
			End Try

		End Function

		Public Function GetMenuTranslation(ByVal Id As Integer) As DrataVia.ValueObjects.MenuTranslation
			'Retrieve a existing MenuTranslation Item from MenuTranslation Table
			Try
				' Kept as Object for the GetItem call and cast back afterwards; Nothing is
				' returned if loading throws.
				Dim NewMenuTranslationInfo As Object = New DrataVia.ValueObjects.MenuTranslation
				DataMapping.GetItem(NewMenuTranslationInfo, Id, "", False, False)
				Return CType(NewMenuTranslationInfo, DrataVia.ValueObjects.MenuTranslation)
			Catch ex As System.Exception
				Events.Raise(EventTypes.Exception, "MenuTranslation Management", "GetMenuTranslation Error : " & ex.Message, EventCodes.Framework, ex)
				Return Nothing
			End Try

		End Function

		''' <summary>
		''' Three outcomes reach callers: the stored Message, an empty string when the reference is
		''' Nothing after FindItem, or Nothing when an exception was raised.
		''' </summary>
		Public Function GetTranslation(ByVal NameKey As String, ByVal Language As String) As String
			'Retrieve the translated message for a name key and language
			Try
				Dim NewMenuTranslationInfo As New DrataVia.ValueObjects.MenuTranslation
				Dim FilterFieldsValues As New Dictionary(Of String, String)
				' Both keys must match, so the same NameKey can hold one message per Language
				' value.
				FilterFieldsValues.Add("NameKey", NameKey)
				FilterFieldsValues.Add("Language", Language)
				DataMapping.FindItem(NewMenuTranslationInfo, FilterFieldsValues, "", False, False)
				If NewMenuTranslationInfo IsNot Nothing Then
					Return NewMenuTranslationInfo.Message
				Else
					Return ""
				End If
			Catch ex As System.Exception
				Events.Raise(EventTypes.Exception, "MenuTranslation Management", "GetMenuTranslation Error : " & ex.Message, EventCodes.Framework, ex)
				Return Nothing
			End Try

		End Function

		Public Function UpdateMenuTranslation(ByVal MenuTranslationInfo As DrataVia.ValueObjects.MenuTranslation) As Boolean
			'Update existing MenuTranslation Item to MenuTranslation Table
			Try
				' True only means UpdateItem did not throw; the object passed in supplies all
				' values written.
				DataMapping.UpdateItem(MenuTranslationInfo, "") 'Update Database Table Entry. 
				Return True
			Catch ex As System.Exception
				Events.Raise(EventTypes.Exception, "MenuTranslation Management", "UpdateMenuTranslation Error : " & ex.Message, EventCodes.Framework, ex)
				Return False
			End Try
		End Function

		''' <summary>
		''' All four arguments reach ListItems unchanged, including the Nothing and 0 defaults;
		''' Nothing is returned on an exception.
		''' </summary>
		Public Function ListMenuTranslation(Optional ByVal SortFields As System.Collections.IList = Nothing, Optional ByVal ListFilters As System.Collections.IList = Nothing, Optional ByVal MaximumRows As Integer = 0, Optional ByVal StartRowIndex As Integer = 0) As System.Collections.ArrayList
			Try
				Return DataMapping.ListItems(GetType(DrataVia.ValueObjects.MenuTranslation), "", False, SortFields, ListFilters, Nothing, MaximumRows, StartRowIndex)
			Catch ex As System.Exception
				Events.Raise(EventTypes.Exception, "MenuTranslation Management", "ListMenuTranslation Error : " & ex.Message, EventCodes.Framework, ex)
				Return Nothing
			End Try
		End Function

	End Class


	''' <summary>
	''' Each shared method forwards its arguments unchanged to the single manager, so results and
	''' failure sentinels match the manager methods exactly.
	''' </summary>
	Public Shared Function AddTranslation(ByVal MenuTranslationInfo As DrataVia.ValueObjects.MenuTranslation) As Integer
		Return _TranslationManager.AddTranslation(MenuTranslationInfo)
	End Function

	Public Shared Function DeleteMenuTranslation(ByVal MenuTranslationId As Integer) As Boolean
		Return _TranslationManager.DeleteMenuTranslation(MenuTranslationId)
	End Function

	Public Shared Function GetMenuTranslation(ByVal Id As Integer) As DrataVia.ValueObjects.MenuTranslation
		Return _TranslationManager.GetMenuTranslation(Id)
	End Function

	''' <summary>
	''' Callers get an empty string for an unmatched reference and Nothing after an exception.
	''' </summary>
	Public Shared Function GetTranslation(ByVal NameKey As String, ByVal Language As String) As String
		Return _TranslationManager.GetTranslation(NameKey, Language)
	End Function

	Public Shared Function UpdateMenuTranslation(ByVal MenuTranslationInfo As DrataVia.ValueObjects.MenuTranslation) As Boolean
		Return _TranslationManager.UpdateMenuTranslation(MenuTranslationInfo)
	End Function

	''' <summary>
	''' Paging and sorting arguments pass through unchanged, including their defaults.
	''' </summary>
	Public Shared Function ListMenuTranslation(Optional ByVal SortFields As System.Collections.IList = Nothing, Optional ByVal ListFilters As System.Collections.IList = Nothing, Optional ByVal MaximumRows As Integer = 0, Optional ByVal StartRowIndex As Integer = 0) As System.Collections.ArrayList
		Return _TranslationManager.ListMenuTranslation(SortFields, ListFilters, MaximumRows, StartRowIndex)
	End Function

End Class
