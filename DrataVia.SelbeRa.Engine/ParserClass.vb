' Generates Visual Basic source for a value-object class and a facade class from a stored form
' definition, then compiles that source into DLLs. GenerateValueObjectFacade loads the form,
' converts it to XML, fills XML templates through ParseValueObject and ParseFacade, and writes two
' files named after the form's Apelido. MakeAssemblyValueObjectFacade rebuilds the same file
' names, so it must run after generation with the same FilePath. Name and type mapping goes
' through the replaceable Format object. A true SensibleData attribute on a Property node turns
' the property into a String, maps its DB type to nVarChar and enlarges its size.
Imports System
Imports System.Text
Imports System.Data.OleDb
Imports System.Collections
Imports System.Xml
Imports System.Web
Imports DrataVia.SelbeRa.Structs
Imports DrataVia.SelbeRa.Management
Imports DrataVia.SelbeRa.Toolbox

Public Class ParserClass

#Region "Attributes & Property"

	''' <summary>
	''' Strategy used by every Parse and Get helper for naming and type mapping; replacing it
	''' through Format changes all generated output that follows.
	''' </summary>
	Private objFormat As IClassParserFormat

	Public Property Format() As IClassParserFormat
		Get
			Return objFormat
		End Get
		Set(ByVal Value As IClassParserFormat)
			objFormat = Value
		End Set
	End Property

#End Region

