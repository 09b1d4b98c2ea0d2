' A Telerik color picker set up in its constructor with lightweight rendering, an HSV palette and
' button and label captions taken from the glossary. The Text property exposes the selected color
' as an HTML color string, so pages can read and write it like a plain text field.
Imports System.Web
Imports DrataVia.Library
Imports System.Drawing

Public Class ColorPicker
    Inherits Telerik.Web.UI.RadColorPicker

    ''' <summary>
    ''' Each picker gets its own glossary instance, and the constructor reads every caption from it.
    ''' </summary>
    Private _Glossary As New LocalGlossary


    Public Sub New()
        MyBase.New
        Me.RenderMode = Telerik.Web.UI.RenderMode.Lightweight
        ShowIcon = True
        PaletteModes = Telerik.Web.UI.PaletteModes.HSV
        Localization.ApplyButtonText = _Glossary.GetText("apply", Nothing)
        Localization.BlankColorText = _Glossary.GetText("blank", Nothing)
        Localization.CancelButtonText = _Glossary.GetText("cancel", Nothing)
        ' The current-color caption is blanked instead of being looked up.
        Localization.CurrentColorText = String.Empty
        Localization.CustomColor = _Glossary.GetText("custcolor", Nothing)
        Localization.NoColorText = _Glossary.GetText("nocolor", Nothing)
        Localization.PickColorText = _Glossary.GetText("pickcolor", Nothing)
        Localization.RecentColors = _Glossary.GetText("reccolor", Nothing)
        Localization.OkButtonText = _Glossary.GetText("ok", Nothing)
    End Sub

    Public Property Text As String
        Get
            ' ColorTranslator.ToHtml returns a name for known colors (Color.Red gives "Red") and
            ' "#RRGGBB" for others. FromHtml accepts either form.
            Return ColorTranslator.ToHtml(SelectedColor)
        End Get
        Set(value As String)
            SelectedColor = ColorTranslator.FromHtml(value)
        End Set
    End Property
End Class
