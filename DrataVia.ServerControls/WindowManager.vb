' Sets up a RadWindowManager during Init. Each caption of the window UI is looked up in the
' Glossary by a lowercase key, and then fixed defaults make windows modal, reloaded each time they
' are shown and kept inside the screen.
Imports DrataVia.Globalization
Imports Telerik.Web.UI

Public Class WindowManager
    Inherits Telerik.Web.UI.RadWindowManager

    Private Sub WindowManager_Init(sender As Object, e As EventArgs) Handles Me.Init
        Me.Localization.Cancel = Glossary.GetText("cancel", Nothing)
        Me.Localization.Close = Glossary.GetText("close", Nothing)
        Me.Localization.Maximize = Glossary.GetText("maximize", Nothing)
        Me.Localization.Minimize = Glossary.GetText("minimize", Nothing)
        Me.Localization.No = Glossary.GetText("no", Nothing)
        Me.Localization.OK = Glossary.GetText("ok", Nothing)
        Me.Localization.PinOff = Glossary.GetText("pinoff", Nothing)
        Me.Localization.PinOn = Glossary.GetText("pinon", Nothing)
        Me.Localization.Reload = Glossary.GetText("reload", Nothing)
        Me.Localization.Restore = Glossary.GetText("restore", Nothing)
        Me.Localization.Yes = Glossary.GetText("yes", Nothing)

        ' These run in Init, after attributes from markup have been applied, so they replace any
        ' values set on the tag.
        Me.ReloadOnShow = True
        Me.KeepInScreenBounds = True
        Me.Modal = True
        Me.ShowContentDuringLoad = False
        Me.VisibleStatusbar = False
        ' Behaviors is assigned, not OR-ed, so Minimize and Pin stay off even though their
        ' captions are localized.
        Me.Behaviors = WindowBehaviors.Resize Or WindowBehaviors.Close Or WindowBehaviors.Maximize Or WindowBehaviors.Move
    End Sub

End Class
