' Holds message and tab-title settings and converts them to and from a single string of XML.
' SerializeMessage builds a FormMessage element and swaps its angle brackets for |=LT| and |=GT|
' tokens; DesserializeMessage undoes the swap, parses, and refills every property, defaulting
' StartScreen and FirstTab to "0".
Option Strict On
Option Explicit On
Option Infer Off
Imports DrataVia.Objects.Interfaces
Imports DrataVia.SelbeRa.Structs.ValueObjects
Imports System.Xml.Serialization
Imports System.Xml.Linq

<Serializable()> _
Public Class FormMessage

	Private _MustShowMessage As Boolean
	Private _TitleTabForm As String
	Private _TitleTabMessage As String
	Private _UseDefaulTitleTabForm As Boolean
	Private _UseDefaulTitleTabMessage As Boolean
	Private _Message As String
	Private _StartScreen As String
	Private _FirstTab As String

	Public Sub New()

	End Sub

	Public Property MustShowMessage() As Boolean
		Get
			Return _MustShowMessage
		End Get
		Set(ByVal Value As Boolean)
			_MustShowMessage = Value
		End Set
	End Property

	Public Property TitleTabForm() As String
		Get
			Return _TitleTabForm
		End Get
		Set(ByVal Value As String)
			_TitleTabForm = Value
		End Set
	End Property

	Public Property TitleTabMessage() As String
		Get
			Return _TitleTabMessage
		End Get
		Set(ByVal Value As String)
			_TitleTabMessage = Value
		End Set
	End Property

	Public Property UseDefaulTitleTabForm() As Boolean
		Get
			Return _UseDefaulTitleTabForm
		End Get
		Set(ByVal Value As Boolean)
			_UseDefaulTitleTabForm = Value
		End Set
	End Property

	Public Property UseDefaulTitleTabMessage() As Boolean
		Get
			Return _UseDefaulTitleTabMessage
		End Get
		Set(ByVal Value As Boolean)
			_UseDefaulTitleTabMessage = Value
		End Set
	End Property

	Public Property Message() As String
		Get
			Return _Message
		End Get
		Set(ByVal Value As String)
			_Message = Value
		End Set
	End Property

	Public Property StartScreen() As String
		Get
			Return _StartScreen
		End Get
		Set(ByVal Value As String)
			_StartScreen = Value
		End Set
	End Property

	Public Property FirstTab() As String
		Get
			Return _FirstTab
		End Get
		Set(ByVal Value As String)
			_FirstTab = Value
		End Set
	End Property

	''' <summary>
	''' Null or blank titles, StartScreen and FirstTab become empty elements, and a null Message
	''' also yields an empty element that reads back as "". Booleans become True/False text, except
	''' UseDefaulTitleTabMessage, which XElement writes as lowercase true/false; CBool accepts both.
	''' Any &lt; or &gt; inside values is escaped by XElement first, so only markup brackets become
	''' tokens.
	''' </summary>
	Public Function SerializeMessage() As String
		Return New XElement("FormMessage",
							New XElement("MustShowMessage", Me.MustShowMessage.ToString),
							New XElement("TitleTabForm", If(String.IsNullOrWhiteSpace(Me.TitleTabForm), String.Empty, Me.TitleTabForm)),
							New XElement("TitleTabMessage", If(String.IsNullOrWhiteSpace(Me.TitleTabMessage), String.Empty, Me.TitleTabMessage)),
							New XElement("UseDefaulTitleTabForm", Me.UseDefaulTitleTabForm.ToString),
							New XElement("UseDefaulTitleTabMessage", Me.UseDefaulTitleTabMessage),
							New XElement("Message", Me.Message),
							New XElement("StartScreen", If(String.IsNullOrWhiteSpace(Me.StartScreen), String.Empty, Me.StartScreen)),
							New XElement("FirstTab", If(String.IsNullOrWhiteSpace(Me.FirstTab), String.Empty, Me.FirstTab))).ToString.Replace("<", "|=LT|").Replace(">", "|=GT|")
	End Function

	Public Sub DesserializeMessage(ByVal atividadeConfig As String)
		' Empty input leaves Message, titles and flags unchanged and only sets StartScreen and
		' FirstTab to "0".
		If String.IsNullOrWhiteSpace(atividadeConfig) Then
			Me.StartScreen = "0"
			Me.FirstTab = "0"
			Exit Sub
		End If
		' Every element read below must exist, because .Value is called on each lookup directly; a
		' missing one raises an exception, as does malformed XML in Parse.
		Dim msg As XElement = XElement.Parse(atividadeConfig.Replace("|=LT|", "<").Replace("|=GT|", ">"))
		Me.Message = msg.Element("Message").Value
		Me.MustShowMessage = CBool(msg.Element("MustShowMessage").Value)
		Me.TitleTabForm = msg.Element("TitleTabForm").Value
		Me.TitleTabMessage = msg.Element("TitleTabMessage").Value
		Me.UseDefaulTitleTabForm = CBool(msg.Element("UseDefaulTitleTabForm").Value)
		Me.UseDefaulTitleTabMessage = CBool(msg.Element("UseDefaulTitleTabMessage").Value)
		' Blank values fall back to "0", so an element written empty by SerializeMessage, e.g.
		' StartScreen "", reads back as "0", not "".
		Me.StartScreen = If(String.IsNullOrWhiteSpace(msg.Element("StartScreen").Value), "0", msg.Element("StartScreen").Value)
		Me.FirstTab = If(String.IsNullOrWhiteSpace(msg.Element("FirstTab").Value), "0", msg.Element("FirstTab").Value)
	End Sub

End Class
