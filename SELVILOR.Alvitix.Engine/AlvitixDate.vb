' Renders an editable date or time field as a label holding a caption, optional column headings
' and one to three HTML inputs, and reads the posted values back into nullable dates. DateMode
' chooses the layout: a single date or time input, or a date plus a time input, or a date plus
' start and end time inputs. RenderContents names the inputs UniqueID, UniqueID & "_TIME" and
' UniqueID & "_END", and LoadPostData reads those same keys, so the suffixes must match in both.
' Value, FinishTime, Title and DateMode survive postbacks through control state, which OnInit
' registers for.
Imports SELVILOR.Alvitix.Objects
Imports System.Web.UI
Imports System.Collections.Specialized
Imports Newtonsoft.Json
Imports System.ComponentModel

<DefaultProperty("Text"), ToolboxData("<{0}:AlvitixDate runat=server />")>
Public Class AlvitixDate
    Inherits AlvitixControl
    Implements IPostBackDataHandler

#Region "Serialization"
    ''' <summary>
    ''' Control-state snapshot; BaseState carries the base control's own state so both levels
    ''' round-trip in one object.
    ''' </summary>
    <Serializable()>
    Private Class DateState
        Public Property BaseState As Object
        Public Property Value As Date?
        Public Property FinishTime As Date?
        Public Property Title As String
        Public Property DateMode As DateTimeField.DateType
    End Class
    Protected Overrides Function SaveControlState() As Object
        Return New DateState With {
            .BaseState = MyBase.SaveControlState,
            .Value = Me.Value,
            .Title = Me.Title,
            .FinishTime = Me.FinishTime,
            .DateMode = Me.DateMode
        }
    End Function
    ''' <summary>
    ''' A savedState that is not a DateState is passed to the base unchanged and leaves this
    ''' control's properties as they are.
    ''' </summary>
    Protected Overrides Sub LoadControlState(savedState As Object)
        Dim state As DateState = TryCast(savedState, DateState)
        Dim basestate As Object = savedState

        If state IsNot Nothing Then
            basestate = state.BaseState

            Me.Value = state.Value
            Me.Title = state.Title
            Me.FinishTime = state.FinishTime
            Me.DateMode = state.DateMode
        End If

        MyBase.LoadControlState(basestate)
    End Sub

    ''' <summary>
    ''' Without this registration the page never calls SaveControlState or LoadControlState for this
    ''' control, so Value, Title and DateMode would be lost on postback.
    ''' </summary>
    Protected Overrides Sub OnInit(e As EventArgs)
        Me.Page.RegisterRequiresControlState(Me)

        MyBase.OnInit(e)
    End Sub
