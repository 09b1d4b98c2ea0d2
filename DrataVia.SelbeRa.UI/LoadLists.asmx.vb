' Serves an AjaxControlToolkit CascadingDropDown from script: it reads the parent list's selected
' "FullArea" value and returns the current user's forms in that category as text/value pairs.
Imports System.Web

Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Web.Script.Services
Imports AjaxControlToolkit



Namespace DrataVia.SelbeRa.UI

<System.Web.Services.WebService(Namespace:="http://tempuri.org/")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<ScriptService()> _
Public Class FormPicker1
    Inherits System.Web.Services.WebService

    <WebMethod()> _
    Public Function GetForms(ByVal knownCategoryValues As String, ByVal category As String) As CascadingDropDownNameValue()
        Dim nodes As List(Of CascadingDropDownNameValue) = New List(Of CascadingDropDownNameValue)


        ' ParseKnownCategoryValuesString turns "FullArea:3;" into a dictionary, so the lookup
        ' gives "3" and CInt gives 3.
        Dim cateogoria As Integer = CInt(CascadingDropDown.ParseKnownCategoryValuesString(knownCategoryValues)("FullArea"))  ' knownCategoryValues is in the ol'  key:value; format.

        ' A category of 0 skips the query, so an empty array is returned.
        If (cateogoria <> 0) Then

            Dim fdl As New DrataVia.SelbeRa.Management.DLFormulario()
            Dim tabla As DataTable = fdl.List(DrataVia.SelbeRa.Management.DataTools.CurrentUserId(), cateogoria, False, True, True)

            For Each row As DataRow In tabla.Rows
                ' The title is the shown text and the code is the item value.
                nodes.Add(New CascadingDropDownNameValue(CStr(row("FOR_C_TITULO")), CStr(row("FOR_N_CODIGO"))))
            Next


        End If

        Return nodes.ToArray()

    End Function

End Class


End Namespace
