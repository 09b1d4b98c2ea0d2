' Exposes Subject as a String beside GetSubject, which returns a Subject object.
Option Strict Off
Option Explicit On

Imports System.Web.UI

Imports DrataVia.ValdaRex.PortalCore
Public Interface ISubjectAdapter
    Property Subject As String
    Function GetSubject() As Subject
End Interface
