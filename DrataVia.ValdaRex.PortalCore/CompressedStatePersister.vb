' Shrinks the hidden-field page state by serializing ViewState with LosFormatter, compressing that
' text and storing it as a Pair tagged "COMPRESS". Load looks for the tag after the base load and
' restores the original ViewState, while ControlState passes through uncompressed.
Imports System.CodeDom.Compiler
Imports System.IO
Imports System.Security.Permissions
Imports System.Web
Imports System.Web.UI
Imports System.Web.Configuration
<AspNetHostingPermission(SecurityAction.Demand, Level:=AspNetHostingPermissionLevel.Minimal)> _
Public Class CompressedStatePersister
  Inherits Web.UI.HiddenFieldPageStatePersister

  Public Sub New(page As Web.UI.Page)
    MyBase.New(page)
  End Sub

  Public Overrides Sub Load()
    MyBase.Load()

    Dim pair As Pair = ViewState
    ' Only state written by Save carries the tag, so any other state is left as the base class
    ' loaded it.
    If pair.First = "COMPRESS" Then
      Dim Value As Object = pair.Second
      If Not String.IsNullOrWhiteSpace(Value) Then
        Dim Original As String = Library.Text.Decompress(Value)
        Dim lf As New LosFormatter
        pair = lf.Deserialize(Original)
        ViewState = pair
      End If
    End If

  End Sub

  Public Overrides Sub Save()
    If ViewState IsNot Nothing OrElse ControlState IsNot Nothing Then
      Dim writer As New StringWriter
      Dim formatter As New LosFormatter
      formatter.Serialize(writer, ViewState)
      ' The tagged Pair replaces ViewState, so the base Save that follows writes the compressed
      ' form into the hidden field.
      Dim valor As String = Library.Text.Compress(writer.ToString)
      ViewState = New Pair("COMPRESS", valor)
    End If

    MyBase.Save()
  End Sub

  <Serializable()>
  Public Class PageStateInfo
    Public Property Viewstate As Object
    Public Property ControlState As Object
  End Class

End Class
