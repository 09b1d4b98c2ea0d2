' Stores, updates, deletes and loads WebService objects through DBContext, and converts text
' values into typed values chosen by a type name. Both Delete overloads end in the same
' integer-keyed call, so deleting by object only needs its Id. Two StringToObject overloads share
' the conversion job. The first relies on the runtime's type lookup and reports bad formats as
' localized text. The second matches keywords in the type name and substitutes default values when
' parsing fails.
Imports DrataVia.DataMapper
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.Globalization
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.Library
Imports DrataVia.Library.CacheManagement
Imports DrataVia.WFWorkflow.Modules.Objects
Imports DrataVia.Objects

Namespace ServiceModules
	Public Module WebServiceCompatibility

		Public Sub Create(ByRef item As Objects.WebService)
			' Object Layer

			DBContext.AddItem(Of Objects.WebService)(item)
		End Sub

		Public Sub Update(ByVal item As Objects.WebService)
			' Object Layer

			DBContext.UpdateItem(Of Objects.WebService)(item)
		End Sub

		Public Sub Delete(ByVal item As Objects.WebService)
			' Object Layer 

			Delete(item.Id)
		End Sub

		Public Sub Delete(ByVal itemId As Integer)
			' The key is passed to DBContext as text, so the integer Id is turned into a string
			' here.
			DBContext.DeleteItem(Of Objects.WebService)(itemId.ToString(), String.Empty, False)
		End Sub

		Public Function GetInfo(ByVal itemId As Integer) As Objects.WebService
			' Only the item id is supplied. The two optional arguments after it are left at their
			' defaults, and the cache type is passed as Undefined.
			Return DBContext.GetItem(Of Objects.WebService)(itemId,,, CacheType.Undefined)
		End Function

#Region " Serialization Methods "

#Region " Data Conversion Methods "

		''' <summary>
		''' Converts string input value to the right type if possible generating an error message otherwise
		''' </summary>
		''' <param name="paramValue"></param>
		''' <param name="paramType"></param>
		''' <param name="errorMsg"></param>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Function StringToObject(ByVal paramValue As String, ByVal paramType As String, ByVal errorMsg As Boolean) As Object
			Try
				' Type.GetType must resolve the name, for example "System.Int32"; "42" with that
				' name returns the boxed integer 42.
				Return Convert.ChangeType(paramValue, Type.GetType(paramType))
			Catch ex1 As FormatException
				' On a format error the caller gets the localized message text in place of a
				' converted value.
				Dim str As String = MngGlossary.GetText("errwebserviceformatexception")

				Return str
			Catch ex2 As Exception
				' Any other failure returns Nothing; a type name that cannot be resolved is one
				' example.
				Return Nothing				' default null value, otherwise generated exceptions !!!

			End Try
		End Function

		''' <summary>
		''' Converts string input value to the right type if possible generating empty values if not possible to do it.
		''' </summary>
		''' <param name="paramValue"></param>
		''' <param name="paramType"></param>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Function StringToObject(ByVal paramValue As String, ByVal paramType As String) As Object
			' Null input returns Nothing without looking at the type name.
			If paramValue IsNot Nothing Then

				' Each test is a case-insensitive substring match on the type name, and the first
				' match returns, so the order of the tests decides the branch.
				If paramType.ToUpper.Contains("STRING") Then
					Return paramValue
				End If

				If paramType.ToUpper.Contains("INT16") Then
					Dim result As Int16
					' Text that fails to parse yields 0 rather than an error: "abc" with
					' "System.Int16" returns 0, while "42" returns 42 as a Short.
					If Int16.TryParse(paramValue, result) = False Then
						Return 0
					Else
						Return CShort(paramValue)
					End If
				End If

				If paramType.ToUpper.Contains("INT32") Then
					Dim result As Int32
					If Int32.TryParse(paramValue, result) = False Then
						Return 0
					Else
						Return CInt(paramValue)
					End If
				End If

				If paramType.ToUpper.Contains("INT64") Then
					Dim result As Int64
					If Int64.TryParse(paramValue, result) = False Then
						Return 0
					Else
						Return CLng(paramValue)
					End If
				End If

				If paramType.ToUpper.Contains("BOOL") Then
					Dim result As Boolean
					If Boolean.TryParse(paramValue, result) = False Then
						Return False
					Else
						Return CBool(paramValue)
					End If
				End If

				' DateTime names match here. Unparsable text returns the current time rather than
				' an empty value.
				If paramType.ToUpper.Contains("DATE") Then
					Dim result As System.DateTime
					If System.DateTime.TryParse(paramValue, result) = False Then
						Return System.DateTime.Now
					Else
						Return CDate(paramValue)
					End If
				End If

				' SByte names also contain BYTE, so they are excluded here and fall through to the
				' SBYTE test further down.
				If paramType.ToUpper.Contains("BYTE") AndAlso Not paramType.ToUpper.Contains("SBYTE") Then
					Dim result As Byte
					If Byte.TryParse(paramValue, result) = False Then
						Return 0
					Else
						Return CByte(paramValue)
					End If
				End If

				If paramType.ToUpper.Contains("CHAR") Then
					Return CChar(paramValue)
				End If

				If paramType.ToUpper.Contains("DOUBLE") Then
					Dim result As Double
					If Double.TryParse(paramValue, result) = False Then
						Return 0
					Else
						Return CDbl(paramValue)
					End If
				End If

				If paramType.ToUpper.Contains("DECIMAL") Then
					Dim result As Decimal
					If Decimal.TryParse(paramValue, result) = False Then
						Return 0
					Else
						Return CDec(paramValue)
					End If
				End If

				' A name reaches this test only if no earlier keyword matched, and the text is
				' then returned as it is.
				If paramType.ToUpper.Contains("OBJECT") Then
					Return paramValue
				End If

				If paramType.ToUpper.Contains("SBYTE") Then
					Dim result As SByte
					If SByte.TryParse(paramValue, result) = False Then
						Return 0
					Else
						Return CSByte(paramValue)
					End If
				End If

				' If no keyword matches, as with "System.Guid", the function returns Nothing.
				If paramType.ToUpper.Contains("SINGLE") Then
					Dim result As Single
					If Single.TryParse(paramValue, result) = False Then
						Return 0
					Else
						Return CSng(paramValue)
					End If
				End If

				' No acceptable value detected 

				Return Nothing

			Else

				' Reference type assignment

				Return Nothing

			End If
		End Function

#End Region 'Data Conversion Methods

#End Region

	End Module
End Namespace
