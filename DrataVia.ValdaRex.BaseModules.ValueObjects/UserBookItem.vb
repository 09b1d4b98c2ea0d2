''' <summary>
''' Holds a person's Id, name, company, area, extension, email, home, mobile and work telephones,
''' job title and two free text fields. It has no mapping attributes and no Equals override, so
''' instances compare by reference.
''' </summary>
<Serializable()> _
Public Class UserBookItem
    Public Overridable Property Id() As Integer
    Public Overridable Property Name() As String
    Public Overridable Property Company() As String
    Public Overridable Property Area() As String
    Public Overridable Property Extension() As String
    Public Overridable Property Email() As String
    Public Overridable Property HomeTelephone() As String
    Public Overridable Property MobileTelephone() As String
    Public Overridable Property WorkTelephone() As String
    Public Overridable Property JobTitle() As String
    Public Overridable Property Free1() As String
    Public Overridable Property Free2() As String
End Class
