Imports DrataVia.Library
Imports Xunit

Namespace Library

    ''' <summary>
    ''' The appSettings come from tests/app.config (Tests.dll.config).
    ''' </summary>
    Public Class SettingsTests

        <Fact>
        Public Sub GetSettingReadsAppSettingsOrGivesTheDefault()
            Assert.Equal(42, Settings.GetSetting(Of Integer)("Tests.Library.Number", 5))
            Assert.Equal(5, Settings.GetSetting(Of Integer)("Tests.Library.Missing", 5))
            Assert.Equal("text", Settings.GetSetting(Of String)("Tests.Library.Text", String.Empty))
        End Sub

        <Fact>
        Public Sub ValueThatDoesNotConvertGivesTheDefault()
            Assert.Equal(7, Settings.GetSetting(Of Integer)("Tests.Library.Text", 7))
            Assert.Equal(1.5, Settings.GetSetting(Of Double)("Tests.Library.Decimal", 0))
            Assert.Equal(42, Settings.GetSetting(Of Integer?)("Tests.Library.Number", Nothing))
        End Sub

        <Fact>
        Public Sub TimeSpanIsMinutesOrHoursAndMinutes()
            Assert.Equal(New TimeSpan(1, 30, 0), Settings.GetSetting(Of TimeSpan)("Tests.Library.Minutes", TimeSpan.Zero))
            Assert.Equal(New TimeSpan(2, 15, 0), Settings.GetSetting(Of TimeSpan)("Tests.Library.HoursMinutes", TimeSpan.Zero))
        End Sub

    End Class

End Namespace