#Region "Constructor"

	''' <summary>
	''' Defaults to ClassParserFormat so the parser works without Format being set.
	''' </summary>
	Public Sub New()
		objFormat = New Engine.ClassParserFormat
	End Sub

#End Region

#Region "ValueObject, Facade"

	''' <summary>
	''' FilePath is joined to the file name with no separator, so it must end with one: "C:\out\"
	''' with Apelido "Client" gives "C:\out\ClientValueObject.vb" and "C:\out\ClientFacade.vb".
	''' </summary>
	Public Sub GenerateValueObjectFacade(intFormID As Integer, FilePath As String)
		Dim objFormInfo As confFormulario
		Dim objInfoDB As DLFormulario
		Dim strPath As String
		Dim XmlDoc As XmlDocument
		Dim ClassName As String
		Dim ClassNameFacade As String
		Dim FileNameValueObject As String
		Dim FileNameFacade As String

		objInfoDB = New DLFormulario
		objFormInfo = objInfoDB.GetInfo_FormID(intFormID, DataTools.CurrentUserId)
		strPath = FilePath


		XmlDoc = XmlDataProxy.Convert(objFormInfo)
		ClassName = objFormInfo.Apelido & "ValueObject"
		ClassNameFacade = objFormInfo.Apelido & "Facade"
		FileNameValueObject = objFormInfo.Apelido & "ValueObject.vb"
		FileNameFacade = objFormInfo.Apelido & "Facade.vb"

		File.Write(strPath & FileNameValueObject, Me.ParseValueObject(ClassName, XmlDoc), -1)
		File.Write(strPath & FileNameFacade, Me.ParseFacade(ClassNameFacade, ClassName), -1)
	End Sub

	'*************************************************
	'* Gera o Assembly para o ValueObject e Facade
	'*************************************************
	Public Sub MakeAssemblyValueObjectFacade(intFormID As Integer, FilePath As String)
		Dim objFormInfo As confFormulario
		Dim objInfoDB As DLFormulario
		Dim ClassNameValueObject As String
		Dim ClassNameFacade As String
		Dim FileNameValueObject As String
		Dim FileNameFacade As String

		objInfoDB = New DLFormulario
		objFormInfo = objInfoDB.GetInfo_FormID(intFormID, DataTools.CurrentUserId)
		Dim strPath As String = FilePath

		ClassNameValueObject = objFormInfo.Apelido & "ValueObject"
		ClassNameFacade = objFormInfo.Apelido & "Facade"
		FileNameValueObject = objFormInfo.Apelido & "ValueObject.vb"
		FileNameFacade = objFormInfo.Apelido & "Facade.vb"

		' The value object is compiled first because the facade is given its DLL as a reference,
		' and CompilaClasse writes that DLL into the same output folder the reference is resolved
		' from.
		CompilaClasse(strPath & FileNameValueObject, ClassNameValueObject)
		CompilaClasse(strPath & FileNameFacade, ClassNameFacade, ClassNameValueObject & ".dll")
	End Sub

	''' <summary>
	''' Each DLL goes into the application's base directory plus its relative search path.
	''' References are always System, System.Data, System.Xml and the Toolbox.Entity DLL from that
	''' folder, plus pstrReferencia when it is not empty.
	''' </summary>
	Private Sub CompilaClasse(strFullPath As String, pstrClasseNome As String, Optional pstrReferencia As String = "")
		Dim arrMsg As New ArrayList
		Dim strFileClasseNome As String
		' A Nothing RelativeSearchPath concatenates as an empty string, leaving just the base
		' directory; the Replace turns any forward slashes into backslashes.
		Dim strPathClasseOutput As String = System.AppDomain.CurrentDomain.BaseDirectory & System.AppDomain.CurrentDomain.RelativeSearchPath & "\"
		strPathClasseOutput = strPathClasseOutput.Replace("/", "\")

		strFileClasseNome = strPathClasseOutput & pstrClasseNome & ".dll"

		arrMsg.Add("System.dll")
		arrMsg.Add("System.Data.dll")
		arrMsg.Add("System.Xml.dll")
		arrMsg.Add(strPathClasseOutput & "DrataVia.SelbeRa.Toolbox.Entity.dll")

		If pstrReferencia <> "" Then
			arrMsg.Add(strPathClasseOutput & pstrReferencia)
		End If

		'*********************************************
		'* CRIA O ASSEMBLY DA CLASSE
		'*********************************************
		Dim C As New DrataVia.SelbeRa.Engine.Compiler
		' The class is built as a library with debug symbols and without optimization.
		C.MakeAssembly(strFullPath, strFileClasseNome, pstrClasseNome, arrMsg, False, "/target:library /debug+ /optimize- ")

	End Sub

	''' <summary>
	''' Replace acts on the whole builder, so each item template's placeholders are filled right
	''' after that item is appended. Filling them only after the loop would give every item the
	''' first node's values.
	''' </summary>
	Public Function ParseValueObject(ClassName As String, XmlDocument As XmlDocument) As String
		Dim strOutput As New StringBuilder
		Dim objNode As XmlNode
		Dim ObjType As Type
		Dim XmlTemplate As XmlDocument = Template.GetXMLTemplateValueObject
		Dim CliWrapperSensibleData As New StringBuilder

		' Monta o Cabecalho da Classe
		strOutput.Append(XmlTemplate.Item("ClassTemplate").Item("Header").InnerText)
		strOutput.Replace("%%ClassName%%", ClassName)
		strOutput.Replace("%%ClassAttribute%%", Me.GetClassAttribute(XmlDocument))
		strOutput.Append(Environment.NewLine)

		' Monta as variaveis Privada
		For Each objNode In XmlDocument.GetElementsByTagName("Property")
			strOutput.Append(XmlTemplate.Item("ClassTemplate").Item("ItemPrivate").InnerText)
			ObjType = GetPropertyType(objNode)
			strOutput.Replace("%%PrivateName%%", Format.FormatPrivateName(objNode.Attributes("Name").Value, ObjType))
			strOutput.Replace("%%PropertyType%%", ObjType.FullName)
			strOutput.Append(Environment.NewLine)
		Next

		' Monta as Propriedades
		For Each objNode In XmlDocument.GetElementsByTagName("Property")
			strOutput.Append(XmlTemplate.Item("ClassTemplate").Item("ItemProperty").InnerText)
			ObjType = GetPropertyType(objNode)
			strOutput.Replace("%%PropertyName%%", Format.FormatPropertyName(objNode.Attributes("Name").Value, ObjType))
			strOutput.Replace("%%PropertyType%%", ObjType.FullName)
			strOutput.Replace("%%PrivateName%%", Format.FormatPrivateName(objNode.Attributes("Name").Value, ObjType))
			strOutput.Replace("%%PropertyAttribute%%", GetPropertyAttribute(objNode))
			strOutput.Append(Environment.NewLine)

			' CType accepts only Boolean text such as "True" or "False"; any other non-blank value
			' throws. Flagged names build a quoted, comma-separated list: Cpf and Email give
			' "Cpf","Email".
			If Not objNode.Attributes("SensibleData") Is Nothing AndAlso Not String.IsNullOrWhiteSpace(objNode.Attributes("SensibleData").Value) AndAlso CType(objNode.Attributes("SensibleData").Value, Boolean) = True Then
				If CliWrapperSensibleData.Length > 0 Then
					CliWrapperSensibleData.Append(",")
				End If
				CliWrapperSensibleData.Append($"""{objNode.Attributes("Name").Value}""")
			End If
		Next

		' With no flagged property the list becomes "_" so the generated list is never empty.
		If CliWrapperSensibleData.Length = 0 Then
			CliWrapperSensibleData.Append("""_""")
		End If

		' Runs before the footer is appended, so this placeholder is filled only in the header and
		' item templates.
		strOutput.Replace("%%SENSIBLEPROPERTIES%%", CliWrapperSensibleData.ToString)

		strOutput.Append(XmlTemplate.Item("ClassTemplate").Item("Footer").InnerText)

		Return strOutput.ToString

	End Function

	''' <summary>
	''' Retorna o tipo da Property dependendo se ele é um campo sensitivo ou não sensitivo
	''' </summary>
	''' <param name="objNode">Node do Xml</param>
	''' <returns>Tipo do Objeto</returns>
	''' <remarks>O tipo depende se ele é sensitivo ou não sensitivo</remarks>
	Private Function GetPropertyType(objNode As XmlNode) As Type
		' A sensible property is typed String whatever its DBType; any other property takes its
		' type from Format.
		If Not objNode.Attributes("SensibleData") Is Nothing AndAlso Not String.IsNullOrWhiteSpace(objNode.Attributes("SensibleData").InnerText) AndAlso CType(objNode.Attributes("SensibleData").InnerText, Boolean) = True Then
			Return GetType(String)
		Else
			Return Format.GetTypeProperty(objNode.Attributes("DBType").Value)
		End If
	End Function

	''' <summary>
	''' Recebe o Type Real e retorna o Type do Data Provider
	''' </summary>
	''' <param name="objNode">Node do XML</param>
	''' <returns>Tipo do tipo de dados</returns>
	Private Function GetAttributeType(objNode As XmlNode) As String

		If Not objNode.Attributes("SensibleData") Is Nothing AndAlso Not String.IsNullOrWhiteSpace(objNode.Attributes("SensibleData").InnerText) AndAlso CType(objNode.Attributes("SensibleData").InnerText, Boolean) = True Then
			Return Format.GetAttributeTypeDB("nVarChar")
		Else
			Return Format.GetAttributeTypeDB(objNode.Attributes("DBType").Value)
		End If

	End Function

	''' <summary>
	''' Size must exist on the node because it is read with no null check; GetPropertyAttribute
	''' calls this only when it does. A blank or non-numeric Size falls back to 100.
	''' </summary>
	Private Function GetPropertySize(objNode As XmlNode) As Integer
		Dim intSize As Integer = 100
		If Not String.IsNullOrWhiteSpace(objNode.Attributes("Size").InnerText) AndAlso IsNumeric(objNode.Attributes("Size").InnerText) Then
			intSize = CType(objNode.Attributes("Size").InnerText, Integer)
		End If

		If Not objNode.Attributes("SensibleData") Is Nothing AndAlso Not String.IsNullOrWhiteSpace(objNode.Attributes("SensibleData").InnerText) AndAlso CType(objNode.Attributes("SensibleData").InnerText, Boolean) = True Then
			' Sensible sizes grow by half and are clamped to 100..4000: 50 gives 75 and then 100,
			' 120 gives 180, and 3000 gives 4500 and then 4000.
			intSize = CType(intSize * 1.5, Integer)
			If intSize < 100 Then intSize = 100
			If intSize > 4000 Then intSize = 4000
		End If

		Return intSize
	End Function

	''' <summary>
	''' Only the two class names are substituted into the Body template; the facade carries no
	''' per-property content.
	''' </summary>
	Public Function ParseFacade(ClassName As String, ClassValueObject As String) As String
		Dim strOutput As New StringBuilder
		Dim XmlTemplate As XmlDocument = Template.GetXMLTemplateFacade

		' Monta o Corpo da Classe
		strOutput.Append(XmlTemplate.Item("ClassTemplate").Item("Body").InnerText)
		strOutput.Replace("%%ClassName%%", ClassName)
		strOutput.Replace("%%ClassValueObject%%", ClassValueObject)

		Return strOutput.ToString

	End Function

	''' <summary>
	''' FieldName and DBType are always emitted; the other attributes appear only when present. Name
	''' "Id" with IsPK "True" and IsNull "False" gives
	''' FieldName("Id"),DBType(...),IsPK(),IsNotNull(). These checks are exact, case-sensitive
	''' string matches, unlike the Boolean conversion used for SensibleData.
	''' </summary>
	Private Function GetPropertyAttribute(XmlNode As XmlNode) As String
		Dim Attributes As String

		Attributes = "FieldName(""" & XmlNode.Attributes("Name").Value & """),"
		Attributes &= "DBType(" & GetAttributeType(XmlNode) & "),"
		If Not IsNothing(XmlNode.Attributes("IsPK")) AndAlso XmlNode.Attributes("IsPK").Value = "True" Then Attributes &= "IsPK()" & ","
		If Not IsNothing(XmlNode.Attributes("IsNull")) AndAlso XmlNode.Attributes("IsNull").Value = "False" Then Attributes &= "IsNotNull()" & ","

		If Not IsNothing(XmlNode.Attributes("Size")) Then
			Attributes &= "Size(" & GetPropertySize(XmlNode) & "),"
		End If

		If Not IsNothing(XmlNode.Attributes("Scale")) Then
			Attributes &= "Scale(" & XmlNode.Attributes("Scale").InnerText & "),"
		End If

		If Not IsNothing(XmlNode.Attributes("Precision")) Then
			Attributes &= "Precision(" & XmlNode.Attributes("Precision").InnerText & "),"
		End If

		If Not IsNothing(XmlNode.Attributes("ControlType")) Then
			Attributes &= "ControlType(""" & XmlNode.Attributes("ControlType").InnerText & """),"
		End If

		' Strips the trailing comma; the string is never empty here because FieldName is always
		' added.
		If Attributes.Length > 0 Then
			Attributes = Attributes.Substring(0, Attributes.Length - 1)
		End If

		Return Attributes

	End Function

	''' <summary>
	''' Turns every CommandText node into a class attribute, and returns an empty string when there
	''' are none.
	''' </summary>
	Private Function GetClassAttribute(XmlDocument As XmlDocument) As String
		Dim Attributes As String
		Dim objNode As XmlNode

		Attributes = ""
		For Each objNode In XmlDocument.GetElementsByTagName("CommandText")

			' The five known types, matched case-sensitively, become named attributes, for example
			' ProcSave("SaveClient"). Any other type, such as Export, becomes
			' ProcGeneric("Export","...") with its text.
			If objNode.Attributes("Type").Value = "ProcDelete" OrElse objNode.Attributes("Type").Value = "ProcSave" OrElse objNode.Attributes("Type").Value = "ProcGetInfo" OrElse objNode.Attributes("Type").Value = "ProcList" OrElse objNode.Attributes("Type").Value = "ProcGetByParent" Then
				Attributes &= objNode.Attributes("Type").Value & "(""" & objNode.InnerText & """),"

			Else
				Attributes &= "ProcGeneric(""" & objNode.Attributes("Type").Value & """,""" & objNode.InnerText & """),"
			End If

		Next

		' Removes the trailing comma left by the loop.
		If Attributes.Length > 0 Then
			Attributes = Attributes.Substring(0, Attributes.Length - 1)
		End If

		Return Attributes
	End Function


#End Region

End Class
