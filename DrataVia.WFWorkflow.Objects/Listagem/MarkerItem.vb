' Holds one workflow marker row as a flat set of properties, plus a list of step entries parsed on
' demand from the XML text in ItemSteps and a dictionary of extra named values. Reading StepItems
' runs FixStepName, XML parsing and, when exactly one step is present, UpdateSingleValue, which
' copies that step into the single-step properties. Lookups by name try the fixed properties
' through GetObjectProperty first and fall back to MarkerValues, and GroupByValue resolves
' GroupByPropertyName the same way. Both constructors create MarkerValues, and the dictionary
' lookups depend on it existing.
Imports DrataVia.Data.Objects
Imports DrataVia.Objects
Imports DrataVia.DataMapper.DMPAttributes
Imports System.ComponentModel
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports System.Xml
Imports System.Linq
Imports Newtonsoft.Json

Namespace Listagem

    ''' <summary>
    ''' Binary serialization carries the private step list along with the properties, and
    ''' StepItemInfo is serializable too, so a cached parse survives a round trip.
    ''' </summary>
    <Serializable>
    Public Class MarkerItem
        Implements IWMarker

#Region "IWMarker"
        ''' <summary>
        ''' Newtonsoft skips Id, so an instance rebuilt from JSON has Id 0.
        ''' </summary>
        <JsonIgnore>
        Public Property Id As Integer Implements Interfaces.IWMarker.Id
        Public Property ItemFinish As Date? Implements Interfaces.IWMarker.ItemFinish
        Public Property ItemName As String Implements Interfaces.IWMarker.ItemName
        Public Property ItemOwner As Integer Implements Interfaces.IWMarker.ItemOwner
        Public Property ItemParam1 As String Implements Interfaces.IWMarker.ItemParam1
        Public Property ItemParam2 As String Implements Interfaces.IWMarker.ItemParam2
        Public Property ItemParam3 As String Implements Interfaces.IWMarker.ItemParam3
        Public Property ItemParam4 As String Implements Interfaces.IWMarker.ItemParam4
        Public Property ItemParam5 As String Implements Interfaces.IWMarker.ItemParam5
        Public Property ItemParam6 As String Implements Interfaces.IWMarker.ItemParam6
        Public Property ItemParam7 As String Implements Interfaces.IWMarker.ItemParam7
        Public Property ItemParam8 As String Implements Interfaces.IWMarker.ItemParam8
        Public Property ItemParam9 As String Implements Interfaces.IWMarker.ItemParam9
        Public Property ItemParam10 As String Implements Interfaces.IWMarker.ItemParam10
        Public Property ItemProcessId As Integer Implements Interfaces.IWMarker.ItemProcessId
        Public Property ItemStart As Date? Implements Interfaces.IWMarker.ItemStart
        Public Property ItemStatus As String Implements Interfaces.IWMarker.ItemStatus
        Public Property ItemWorkflowId As Integer Implements Interfaces.IWMarker.ItemWorkflowId
        Public Property MarkerName As String Implements Interfaces.IWMarker.MarkerName
        Public Property MarkerValue As String Implements Interfaces.IWMarker.MarkerValue
        Public Property ExecDate As Date? Implements Interfaces.IWMarker.ExecDate
        Public Property ExecUserId As Integer Implements Interfaces.IWMarker.ExecUserId
        Public Property Finished As Boolean Implements Interfaces.IWMarker.Finished
        Public Property FinishedText As String Implements Interfaces.IWMarker.FinishedText
        Public Property MarkerCount As Integer Implements Interfaces.IWMarker.MarkerCount
        Public Property ProcessId As Integer Implements Interfaces.IWMarker.ProcessId
        Public Property ProcessName As String Implements Interfaces.IWMarker.ProcessName
        Public Property SubProcessName As String Implements Interfaces.IWMarker.SubProcessName
        Public Property SubProcessId As Integer Implements Interfaces.IWMarker.SubProcessId
        Public Property IsLoopSubProcess As Boolean Implements Interfaces.IWMarker.IsLoopSubProcess
        Public Property ItemSteps As String Implements Interfaces.IWMarker.ItemSteps
        Public Property LocationId As Integer Implements Interfaces.IWMarker.LocationId
        Public Property ProcessDeadline As Date? Implements Interfaces.IWMarker.ProcessDeadline
        Public Property ProcessSLA As Integer Implements Interfaces.IWMarker.ProcessSLA
        Public Property ProcessTime As Double? Implements Interfaces.IWMarker.ProcessTime
        Public Property ProcessTimeText As String Implements Interfaces.IWMarker.ProcessTimeText
        Public Property ProcessSLAName As String Implements Interfaces.IWMarker.ProcessSLAName
        Public Property ProcessSLAColor As String Implements Interfaces.IWMarker.ProcessSLAColor
        Public Property ProcessSLAOrder As Integer Implements Interfaces.IWMarker.ProcessSLAOrder
        Public Property StepId As Integer Implements Interfaces.IWMarker.StepId
        Public Property StepName As String Implements Interfaces.IWMarker.StepName
        Public Property StepDeadline As Date? Implements Interfaces.IWMarker.StepDeadline
        Public Property StepSLA As Integer Implements Interfaces.IWMarker.StepSLA
        Public Property StepTime As Double? Implements Interfaces.IWMarker.StepTime
        Public Property StepTimeText As String Implements Interfaces.IWMarker.StepTimeText
        Public Property StepEnd As Date? Implements Interfaces.IWMarker.StepEnd
        Public Property StepFinished As Boolean Implements Interfaces.IWMarker.StepFinished
        Public Property StepStart As Date? Implements Interfaces.IWMarker.StepStart
        Public Property StepSLAText As String Implements Interfaces.IWMarker.StepSLAText
        Public Property StepSLAOrder As Integer Implements Interfaces.IWMarker.StepSLAOrder
        Public Property StepFinishedText As String Implements Interfaces.IWMarker.StepFinishedText
        Public Property StepAttachedUserId As Integer Implements Interfaces.IWMarker.StepAttachedUserId
        Public Property StepAttachedUserName As String Implements Interfaces.IWMarker.StepAttachedUserName
        Public Property CacheCreationDate As DateTimeOffset Implements Interfaces.IWMarker.CacheCreationDate
        Public Property ItemOwnerName As String Implements Interfaces.IWMarker.ItemOwnerName

#End Region

#Region "Extended Properites"

        ''' <summary>
        ''' Excluded from JSON, so serializing never reads this getter and never triggers the XML
        ''' parse.
        ''' </summary>
        <JsonIgnore>
        Public ReadOnly Property StepItems As List(Of StepItemInfo)
            Get
                ' The list is cached after the first successful load. When ItemSteps is blank,
                ' LoadStepItems leaves the field Nothing, so this returns Nothing and every later
                ' read tries the load again.
                If Not _StepItems Is Nothing Then
                    Return _StepItems
                Else
                    LoadStepItems()
                    Return _StepItems
                End If
            End Get
        End Property

        ''' <summary>
        ''' Replaces any parsed list with this one entry and copies it into the step properties.
        ''' Because the field is then set, StepItems will not reparse ItemSteps afterwards.
        ''' </summary>
        Public Sub SetSingleStepItemList(singleValue As StepItemInfo)

            _StepItems = New List(Of StepItemInfo)
            _StepItems.Add(singleValue)
            UpdateSingleValue()

        End Sub

        ''' <summary>
        ''' Splits on the double-quote character, so the parts alternate between text outside and
        ''' inside quotes. Each kept part gets one quote appended back, and the final surplus quote
        ''' is cut off.
        ''' </summary>
        Private Function FixStepName(str As String) As String
            Try

                Dim isFirst As Boolean = True
                Dim sb As New System.Text.StringBuilder
                ' Until a part equal to " etiid=" appears, whitespace-only parts are dropped
                ' together with their quote; after it, every part is kept. For the text a=" "
                ' etiid="1", the blank part is dropped and the result is a=" etiid="1". Text with
                ' no quotes comes back unchanged.
                For Each part In str.Split(Char.Parse("""" & ""))
                    If isFirst AndAlso part = " etiid=" Then isFirst = False
                    If isFirst AndAlso Not String.IsNullOrWhiteSpace(part) Then
                        sb.Append(part & """")
                    ElseIf Not isFirst Then
                        sb.Append(part & """")
                    End If

                Next
                str = sb.ToString
                ' If nothing was kept, for example when the input is just "", the length is 0 and
                ' Substring(0, -1) throws. The Catch then returns str, which by now holds the
                ' empty builder text, not the input.
                Return str.Substring(0, (str.Length - 1))
            Catch ex As Exception
                ' A Nothing input fails at Split and is returned as Nothing.
                Return str
            End Try

        End Function

        ''' <summary>
        ''' Parses ItemSteps into StepItemInfo entries. XmlDocument throws on malformed text, and
        ''' that exception is not caught here, so it reaches whoever read StepItems.
        ''' </summary>
        Private Sub LoadStepItems()

            If Not String.IsNullOrWhiteSpace(Me.ItemSteps) Then
                ' ItemSteps itself is overwritten with the filtered text, so later reads and
                ' copies of this item see the filtered form.
                ItemSteps = FixStepName(ItemSteps)
                Dim items As New List(Of StepItemInfo)

                Dim xmlDoc As New XmlDocument
                xmlDoc.LoadXml(ItemSteps)
                ' Walks the children of the document's first node. That is the root element only
                ' when no declaration or comment comes before it.
                For Each att As XmlNode In xmlDoc.ChildNodes(0).ChildNodes
                    Dim baseItem As New StepItemInfo
                    ' Every child is expected to be an element carrying all eight attributes used
                    ' below. A missing attribute makes Attributes(...) return Nothing, and reading
                    ' .Value on it then throws.
                    baseItem.StepItemId = GetIntValue(att.Attributes("etiid").Value)
                    baseItem.StepId = GetIntValue(att.Attributes("stepid").Value)
                    baseItem.StepName = att.Attributes("name").Value
                    If Not String.IsNullOrWhiteSpace(att.Attributes("stepalias").Value) Then
                        ' A non-blank alias is put in front of the name, so alias "A" and name
                        ' "Review" give "A - Review".
                        baseItem.StepName = String.Format("{0} - {1}", att.Attributes("stepalias").Value, baseItem.StepName)
                    End If
                    baseItem.AttUserId = GetIntValue(att.Attributes("userid").Value)
                    baseItem.StepStart = GetDateValue(att.Attributes("stepstart").Value)
                    baseItem.StepDeadLine = GetDateValue(att.Attributes("deadline").Value)
                    baseItem.stepSLA = GetIntValue(att.Attributes("stepsla").Value)
                    items.Add(baseItem)
                Next

                _StepItems = items
                ' Called only after the field is assigned, so the StepItems call inside it returns
                ' the cached list instead of recursing.
                UpdateSingleValue()

            End If

        End Sub

        ''' <summary>
        ''' Only a list of exactly one entry is copied into the step properties. With zero or
        ''' several entries, the values already on the item are left as they are.
        ''' </summary>
        Private Sub UpdateSingleValue()

            If _StepItems.Count = 1 Then
                Dim singleValue As StepItemInfo = StepItems.First
                StepId = singleValue.StepId
                StepName = singleValue.StepName
                ' GetDateValue returns a non-nullable Date, so a missing or unparsable deadline
                ' arrives here as Date.MinValue, not as an empty nullable.
                StepDeadline = singleValue.StepDeadLine
                StepSLA = singleValue.stepSLA
                ' Always reset to False, whatever value was copied from the source marker.
                StepFinished = False
                StepStart = singleValue.StepStart
                StepAttachedUserId = singleValue.AttUserId
            End If

        End Sub

        ''' <summary>
        ''' Blank and non-numeric text both give 0, so a real 0 and a missing value cannot be told
        ''' apart.
        ''' </summary>
        Private Function GetIntValue(baseValue As String) As Integer
            Dim value As Integer
            If String.IsNullOrWhiteSpace(baseValue) Then
                value = 0
            ElseIf Not IsNumeric(baseValue) Then
                value = 0
            Else
                ' IsNumeric also accepts fractional text, which CType rounds, so "1.5" becomes 2.
                ' A numeric string outside the Integer range passes the check and then throws
                ' OverflowException here.
                value = CType(baseValue, Integer)
            End If

            Return value
        End Function

        ''' <summary>
        ''' Assigning Nothing to a Date yields Date.MinValue, so callers get MinValue, not a null,
        ''' for both blank and badly formatted input.
        ''' </summary>
        Private Function GetDateValue(baseValue As String) As Date
            Dim value As Date
            If String.IsNullOrWhiteSpace(baseValue) Then
                value = Nothing
            Else
                Try
                    ' Only the exact pattern year-month-day, a space, then 24-hour time with
                    ' seconds is accepted. The Nothing provider means the current culture's
                    ' formatting data is used.
                    value = DateTime.ParseExact(baseValue, "yyyy-MM-dd HH:mm:ss", Nothing)
                Catch ex As Exception
                    value = Nothing
                End Try

            End If

            Return value
        End Function

        ''' <summary>
        ''' One parsed step entry. StepEnd is never filled by LoadStepItems, and StepStart is not
        ''' nullable, so an unparsed start shows up as Date.MinValue.
        ''' </summary>
        <Serializable>
        Public Structure StepItemInfo
            Public StepId As Integer
            Public StepName As String
            Public StepDeadLine As Date?
            Public stepSLA As Integer
            Public StepStart As Date
            Public AttUserId As Integer
            Public StepItemId As Integer
            Public StepEnd As Date?
        End Structure

        ''' <summary>
        ''' Nothing until a load that finds non-blank ItemSteps, or until SetSingleStepItemList is
        ''' called. The copy constructor does not copy it, so a copy reparses its own ItemSteps.
        ''' </summary>
        Private _StepItems As List(Of StepItemInfo)

#End Region

#Region "Dynamic Properties"

        ''' <summary>
        ''' True only when the named fixed property currently holds a non-Nothing value. An Integer
        ''' holding 0 still counts, but a Date? with no value or a Nothing string does not, so for
        ''' such names the lookups below fall through to MarkerValues.
        ''' </summary>
        Public Function IsObjectProperty(propertyName As String) As Boolean

            Return Not (GetObjectProperty(propertyName) Is Nothing)

        End Function

        ''' <summary>
        ''' Returns the named fixed property's value boxed as Object. Names not listed, such as
        ''' ItemSteps, StepItems or any unknown name, give Nothing, the same result as a listed
        ''' property whose value is empty.
        ''' </summary>
        Public Function GetObjectProperty(propertyName As String) As Object
            If String.IsNullOrWhiteSpace(propertyName) Then
                Return Nothing
            Else

                Select Case propertyName
                    Case "ExecDate"
                        Return ExecDate
                    Case "ExecUserId"
                        Return ExecUserId
                    Case "Finished"
                        Return Finished
                    Case "Id"
                        Return Id
                    Case "ItemFinish"
                        Return Me.ItemFinish
                    Case "ItemName"
                        Return Me.ItemName
                    Case "ItemOwner"
                        Return Me.ItemOwner
                    Case "ItemParam1"
                        Return Me.ItemParam1
                    Case "ItemParam2"
                        Return Me.ItemParam2
                    Case "ItemParam3"
                        Return Me.ItemParam3
                    Case "ItemParam4"
                        Return Me.ItemParam4
                    Case "ItemParam5"
                        Return Me.ItemParam5
                    Case "ItemParam6"
                        Return Me.ItemParam6
                    Case "ItemParam7"
                        Return Me.ItemParam7
                    Case "ItemParam8"
                        Return Me.ItemParam8
                    Case "ItemParam9"
                        Return Me.ItemParam9
                    Case "ItemParam10"
                        Return Me.ItemParam10
                    Case "ItemProcessId"
                        Return Me.ItemProcessId
                    Case "ItemStart"
                        Return Me.ItemStart
                    Case "ItemStatus"
                        Return Me.ItemStatus
                    Case "ItemWorkflowId"
                        Return Me.ItemWorkflowId
                    Case "MarkerName"
                        Return Me.MarkerName
                    Case "MarkerValue"
                        Return Me.MarkerValue
                    Case "ProcessId"
                        Return Me.ProcessId
                    Case "ProcessName"
                        Return Me.ProcessName
                    Case "SubProcessName"
                        Return Me.SubProcessName
                    Case "SubProcessId"
                        Return Me.SubProcessId
                    Case "IsLoopSubProcess"
                        Return Me.IsLoopSubProcess
                    Case "MarkerCount"
                        Return Me.MarkerCount
                    Case "LocationId"
                        Return Me.LocationId
                    Case "ProcessDeadline"
                        Return Me.ProcessDeadline
                    Case "ProcessSLA"
                        Return Me.ProcessSLA
                    Case "ProcessTime"
                        Return Me.ProcessTime
                    Case "ProcessTimeText"
                        Return Me.ProcessTimeText
                    Case "ProcessSLAName"
                        Return Me.ProcessSLAName
                    Case "ProcessSLAColor"
                        Return Me.ProcessSLAColor
                    Case "ProcessSLAOrder"
                        Return Me.ProcessSLAOrder
                    Case "StepId"
                        Return Me.StepId
                    Case "StepName"
                        Return Me.StepName
                    Case "StepDeadline"
                        Return Me.StepDeadline
                    Case "StepSLA"
                        Return Me.StepSLA
                    Case "StepTime"
                        Return Me.StepTime
                    Case "StepTimeText"
                        Return Me.StepTimeText
                    Case "StepEnd"
                        Return Me.StepEnd
                    Case "StepFinished"
                        Return Me.StepFinished
                    Case "StepStart"
                        Return Me.StepStart
                    Case "StepSLAText"
                        Return Me.StepSLAText
                    Case "StepSLAOrder"
                        Return Me.StepSLAOrder
                    Case "StepFinishedText"
                        Return Me.StepFinishedText
                    Case "StepAttachedUserId"
                        Return Me.StepAttachedUserId
                    Case "StepAttachedUserName"
                        Return Me.StepAttachedUserName
                    Case "CacheCreationDate"
                        Return Me.CacheCreationDate
                    Case "ItemOwnerName"
                        Return Me.ItemOwnerName
                    Case "FinishedText"
                        Return FinishedText
                End Select
                Return Nothing
            End If


        End Function

        ''' <summary>
        ''' Extra values keyed by name. Excluded from JSON, so an instance built through the
        ''' parameterless constructor during deserialization starts with an empty dictionary.
        ''' </summary>
        <JsonIgnore>
        Public Property MarkerValues As Dictionary(Of String, Object)

        ''' <summary>
        ''' Inserts or overwrites the value. The key is not checked against the fixed property
        ''' names, so a value stored under such a name stays hidden by the lookups whenever that
        ''' fixed property is non-Nothing.
        ''' </summary>
        Public Sub SetMarkerPropertyValue(propertyName As String, propertyValue As Object)
            If MarkerValues.ContainsKey(propertyName) Then
                MarkerValues.Item(propertyName) = propertyValue
            Else
                MarkerValues.Add(propertyName, propertyValue)
            End If
        End Sub


        ''' <summary>
        ''' Name used by GroupByValue. It may refer to either a fixed property or a MarkerValues
        ''' key.
        ''' </summary>
        Public Property GroupByPropertyName As String

        ''' <summary>
        ''' Computed on each read, so it follows later changes to the properties, to MarkerValues or
        ''' to GroupByPropertyName itself.
        ''' </summary>
        Public ReadOnly Property GroupByValue As Object
            Get
                Return GetMarkerPropertyValue(GroupByPropertyName)
            End Get
        End Property

        ''' <summary>
        ''' Resolution order: a non-Nothing fixed property, then a MarkerValues entry. A blank
        ''' dictionary value, a missing key or a blank name all give Nothing.
        ''' </summary>
        Public Function GetMarkerPropertyValue(propertyName As String) As Object


            If String.IsNullOrWhiteSpace(propertyName) Then
                Return Nothing
            Else

                If IsObjectProperty(propertyName) Then
                    Return GetObjectProperty(propertyName)
                Else

                    ' The backing field of the MarkerValues property, so this reads the same
                    ' dictionary.
                    If _MarkerValues.ContainsKey(propertyName) Then
                        Dim baseValue = MarkerValues.Item(propertyName)
                        If String.IsNullOrWhiteSpace(baseValue?.ToString()) Then
                            Return Nothing
                        Else
                            ' The þ character is treated as a list separator and shown as "; ", so
                            ' "AþB" comes back as "A; B". A value without it keeps its original
                            ' runtime type, because CStr is used only for the check.
                            If CStr(baseValue).Contains("þ") Then
                                baseValue = CStr(baseValue).Replace("þ", "; ")
                            End If
                            Return baseValue
                        End If

                    Else
                        Return Nothing
                    End If

                End If
            End If


        End Function

        ''' <summary>
        ''' Same resolution as GetMarkerPropertyValue, except that dictionary values are always
        ''' returned as strings. Fixed property values are still returned with their own types, such
        ''' as Integer or Date?.
        ''' </summary>
        Public Function GetMarkerPropertyValueString(propertyName As String) As Object


            If String.IsNullOrWhiteSpace(propertyName) Then
                Return Nothing
            Else

                If IsObjectProperty(propertyName) Then
                    Return GetObjectProperty(propertyName)
                Else

                    If _MarkerValues.ContainsKey(propertyName) Then
                        Dim baseValue = MarkerValues.Item(propertyName)
                        If String.IsNullOrWhiteSpace(baseValue?.ToString()) Then
                            Return Nothing
                        Else
                            If CStr(baseValue).Contains("þ") Then
                                baseValue = CStr(baseValue).Replace("þ", "; ")
                            End If
                            Return baseValue.ToString
                        End If

                    Else
                        Return Nothing
                    End If

                End If
            End If


        End Function


        ''' <summary>
        ''' A non-Nothing fixed property always reports Object, whatever its declared type. A
        ''' dictionary entry reports the runtime type of the stored value, and blank or missing
        ''' entries give Nothing.
        ''' </summary>
        Public Function GetMarkerPropertyType(propertyName As String) As Type
            If String.IsNullOrWhiteSpace(propertyName) Then
                Return Nothing
            Else

                If IsObjectProperty(propertyName) Then
                    Return GetType(Object)
                Else

                    If _MarkerValues.ContainsKey(propertyName) Then
                        Dim baseValue = MarkerValues.Item(propertyName)
                        If String.IsNullOrWhiteSpace(baseValue?.ToString()) Then
                            Return Nothing
                        Else
                            Return baseValue.GetType
                        End If

                    Else
                        Return Nothing
                    End If

                End If
            End If
        End Function

#End Region

        ''' <summary>
        ''' The dictionary must exist before any Set or Get of marker values, and this also applies
        ''' to instances created by deserializers.
        ''' </summary>
        Public Sub New()
            MarkerValues = New Dictionary(Of String, Object)
        End Sub

        ''' <summary>
        ''' Copies the listed members from baseItem, and a Nothing baseItem throws on the first
        ''' read. Members not assigned here keep their defaults: ProcessTimeText, StepTime,
        ''' StepTimeText, StepStart, StepSLAText, StepFinishedText, StepAttachedUserId and
        ''' StepAttachedUserName. No extra values come across from baseItem, so the new instance
        ''' starts with an empty MarkerValues.
        ''' </summary>
        Public Sub New(baseItem As IWMarker, groupPropertyName As String)
            MarkerValues = New Dictionary(Of String, Object)

            With baseItem
                ExecDate = .ExecDate
                ExecUserId = .ExecUserId
                Finished = .Finished
                Id = .Id
                ItemFinish = .ItemFinish
                ItemName = .ItemName
                ItemOwner = .ItemOwner
                ItemParam1 = .ItemParam1
                ItemParam2 = .ItemParam2
                ItemParam3 = .ItemParam3
                ItemParam4 = .ItemParam4
                ItemParam5 = .ItemParam5
                ItemParam6 = .ItemParam6
                ItemParam7 = .ItemParam7
                ItemParam8 = .ItemParam8
                ItemParam9 = .ItemParam9
                ItemParam10 = .ItemParam10
                ItemProcessId = .ItemProcessId
                ItemStart = .ItemStart
                ItemStatus = .ItemStatus
                ' Copied as raw text. Parsing waits until StepItems is first read, and at that
                ' point a single step overwrites the step properties copied below.
                ItemSteps = .ItemSteps
                ItemWorkflowId = .ItemWorkflowId
                MarkerName = .MarkerName
                MarkerValue = .MarkerValue
                ProcessId = .ProcessId
                ProcessName = .ProcessName
                SubProcessId = .SubProcessId
                MarkerCount = .MarkerCount
                SubProcessName = .SubProcessName
                IsLoopSubProcess = .IsLoopSubProcess
                ProcessDeadline = .ProcessDeadline
                ProcessSLA = .ProcessSLA
                LocationId = .LocationId
                ProcessSLAName = .ProcessSLAName
                ProcessSLAColor = .ProcessSLAColor
                ProcessTime = .ProcessTime
                StepId = .StepId
                StepName = .StepName
                StepDeadline = .StepDeadline
                StepSLA = .StepSLA
                StepEnd = .StepEnd
                StepFinished = .StepFinished
                ItemOwnerName = .ItemOwnerName
                FinishedText = .FinishedText
                ProcessSLAOrder = .ProcessSLAOrder
                StepSLAOrder = .StepSLAOrder

                ' Set inside the With block but taken from the parameter, not from baseItem.
                GroupByPropertyName = groupPropertyName
                CacheCreationDate = .CacheCreationDate

            End With


        End Sub

    End Class
End Namespace
