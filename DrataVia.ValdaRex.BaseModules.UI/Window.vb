' Embeds a configured page in a frame for each module instance and appends the current user's
' name, email or login to its URL as query parameters. Page_Load reads the stored Window record
' for this control's ID on the first load, or again when a refresh is requested. It builds the
' address, keeps it and the sizes in view-state-backed properties, and registers a client function
' that sets a frame's source by content ID. DuplicateContent and DeleteContent keep the stored
' record in step when a content instance is copied or removed.
Imports DrataVia.ValdaRex.BaseModules.Management
Imports DrataVia.ValdaRex.BaseModules.ValueObjects
Imports DrataVia.Library.Encryption
Imports DrataVia.Library.Context
Imports DrataVia.ValdaRex.Management.Settings

Public Class Window
    Inherits BaseModulesFactory

#Region "Configuration"

    Public Overrides ReadOnly Property ModuleGUID() As String
        Get
            Return "A7979F07-E0B2-40b7-9894-79C9A473BD1F"
        End Get
    End Property

    Public Overrides ReadOnly Property Interactive() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property ModuleName() As String
        Get
            Return "window"
        End Get
    End Property

    Public Overrides ReadOnly Property ConfigPage() As String
        Get
            Return "Window.aspx"
        End Get
    End Property

    Public Overrides Function DeleteContent(ByVal ContentId As Integer) As Boolean
        ' The result is True whatever Windows.Delete does.
        Windows.Delete(ContentId)
        Return True
    End Function

    ''' <summary>
    ''' Copies the description, size, URL and the three parameter names from the source record. The
    ''' target record is created when it does not exist, and updated otherwise.
    ''' </summary>
    Public Overrides Function DuplicateContent(ByVal BaseContentId As Integer, ByVal NewContentId As Integer) As Boolean

        'get module data
        Dim BasewindowInfo As DrataVia.ValdaRex.BaseModules.ValueObjects.Window = Windows.GetInfo(BaseContentId)
        Dim NewWindowInfo As DrataVia.ValdaRex.BaseModules.ValueObjects.Window = Windows.GetInfo(NewContentId)

        If BasewindowInfo Is Nothing Then
            'source has no stored settings, so there is nothing to copy
            Return True
        End If

        If NewWindowInfo Is Nothing Then
            'create new window object
            NewWindowInfo = New DrataVia.ValdaRex.BaseModules.ValueObjects.Window
            ' ContentId is set only on a new object; an existing target keeps its own.
            NewWindowInfo.ContentId = NewContentId
            NewWindowInfo.Description = BasewindowInfo.Description
            NewWindowInfo.Height = BasewindowInfo.Height
            NewWindowInfo.Url = BasewindowInfo.Url
            NewWindowInfo.UserEmail = BasewindowInfo.UserEmail
            NewWindowInfo.UserLogin = BasewindowInfo.UserLogin
            NewWindowInfo.UserName = BasewindowInfo.UserName
            NewWindowInfo.Width = BasewindowInfo.Width
            ' A return of 0 from Windows.Create counts as failure.
            If Windows.Create(NewWindowInfo) = 0 Then
                Return False
            End If
            Return True
        Else
            NewWindowInfo.Description = BasewindowInfo.Description
            NewWindowInfo.Height = BasewindowInfo.Height
            NewWindowInfo.Url = BasewindowInfo.Url
            NewWindowInfo.UserEmail = BasewindowInfo.UserEmail
            NewWindowInfo.UserLogin = BasewindowInfo.UserLogin
            NewWindowInfo.UserName = BasewindowInfo.UserName
            NewWindowInfo.Width = BasewindowInfo.Width
            Return Windows.Update(NewWindowInfo)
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

    ''' <summary>
    ''' Defaults to "Window" until Page_Load sets it to "jan_" plus the control ID. All these
    ''' properties live in view state, so they survive postbacks without reading the record again.
    ''' </summary>
    Public Property FrameName() As String
        Get
            If ViewState("FrameName") Is Nothing Then
                Return "Window"
            Else
                Return ViewState("FrameName")
            End If
        End Get
        Set(ByVal value As String)
            ViewState.Add("FrameName", value)
        End Set
    End Property

    ''' <summary>
    ''' Holds the final frame URL; NSAddress gets the same value, except for the "IE" browser, where
    ''' it is empty.
    ''' </summary>
    Public Property IEAddress() As String
        Get
            If ViewState("IEAddress") Is Nothing Then
                Return ""
            Else
                Return ViewState("IEAddress")
            End If
        End Get
        Set(ByVal value As String)
            ViewState.Add("IEAddress", value)
        End Set
    End Property
    Public Property NSAddress() As String
        Get
            If ViewState("NSAddress") Is Nothing Then
                Return ""
            Else
                Return ViewState("NSAddress")
            End If
        End Get
        Set(ByVal value As String)
            ViewState.Add("NSAddress", value)
        End Set
    End Property


    ''' <summary>
    ''' "*" is returned when nothing is stored; Page_Load assigns the record's Width and Height
    ''' here.
    ''' </summary>
    Public Property Width() As String
        Get
            If ViewState("Width") Is Nothing Then
                Return "*"
            Else
                Return ViewState("Width")
            End If
        End Get
        Set(ByVal value As String)
            ViewState.Add("Width", value)
        End Set
    End Property

    Public Property Height() As String
        Get
            If ViewState("Height") Is Nothing Then
                Return "*"
            Else
                Return ViewState("Height")
            End If
        End Get
        Set(ByVal value As String)
            ViewState.Add("Height", value)
        End Set
    End Property

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Or evaluates both sides. LOADED is set only when a record exists, so an instance without
        ' a record looks it up again on every request.
        If ViewState("LOADED") Is Nothing Or DrataVia.ValdaRex.Management.Settings.Request.NeedsRefresh Then
            'load window data
            Dim vo As DrataVia.ValdaRex.BaseModules.ValueObjects.Window = Windows.GetInfo(ID)
            FrameName = "jan_" & ID

            If Not vo Is Nothing Then
                If vo.Url <> "" Then
                    ' These fields are parameter names, not values; a null or blank one leaves
                    ' that parameter out.
                    Dim UserName As String = If(vo.UserName, String.Empty)
                    Dim UserLogin As String = If(vo.UserLogin, String.Empty)
                    Dim UserEmail As String = If(vo.UserEmail, String.Empty)
                    Dim ur As String = If(vo.Url, String.Empty)

                    UserName = UserName.Trim
                    UserLogin = UserLogin.Trim
                    UserEmail = UserEmail.Trim
                    ur = ur.Trim

                    ' IndexOf > 0 means a "?" after the first character, so every added parameter
                    ' starts with "&". Example: "page.aspx?a=1" with UserEmail "mail" becomes
                    ' "page.aspx?a=1&mail=" followed by the encoded email.
                    If ur.IndexOf("?") > 0 Then
                        'tratar --> there is parameters 

                        'user full name
                        If UserName <> "" Then
                            ur = ur & "&" & UserName & "=" & EncQueryStr(CurrentUser.FullName)
                        End If
                        'user email
                        If UserEmail <> "" Then
                            ur = ur & "&" & UserEmail & "=" & EncQueryStr(CurrentUser.Email)
                        End If
                        'user login
                        If UserLogin <> "" Then
                            ur = ur & "&" & UserLogin & "=" & EncQueryStr(CurrentUser.Login)
                        End If
                    Else
                        ' Without a query string, the first added parameter uses "?" and later
                        ' ones use "&". Example: "page.aspx" with UserName "n" and UserLogin "l"
                        ' becomes "page.aspx?n=<name>&l=<login>".
                        Dim CharSeparator As String = "?"

                        'user full name
                        If UserName <> "" Then
                            ur = ur & CharSeparator & UserName & "=" & EncQueryStr(CurrentUser.FullName)
                            CharSeparator = "&"
                        End If
                        'user email
                        If UserEmail <> "" Then
                            ur = ur & CharSeparator & UserEmail & "=" & EncQueryStr(CurrentUser.Email)
                            CharSeparator = "&"
                        End If
                        'user login
                        If UserLogin <> "" Then
                            ur = ur & CharSeparator & UserLogin & "=" & EncQueryStr(CurrentUser.Login)
                        End If

                    End If


                    Dim Comp As DrataVia.ValdaRex.ValueObjects.UserComplement = CurrentUserComplement


                    ' Runs on the complete URL, after the user parameters have been appended.
                    ur = ReplaceContextQueryStrs(ur)

                    IEAddress = ur

                Else
                    IEAddress = "about:blank"
                End If

                If Request.Browser.Browser = "IE" Then
                    NSAddress = String.Empty
                Else
                    NSAddress = IEAddress
                End If

                Width = vo.Width
                Height = vo.Height

                AddLoadContentScript()
                ' Later postbacks reuse the view state values instead of rebuilding the URL.
                ViewState.Add("LOADED", True)
            End If
        End If


    End Sub

    ''' <summary>
    ''' Registered once per page under "LoadFramedContent", so several Window instances share one
    ''' function. It sets the src of "Fjan_" plus the ID where document.all exists, and of "Djan_"
    ''' plus the ID otherwise. The assignment is built as a string, with URLAddress inside double
    ''' quotes, and run through eval.
    ''' </summary>
    Private Sub AddLoadContentScript()

        If Not Page.ClientScript.IsClientScriptBlockRegistered("LoadFramedContent") Then

            Dim script As String = " function WF_LoadFramedContent(URLAddress,ContentId) {"
            script = script & vbCrLf & "    if(document.all)"
            script = script & vbCrLf & "    {"
            script = script & vbCrLf & "        eval('document.all.Fjan_' + ContentId + '.src = ""' + URLAddress + '""');"
            script = script & vbCrLf & "    }"
            script = script & vbCrLf & "    else"
            script = script & vbCrLf & "    {"
            script = script & vbCrLf & "        eval('document.Djan_' + ContentId + '.src = ""' + URLAddress + '""');"
            script = script & vbCrLf & "    }"
            script = script & vbCrLf & " }"

            ' The last argument, True, makes ASP.NET wrap the text in script tags.
            Page.ClientScript.RegisterClientScriptBlock(Page.GetType, "LoadFramedContent", script, True)

        End If

    End Sub

End Class
