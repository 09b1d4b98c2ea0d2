''' <summary>
''' Stores, reads, updates, deletes and lists message records through the data mapper, and renders
''' them as an RSS 2.0 feed string. The public shared methods each hand straight off to one private
''' instance of the nested management class, which is created when the outer class is first used.
''' Its constructor registers the connection mapping before any data call can run. Each data method
''' except the feed builder catches its own exceptions, raises an error monitoring event and returns
''' a marker value (-1, False or Nothing). The feed builder lets exceptions reach the caller.
''' </summary>
Public Class Message
    ''' <summary>
    ''' The single shared instance is created when Message is initialised, so the connection mapping
    ''' in its constructor is registered before the first add, get or list call reaches the data
    ''' mapper.
    ''' </summary>
    Private Shared _MsgManagement As new MessageManagement
    Private Class MessageManagement
        Public Sub New
            ' The setting falls back to an empty string when it is absent, and blank or whitespace
            ' values register no mapping for the message type.
            Dim conn As String = DrataVia.Library.Settings.GetSetting(Of String)("WFFramework.ConnectionAlias", String.Empty)
            If Not String.IsNullOrWhiteSpace(conn) Then
                DrataVia.DataMapper.DBContext.AddConnStringMapping(Gettype(Objects.WFMessage).FullName, conn)
            End If
        End Sub
        ''' <summary>
        ''' Callers tell failure apart by the -1 result; on success the Id is read from the object
        ''' as it stands after AddItem returns.
        ''' </summary>
        Public Function AddMessage(ByVal MessageInfo As Objects.WFMessage) As Integer
            Try
                DataMapper.DBContext.AddItem(Of Objects.WFMessage)(MessageInfo)
                Return MessageInfo.Id
            Catch ex As Exception
               Monitoring.Events.Raise(Monitoring.EventTypes.ErrorEvt, "Message Management", "AddMessage Error : " & ex.Message, Monitoring.EventCodes.ManagementError, ex)
                Return -1
            End Try
        End Function
        Public Function DeleteMessage(ByVal MessageId As Integer) As Boolean
            Try
                ' The data mapper takes the key as text, so the integer Id is converted here.
                DataMapper.DBContext.DeleteItem(Of Objects.WFMessage)(MessageId.ToString)
                Return True
            Catch ex As Exception
               DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.ErrorEvt, "Message Management", "DeleteMessage Error : " & ex.Message, Monitoring.EventCodes.ManagementError, ex)
                Return False
            End Try
        End Function
        Public Function GetMessage(ByVal Id As Integer) As Objects.WFMessage
            Try
                ' Any exception is logged and turned into Nothing, so callers cannot tell a failed
                ' read from a null result.
                Return DataMapper.DBContext.GetItem(Of Objects.WFMessage)(Id)
            Catch ex As Exception
                DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.ErrorEvt, "Message Management", "GetMessage Error : " & ex.Message, Monitoring.EventCodes.ManagementError, ex)
                Return Nothing
            End Try
        End Function
        Public Function UpdateMessage(ByVal MessageInfo As Objects.WFMessage) As Boolean
            Try
                DataMapper.DBContext.UpdateItem(MessageInfo)
                Return True
            Catch ex As Exception
                DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.ErrorEvt, "Message Management", "UpdateMessage Error : " & ex.Message, Monitoring.EventCodes.ManagementError, ex)
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Missing dates narrow the listing to the current day, and the row limits pass unchanged
        ''' to the data mapper.
        ''' </summary>
        Public Function ListMessage(Optional ByVal Category As String = Nothing, Optional ByVal StartDate As DateTime? = Nothing, Optional ByVal EndDate As DateTime? = Nothing, Optional ByVal MaximumRows As Integer = 0, Optional ByVal StartRowIndex As Integer = 0) As IEnumerable(Of Objects.WFMessage)
            Try
                ' For a nullable DateTime, the Is Nothing test and HasValue = False match the same
                ' case; only a missing start is replaced, with midnight today.
                If StartDate Is Nothing OrElse StartDate.HasValue = False Then
                    StartDate = Now().Date
                End If
                If EndDate Is Nothing OrElse EndDate.HasValue = False Then
                    ' The default end is 23:59:59 today, so the range with a default start covers
                    ' one full day, for example 00:00:00 to 23:59:59 on the same date.
                    EndDate = Now().Date.AddHours(23).AddMinutes(59).AddSeconds(59)
                End If
                Dim filters As DataMapper.DMPAttributes.FilterItem = DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateRangeFilter("PublishDate", StartDate, EndDate))
                ' A category, when given, is ANDed onto the date range filter, so both conditions
                ' must hold.
                If Not String.IsNullOrEmpty(Category) Then filters.AndFilter.Add(DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("Category", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Like, Category, True)))
                Dim msgs As IEnumerable(Of Objects.WFMessage) = DrataVia.DataMapper.DBContext.ListItems(Of Objects.WFMessage)(DataMapper.Sort.CreateSortList("PublishDate", True), filters, , MaximumRows, StartRowIndex)
                Return msgs
            Catch ex As Exception
                DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.ErrorEvt, "Message Management", "ListMessage Error : " & ex.Message, Monitoring.EventCodes.ManagementError, ex)
                Return Nothing
            End Try
        End Function
        ''' <summary>
        ''' With a blank pattern the filter stays Nothing, and distinct categories are requested
        ''' with no filter.
        ''' </summary>
        Public Function ListMessageCategories(ByVal SearchPattern As String) As IEnumerable
            Try
                Dim filters As DataMapper.DMPAttributes.FilterItem = Nothing
                If Not String.IsNullOrWhiteSpace(SearchPattern) Then
                    filters = DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("Category", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Like, SearchPattern, True))
                End If
                Dim cats As IEnumerable = DrataVia.DataMapper.DBContext.ListDistinctValues(Of Objects.WFMessage)("Category", True, filters)
                Return cats
            Catch ex As Exception
                Monitoring.Events.Raise(Monitoring.EventTypes.ErrorEvt, "Message Management", "ListMessageCategories Error : " & ex.Message, Monitoring.EventCodes.ManagementError, ex)
                Return Nothing
            End Try
        End Function
        ''' <summary>
        ''' No Try block surrounds this method, so data or role lookup errors reach the caller
        ''' instead of being logged here.
        ''' </summary>
        Public Function GetMessageRSS(ByVal RSSTitle As String, ByVal RSSLink As String, ByVal RSSDescription As String, Optional UserName As String = Nothing, Optional ByVal CategoryName As String = Nothing, Optional ByVal RecordCount As Integer = 0) As String
            ' With no explicit user name, the name of the authenticated web user is used when an
            ' HTTP context exists; otherwise UserName stays blank.
            If String.IsNullOrWhiteSpace(UserName) AndAlso Not System.Web.HttpContext.Current Is Nothing AndAlso System.Web.HttpContext.Current.User.Identity.IsAuthenticated Then
                UserName = System.Web.HttpContext.Current.User.Identity.Name
            End If
            Dim filters As DataMapper.DMPAttributes.FilterItem = Nothing
            If Not String.IsNullOrEmpty(CategoryName) Then
                filters = DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("Category", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Like, CategoryName, True))
            End If
            ' Unlike ListMessage, no date range applies here, and RecordCount goes to the data
            ' mapper as the row limit with start index 0.
            Dim msgs As IEnumerable(Of Objects.WFMessage) = DrataVia.DataMapper.DBContext.ListItems(Of Objects.WFMessage)(DataMapper.Sort.CreateSortList("PublishDate", True), filters, , RecordCount, 0)

            ' Text values are wrapped in CDATA so markup or ampersands in titles and descriptions
            ' do not have to be escaped.
            Dim rssDoc As String = "<?xml version=""1.0"" encoding=""UTF-8"" ?>" & vbNewLine
            rssDoc &= "<rss version=""2.0"">" & vbNewLine & "<channel>" & vbNewLine
            rssDoc &= "<title><![CDATA[" & RSSTitle & "]]></title>" & vbNewLine
            rssDoc &= "<link><![CDATA[" & RSSLink & "]]></link>" & vbNewLine
            rssDoc &= "<description><![CDATA[" & RSSDescription & "]]></description>" & vbNewLine
            If Not String.IsNullOrWhiteSpace(CategoryName) Then
                rssDoc &= "<category><![CDATA[" & CategoryName & "]]></category>"
            End If
            rssDoc &= "<generator>WFFramework RSS Generator</generator>" & vbNewLine
            ' In RSS 2.0, ttl gives the number of minutes a reader may cache the feed.
            rssDoc &= "<ttl>3</ttl>" & vbNewLine
            For Each msg As Objects.WFMessage In msgs
                ' A message is skipped only when it names Readers and either there is no user name
                ' or the user is not in those roles; messages with blank Readers are always
                ' included.
                If Not (Not String.IsNullOrWhiteSpace(msg.Readers) And (String.IsNullOrWhiteSpace(UserName) OrElse Not AccessManagement.Security.IsUserInRoles(UserName, msg.Readers))) Then
                    rssDoc &= "<item>" & vbNewLine
                    rssDoc &= "<category><![CDATA[" & msg.Category & "]]></category>" & vbNewLine
                    rssDoc &= "<title><![CDATA[" & msg.Title & "]]></title>" & vbNewLine
                    ' The Id is appended as a fragment when the link has no '#' or begins with
                    ' one; for example, link "page.aspx" with Id 7 becomes "page.aspx#7".
                    If msg.Link.IndexOf("#") < 1 Then
                        rssDoc &= "<link><![CDATA[" & msg.Link & "#" & msg.Id & "]]></link>" & vbNewLine
                    Else
                        rssDoc &= "<link><![CDATA[" & msg.Link & "]]></link>" & vbNewLine
                    End If
                    ' Line breaks in the body become <br> tags so feed readers that render HTML
                    ' keep the paragraphs.
                    rssDoc &= "<description><![CDATA[" & msg.Message.Replace(vbNewLine, "<br>" & vbNewLine) & "]]></description>" & vbNewLine
                    ' The "r" format gives RFC 1123 text in UTC, as RSS pubDate requires, and the
                    ' invariant culture keeps day and month names in English.
                    rssDoc &= "<pubDate>" & msg.PublishDate.ToUniversalTime().ToString("r", System.Globalization.CultureInfo.InvariantCulture) & "</pubDate>" & vbNewLine
                    rssDoc &= "</item>" & vbNewLine
                End If
            Next
            rssDoc &= "</channel>" & vbNewLine & "</rss>" & vbNewLine
            Return rssDoc
        End Function
    End Class
    ''' <summary>
    ''' Returns the new Id, or -1 when the add failed and an error event was raised.
    ''' </summary>
    Public Shared Function AddMessage(ByVal MessageInfo As Objects.WFMessage) As Integer
        Return _MsgManagement.AddMessage(MessageInfo)
    End Function
    Public Shared Function DeleteMessage(ByVal MessageId As Integer) As Boolean
        Return _MsgManagement.DeleteMessage(MessageId)
    End Function
    Public Shared Function GetMessage(ByVal Id As Integer) As Objects.WFMessage
        Return _MsgManagement.GetMessage(Id)
    End Function
    Public Shared Function UpdateMessage(ByVal MessageInfo As Objects.WFMessage) As Boolean
        Return _MsgManagement.UpdateMessage(MessageInfo)
    End Function
    ''' <summary>
    ''' All arguments pass straight through, so the one-day default window applies here too.
    ''' </summary>
    Public Shared Function ListMessage(Optional ByVal Category As String = Nothing, Optional ByVal StartDate As DateTime? = Nothing, Optional ByVal EndDate As DateTime? = Nothing, Optional ByVal MaximumRows As Integer = 0, Optional ByVal StartRowIndex As Integer = 0) As IEnumerable(Of Objects.WFMessage)
        Return _MsgManagement.ListMessage(Category, StartDate, EndDate, MaximumRows, StartRowIndex)
    End Function
    Public Shared Function ListMessageCategories(ByVal SearchPattern As String) As IEnumerable
        Return _MsgManagement.ListMessageCategories(SearchPattern)
    End Function
    ''' <summary>
    ''' The feed is returned as a string; exceptions from the builder are not caught here.
    ''' </summary>
    Public Shared Function GetMessageRSS(ByVal RSSTitle As String, ByVal RSSLink As String, ByVal RSSDescription As String, Optional UserName As String = Nothing, Optional ByVal CategoryName As String = Nothing, Optional ByVal RecordCount As Integer = 0) As String
        Return _MsgManagement.GetMessageRSS(RSSTitle, RSSLink, RSSDescription, UserName, CategoryName, RecordCount)
    End Function
End Class
