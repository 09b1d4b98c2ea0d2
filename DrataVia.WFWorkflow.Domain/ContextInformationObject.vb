' Describes one context value that can be picked in a rule editor, with the text shown in the
' drop-down and a rule text taken from the glossary. The constructor stores the value, type and
' module, places the image under "/WFContent/WFWorkflow/", and then has LoadValues fill
' DropDownText and RuleText according to the item type. Equality and hashing use only
' DropDownText, ignoring case, so two entries with the same identifier count as equal.
Imports DrataVia.WFWorkflow.Objects

<Serializable>
Public Class ContextInformationObject
	Implements Objects.Interfaces.IContextInformation

#Region "PROPRIEDADES"

	Public Property Value As String Implements Objects.Interfaces.IContextInformation.Value
	Public Property RuleText As String Implements Objects.Interfaces.IContextInformation.RuleText
	Public Property DropDownText As String Implements Objects.Interfaces.IContextInformation.DropDownText
	Public Property ItemType As String Implements Objects.Interfaces.IContextInformation.ItemType
	Public Property ImageURL As String Implements Objects.Interfaces.IContextInformation.ImageURL
	Public Property ModuleName As String Implements Objects.Interfaces.IContextInformation.ModuleName

#End Region

	Public Sub New(itValue As String, itType As String, identifier As String, itModule As String, itImage As String)
		Me.Value = itValue
		Me.ItemType = itType
		Me.ModuleName = itModule
		Me.ImageURL = $"/WFContent/WFWorkflow/{itImage}"
		' In VB, properties passed ByRef are copied back after the call, so this is how
		' DropDownText and RuleText get set.
		LoadValues(Me.ItemType, identifier, Me.DropDownText, Me.RuleText, itModule)
	End Sub

	Private Sub LoadValues(fieldType As String, fieldIdentifier As String, ByRef dropDownText As String, ByRef ruleText As String, moduleName As String)

		' The drop-down text is always the raw identifier; a type not matched below leaves
		' RuleText unset.
		dropDownText = fieldIdentifier

		Select Case fieldType.ToUpper()
			Case "ITEMDATA"
				Dim spId As String() = fieldIdentifier.Split(":")

				' Exactly one colon is needed: "Form[7]:cpf" gives spId(0)="Form[7]" and
				' spId(1)="cpf", while zero or several colons fall through to the generic
				' rulevalue text.
				If (UBound(spId) = 1) Then
					If (String.IsNullOrWhiteSpace(moduleName)) Then
						ruleText = String.Format(MngGlossary.GetText("rulefldvalue"), spId(1), spId(0))
					Else
						ruleText = String.Format(MngGlossary.GetText("rulemodvalue"), spId(1), moduleName.ToLower(), spId(0))
					End If
					' Leaving here keeps the generic text below from overwriting the
					' field-specific rule text.
					Return
				End If

				ruleText = String.Format(MngGlossary.GetText("rulevalue"), fieldIdentifier.ToLower())

			Case "ZURICONTEXT"
				ruleText = String.Format(MngGlossary.GetText("ruleprop"), fieldIdentifier.ToLower())

			Case "PORTALCONTEXT"
				ruleText = String.Format(MngGlossary.GetText("rulectx"), fieldIdentifier.ToLower())

			Case "ACTIVITYEXEC"
				' Unlike the other types, the activity identifier keeps its original case.
				ruleText = String.Format(MngGlossary.GetText("ruleactv"), fieldIdentifier)

		End Select
	End Sub

	Public Overrides Function Equals(obj As Object) As Boolean
		Dim context As ContextInformationObject = TryCast(obj, ContextInformationObject)

		If (context Is Nothing) Then
			Return False
		End If

		' Only DropDownText is compared, and GetHashCode uses the same case-insensitive comparer
		' so hashed collections stay consistent.
		Return context.DropDownText.Equals(Me.DropDownText, StringComparison.InvariantCultureIgnoreCase)
	End Function

	Public Overrides Function GetHashCode() As Integer
		Return StringComparer.InvariantCultureIgnoreCase.GetHashCode(Me.DropDownText)
	End Function
End Class
