' A multiline text box that, when it has a usable maximum length, shows a "characters left"
' counter after itself. The counter script is read once from an embedded resource and cached in a
' shared field under a lock. It is then registered as a client script block on every load. Render
' adds the maxlength attribute and the keyup/onload handlers, which call textCounter with the span
' whose id is the ClientID plus "-length". It then writes that span, inside a label, after the
' text box.
Imports System.ComponentModel
Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

<DefaultProperty("Text")>
Public Class TextArea
    Inherits TextBox
    Private _Glossary As New LocalGlossary
    ''' <summary>
    ''' Forces true, TextArea's must be Multiline
    ''' </summary>
    Public Overrides Property TextMode As TextBoxMode
        Get
            ' The getter always reports MultiLine and the setter ignores its value, so no markup
            ' or code can switch the control to single-line.
            Return TextBoxMode.MultiLine
        End Get
        Set(value As TextBoxMode)

        End Set
    End Property
    <Category("TextArea")>
    <DefaultValue("")>
    <Description("Class to be used on characters count label")>
    Public Property LengthMessageCss As String
    Private Shared _textAreaScript As String
    Private Shared script_lock As New Object
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        Page.ClientScript.RegisterClientScriptBlock(GetType(TextArea), "DrataVia.ServerControls.TextArea.js", TextAreaScript, True)
    End Sub
    Private Shared ReadOnly Property TextAreaScript As String
        Get
            SyncLock script_lock
                ' A null or whitespace-only cache is read again from the resource on the next
                ' access.
                If String.IsNullOrWhiteSpace(_textAreaScript) Then
                    Using reader As New StreamReader(GetType(TextArea).Assembly.GetManifestResourceStream("DrataVia.ServerControls.TextArea.js"))
                        _textAreaScript = reader.ReadToEnd
                    End Using
                End If
            End SyncLock
            Return _textAreaScript
        End Get
    End Property
    Protected Overrides Sub Render(output As HtmlTextWriter)
        ' A zero, negative or Integer.MaxValue length means no limit, so the control renders as a
        ' plain text box with no counter or handlers.
        If DesignMode OrElse MaxLength <= 0 OrElse MaxLength = Integer.MaxValue Then
            MyBase.Render(output)
            Return
        End If
        Attributes.Add("maxlength", MaxLength.ToString)
        ' The try/catch keeps a missing textCounter function from raising a script error while the
        ' user types.
        Attributes.Add("onkeyup", String.Format("try{{textCounter(this,document.getElementById('{0}-length'),{1});}}catch(ex){{}}", ClientID, MaxLength))
        Attributes.Add("onload", String.Format("try{{textCounter(this,document.getElementById('{0}-length'),{1});}}catch(ex){{}}", ClientID, MaxLength))
        MyBase.Render(output)
        output.AddAttribute("for", ClientID)
        ' For example, CssClass "big" with LengthMessageCss unset gives "textarea-counter big "
        ' before Trim, and "textarea-counter big" after it.
        output.AddAttribute("class", String.Format("textarea-counter {0} {1}", CssClass, If(_LengthMessageCss, String.Empty)).Trim)
        output.RenderBeginTag("label")
        output.AddAttribute("readonly", "readonly")
        output.AddAttribute("id", String.Format("{0}-length", ClientID))
        output.RenderBeginTag("span")
        ' The counter starts at the full MaxLength, and the client handlers update it from there.
        output.WriteEncodedText(MaxLength.ToString)
        output.RenderEndTag()
        output.WriteEncodedText(String.Format(" {0}", _Glossary.GetText("charsleft", Nothing)))
        output.RenderEndTag()


    End Sub

End Class