#End Region



    Public Property Value As Date?
    Public Property FinishTime As Date?

    Public Property Title As String

    Public Property DateMode As DateTimeField.DateType

    Protected Overrides ReadOnly Property TagKey As HtmlTextWriterTag
        Get
            Return HtmlTextWriterTag.Label
        End Get
    End Property

    ''' <summary>
    ''' Only the class attribute is written on the outer label; Trim drops the trailing space when
    ''' the field is not required, giving "nfm-field nfm-date".
    ''' </summary>
    Protected Overrides Sub AddAttributesToRender(writer As HtmlTextWriter)
        writer.AddAttribute(HtmlTextWriterAttribute.Class, String.Format("nfm-field nfm-date {0}", If(Me.IsRequired, "required", String.Empty)).Trim)
    End Sub

    ''' <summary>
    ''' Attributes added with AddAttribute attach to the next RenderBeginTag only, so each input
    ''' below repeats the full trigger, validation, required and readonly set instead of sharing it.
    ''' </summary>
    Protected Overrides Sub RenderContents(writer As HtmlTextWriter)
        writer.RenderBeginTag("span")
        writer.WriteEncodedText(Me.Title)
        writer.RenderEndTag()

        ' Both combined modes get a heading row with "Dia" plus a second heading, and only
        ' DateHourStartEnd adds a third, one per input rendered below.
        If Me.DateMode = DateTimeField.DateType.DateHourHour OrElse Me.DateMode = DateTimeField.DateType.DateHourStartEnd Then
            writer.AddAttribute(HtmlTextWriterAttribute.Class, "nfm-subtitle")
            writer.RenderBeginTag("div")
            writer.RenderBeginTag("span")
            writer.WriteEncodedText("Dia")
            writer.RenderEndTag()
            writer.RenderBeginTag("span")
            Dim hourText = If(Me.DateMode = DateTimeField.DateType.DateHourHour, "Hora", "Início")
            writer.WriteEncodedText(hourText)
            writer.RenderEndTag()

            If Me.DateMode = DateTimeField.DateType.DateHourStartEnd Then
                writer.RenderBeginTag("span")
                writer.WriteEncodedText("Fim")
                writer.RenderEndTag()
            End If

            writer.RenderEndTag()
        End If

        writer.AddAttribute("type", If(Me.DateMode = DateTimeField.DateType.TimeOnly, "time", "date"))

        If Me.UpdateSources Then
            writer.AddAttribute("data-ninkitrigger", "true")
        End If
        If Not String.IsNullOrWhiteSpace(Me.ValidationGroup) Then
            writer.AddAttribute("data-validationgroup", Me.ValidationGroup)
        End If
        If Me.IsRequired Then
            writer.AddAttribute("required", "required")
        End If
        If Me.IsReadOnly Then
            writer.AddAttribute("readonly", "readonly")
        End If

        ' An unset Value or Date.MinValue writes no value attribute, leaving the input empty; the
        ' formats match what HTML date and time inputs accept.
        If Me.Value.HasValue AndAlso Me.Value.Value > Date.MinValue Then
            Dim format = If(Me.DateMode = DateTimeField.DateType.TimeOnly, "HH:mm", "yyyy-MM-dd")
            writer.AddAttribute("value", Me.Value.Value.ToString(format))
        End If
        ' Only this first input carries id and data-field; its name is UniqueID, the key
        ' LoadPostData reads first.
        writer.AddAttribute("data-field", Me.ID)
        writer.AddAttribute("name", Me.UniqueID)
        writer.AddAttribute("id", Me.ClientID)
        writer.AddAttribute("class", If(Me.DateMode = DateTimeField.DateType.TimeOnly, "nfm-time", "nfm-date"))
        writer.RenderBeginTag("input")
        writer.RenderEndTag()

        ' In the combined modes the first input shows only the date part of Value, and this input
        ' shows its time of day.
        If Me.DateMode = DateTimeField.DateType.DateHourHour OrElse Me.DateMode = DateTimeField.DateType.DateHourStartEnd Then

            writer.AddAttribute("type", "time")

            If Me.UpdateSources Then
                writer.AddAttribute("data-ninkitrigger", "true")
            End If
            If Not String.IsNullOrWhiteSpace(Me.ValidationGroup) Then
                writer.AddAttribute("data-validationgroup", Me.ValidationGroup)
            End If
            If Me.IsRequired Then
                writer.AddAttribute("required", "required")
            End If
            If Me.IsReadOnly Then
                writer.AddAttribute("readonly", "readonly")
            End If

            If Me.Value.HasValue AndAlso Me.Value.Value > Date.MinValue Then
                writer.AddAttribute("value", Me.Value.Value.ToString("HH:mm"))
            End If
            writer.AddAttribute("class", "nfm-time")
            ' The "_TIME" suffix is the key LoadPostData appends to postDataKey to read this input
            ' back.
            writer.AddAttribute("name", Me.UniqueID & "_TIME")


            writer.RenderBeginTag("input")
            writer.RenderEndTag()

            ' The end-time input reads FinishTime, not Value, and posts under the "_END" suffix.
            If Me.DateMode = DateTimeField.DateType.DateHourStartEnd Then
                writer.AddAttribute("type", "time")
                If Me.UpdateSources Then
                    writer.AddAttribute("data-ninkitrigger", "true")
                End If
                If Not String.IsNullOrWhiteSpace(Me.ValidationGroup) Then
                    writer.AddAttribute("data-validationgroup", Me.ValidationGroup)
                End If
                If Me.IsRequired Then
                    writer.AddAttribute("required", "required")
                End If
                If Me.IsReadOnly Then
                    writer.AddAttribute("readonly", "readonly")
                End If
                If Me.FinishTime.HasValue AndAlso Me.FinishTime.Value > Date.MinValue Then
                    writer.AddAttribute("value", Me.FinishTime.Value.ToString("HH:mm"))
                End If
                writer.AddAttribute("class", "nfm-finish")
                writer.AddAttribute("name", Me.UniqueID & "_END")


                writer.RenderBeginTag("input")
                writer.RenderEndTag()

            End If

        End If

        MyBase.RenderContents(writer)

    End Sub
    ''' <summary>
    ''' Builds Value from the main input, then in combined modes replaces its time with the posted
    ''' "_TIME" value; for example date D with "_TIME" of "09:15" and "_END" of "17:00" gives Value
    ''' D 09:15 and FinishTime D 17:00. Parsing uses Date.TryParse with the current culture, so
    ''' unparseable text counts as empty.
    ''' </summary>
    Public Function LoadPostData(postDataKey As String, postCollection As NameValueCollection) As Boolean Implements IPostBackDataHandler.LoadPostData
        Dim KeyToLook As String
        Dim textValue As String

        KeyToLook = postDataKey
        textValue = postCollection(KeyToLook)

        Dim d As DateTime
        If Not String.IsNullOrWhiteSpace(textValue) AndAlso Date.TryParse(textValue, d) Then
            If Me.DateMode = DateTimeField.DateType.TimeOnly Then

                ' A time-only post keeps just its time of day on today's date, so "14:30" becomes
                ' today at 14:30.
                d = Today.Add(d.TimeOfDay)
            End If
            Me.Value = d
        Else
            Me.Value = Nothing
        End If

        ' When the main input is empty or unparseable, the time parts are skipped and FinishTime
        ' keeps whatever value it had before.
        If Me.Value IsNot Nothing Then

            If Me.DateMode = DateTimeField.DateType.DateHourHour OrElse Me.DateMode = DateTimeField.DateType.DateHourStartEnd Then
                KeyToLook = postDataKey & "_TIME"
                If postCollection.AllKeys.Contains(KeyToLook) Then
                    textValue = postCollection(KeyToLook)
                    ' A missing or unparseable "_TIME" leaves Value at the time of day parsed from
                    ' the main input, usually midnight.
                    If Not String.IsNullOrWhiteSpace(textValue) AndAlso Date.TryParse(textValue, d) Then
                        Me.Value = Me.Value.Value.Date.Add(d.TimeOfDay)
                    End If
                End If

                If Me.DateMode = DateTimeField.DateType.DateHourStartEnd Then
                    KeyToLook = postDataKey & "_END"
                    If postCollection.AllKeys.Contains(KeyToLook) Then
                        textValue = postCollection(KeyToLook)
                        If (Not String.IsNullOrWhiteSpace(textValue)) AndAlso Date.TryParse(textValue, d) Then
                            ' The end time always takes the day of Value, never a day of its own.
                            Me.FinishTime = Me.Value.Value.Date.Add(d.TimeOfDay)
                        Else
                            Me.FinishTime = Nothing
                        End If
                    Else
                        Me.FinishTime = Nothing
                    End If
                End If
            End If


        End If

        ' Returning True makes the page call RaisePostDataChangedEvent, which does nothing here.
        Return True
    End Function


    Public Sub RaisePostDataChangedEvent() Implements IPostBackDataHandler.RaisePostDataChangedEvent

    End Sub

    ''' <summary>
    ''' Fills the control from the DateTimeField whose ID matches this control's ID; with no match,
    ''' every property is left unchanged.
    ''' </summary>
    Public Overrides Sub LoadField(fields As IEnumerable(Of FormField))
        Dim field = FindFormField(Of DateTimeField)(Me.ID, fields)
        If field IsNot Nothing Then
            Me.Value = field.GetValue(Of Date?)(field.DefaultValue, Nothing)
            Me.FinishTime = field.GetValue(Of Date?)(field.EndDefaultValue, Nothing)

            Me.UpdateSources = field.UpdateSources
            Me.IsReadOnly = field.IsReadOnly
            Me.IsRequired = field.IsRequired
        End If
    End Sub
End Class
