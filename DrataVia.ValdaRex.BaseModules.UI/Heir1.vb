' Shows another content item's published content in place of its own. Its own record holds only an
' InheritedContentId, which Page_Load turns into the published item and renders unless the request
' is in Edit or Add mode. The content's prefix decides how it is rendered: "<WFC:" markup is
' parsed into controls, "!@" content is decrypted and shown only to users in its decrypted reader
' roles, and anything else goes through AddContent. Deleting and duplicating work on the record
' that holds the inherited ID, and duplicating copies only that ID, so both copies point at the
' same source.
Imports DrataVia.ValdaRex.BaseModules.Management

Public Class Heir1
    Inherits BaseModulesFactory

#Region " Properties "
    ''' <summary>
    ''' Shared so callers can get the module GUID without an instance; ModuleGUID returns the same
    ''' value.
    ''' </summary>
    Public Shared Function GetGuid() As String
        Return "2C302F8B-DB33-436c-9AF1-1DD00E9725C1"
    End Function

#End Region

#Region " DrataVia.ValdaRex.BaseModules.UI.BaseModulesFactory "
    Public Overrides Function DeleteContent(ByVal ContentId As Integer) As Boolean
        BaseModules.Management.Heir.Delete(ContentId)
        Return True
    End Function

    Public Overrides Function DuplicateContent(ByVal BaseContentId As Integer, ByVal NewContentId As Integer) As Boolean

        Dim objHeir As ValueObjects.Heir = Heir.GetInfo(BaseContentId)
        ' When the source record is missing, the copy is reported as failed, and no record is
        ' created for NewContentId.
        If objHeir Is Nothing Then
            Return False
        End If

        'INSERT
        'SEE IF THE NEW CONTENT-ID ALREADY EXISTS; IF IT DOES, JUST UPDATE. IF NOT, INSERT A NEW ENTRY IN PLACE OF IT
        Dim InsertHeir As ValueObjects.Heir = BaseModules.Management.Heir.GetInfo(NewContentId)
        If InsertHeir Is Nothing Then
            InsertHeir = New ValueObjects.Heir()
            InsertHeir.ContentId = NewContentId
            InsertHeir.InheritedContentId = objHeir.InheritedContentId
            Dim ReturnValue As Integer = BaseModules.Management.Heir.Create(InsertHeir)
            If ReturnValue = 0 Then
                Return False
            Else
                Return True
            End If
        Else
            'UPDATE
            InsertHeir.InheritedContentId = objHeir.InheritedContentId
            Return BaseModules.Management.Heir.Update(InsertHeir)
        End If
    End Function

    Public Overrides Function ExportContent(ByVal ContentId As Integer) As String
        Return ""
    End Function

    Public Overrides Function GetDependencies(ByVal ContentId As Integer) As System.Collections.ArrayList
        Return Nothing
    End Function

    Public Overrides Function ImportContent(ByVal ContentId As Integer, ByVal ContentConfig As String) As Boolean
    End Function

    Public Overrides ReadOnly Property ConfigPage() As String
        Get
            Return "heir.aspx"
        End Get
    End Property

    Public Overrides ReadOnly Property Interactive() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property ModuleGUID() As String
        Get
            Return GetGuid()
        End Get
    End Property

    Public Overrides ReadOnly Property ModuleName() As String
        Get
            Return "heir"
        End Get
    End Property
#End Region

#Region " Page Load "
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim objHeir As ValueObjects.Heir = Management.Heir.GetInfo(Me.ID)
        ' ContentId is converted from Integer to Boolean, so a record with ContentId 0 is skipped.
        If objHeir IsNot Nothing AndAlso objHeir.ContentId Then
            Dim publishedContent As DrataVia.ValdaRex.ValueObjects.PublishedContent = DrataVia.ValdaRex.Management.Content.Published.GetInfo(objHeir.InheritedContentId)
            If publishedContent IsNot Nothing AndAlso publishedContent.ContentId <> 0 Then
                ' "Not a = b" reads as "Not (a = b)", and And evaluates both tests, so content is
                ' shown only when the action is neither Edit nor Add.
                If Not DrataVia.ValdaRex.ValueObjects.RequestSettings.RequestAction.Edit = DrataVia.ValdaRex.Management.Settings.Request.Action _
                    And Not DrataVia.ValdaRex.ValueObjects.RequestSettings.RequestAction.Add = DrataVia.ValdaRex.Management.Settings.Request.Action Then
                    ' The control is shown before the role check, so the "!@" branch below may
                    ' hide it again.
                    Me.ShowMe()
                    If publishedContent.Content.StartsWith("<WFC:") Then
                        'NOTE: THIS TOKEN MUST REFLECT THE OTHER TOKEN INSIDE THE MODULE
                        Const RegisterTag As String = "<%@ Register Assembly=""DrataVia.ValdaRex.Controls"" Namespace=""DrataVia.ValdaRex.Controls.Content"" TagPrefix=""WFC"" %>"
                        ' The register directive is prepended so that ParseControl can resolve the
                        ' "WFC" tag prefix; without it the fragment's tags would not map to the
                        ' controls namespace. The parsed control gets the ID "Parsed_" plus the
                        ' published item's ContentId.
                        Dim oTemp As Object = Me.Page.ParseControl(RegisterTag & publishedContent.Content)
                        oTemp.ID = "Parsed_" & publishedContent.ContentId
                        Me.Controls.Add(oTemp)
                        Return
                    End If

                    If publishedContent.Content.StartsWith("!@") Then
                        ' Both the reader roles and the content are stored encrypted; users
                        ' outside those roles get HideMe and no content is added.
                        If DrataVia.ValdaRex.PortalCore.Security.User.IsInRoles(Library.Encryption.Decrypt(publishedContent.Readers), True, False) Then
                            AddContent(Library.Encryption.Decrypt(publishedContent.Content))
                        Else
                            Me.HideMe()
                        End If
                        Return
                    End If

                    AddContent(publishedContent.Content)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Content that starts with a Register directive is parsed into live controls with the ID
    ''' "Parsed_" plus this control's ID, for example "&lt;%@ Register ... %&gt;&lt;x:Box
    ''' runat=server/&gt;"; anything else, such as "&lt;p&gt;Hi&lt;/p&gt;", is added as a literal.
    ''' Decrypted "!@" content goes through the same test.
    ''' </summary>
    Private Sub AddContent(ByVal ContentString As String)

        If ContentString.StartsWith("<%@ Register") Then
            Dim oTemp As Object = Me.Page.ParseControl(ContentString)
            oTemp.ID = "Parsed_" & Me.ID
            Me.Controls.Add(oTemp)
        Else
            Me.Controls.Add(New LiteralControl(ContentString))
        End If
    End Sub

#End Region
#Region " Controls "

    Protected WithEvents inheritedcontent As System.Web.UI.WebControls.PlaceHolder

#End Region

End Class
