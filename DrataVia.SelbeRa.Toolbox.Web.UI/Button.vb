''' <summary>
''' The form's save button: a click saves the form's record through the Subject that the
''' SubjectAdapter beside it names; ItemId and ItemGuid then hold the saved record's key
''' (setting SelbeRa.CampoChave) and GUID (setting SelbeRa.CampoGUID).
''' </summary>
Public Class Button
    Inherits System.Web.UI.WebControls.Button

    Public Property SubjectAdapter As String = "SubjectAdapter1"

    Public ReadOnly Property ItemId As Integer

    Public ReadOnly Property ItemGuid As String

    Public Sub Save(ByVal raiseEvents As Boolean)
        Dim adapter As ISubjectAdapter = TryCast(NamingContainer.FindControl(SubjectAdapter), ISubjectAdapter)
        Dim subj As Subject = adapter?.GetSubject()
        If subj Is Nothing Then Return
        subj.Save(raiseEvents)
        If subj.ValueObject Is Nothing Then Return
        _ItemId = CInt(If(subj.ValueObject.GetProperty(DrataVia.Library.Settings.GetSetting("SelbeRa.CampoChave", "CodigoAutomatico")), 0))
        _ItemGuid = System.Convert.ToString(subj.ValueObject.GetProperty(DrataVia.Library.Settings.GetSetting("SelbeRa.CampoGUID", "GUID")))
    End Sub

    Protected Overrides Sub OnClick(ByVal e As EventArgs)
        MyBase.OnClick(e)
        Save(True)
    End Sub

End Class
