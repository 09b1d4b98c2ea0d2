''' <summary>
''' Fixed values of the base modules.
''' </summary>
Public Class Constants

    ''' <summary>
    ''' Name of the Aspose.Slides licence file that the gallery's PowerPoint import hands to
    ''' Aspose.Slides.License.SetLicense (looked up beside the assembly).
    ''' </summary>
    Public Const AsposeLicense As String = "Aspose.Slides.lic"

    ''' <summary>
    ''' Period listed by the birthdays module ("listmode" values 0, 1 and 2).
    ''' </summary>
    Public Enum ListMode As Short
        Today = 0
        CurrentWeek = 1
        CurrentMonth = 2
    End Enum

    ''' <summary>
    ''' Position of a grid pager ("pagermode" values).
    ''' </summary>
    Public Enum PagerMode As Integer
        Bottom = 0
        Top = 1
        BottomTop = 2
    End Enum

End Class
