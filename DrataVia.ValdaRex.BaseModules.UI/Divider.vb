' Renders a content area as a one-row HTML table with one column per divider record stored for
' that content, and copies or deletes those records when the content is duplicated or removed.
' Page_Init reads the records for this control's ID. Each record that has content gets a
' Repository control whose static client ID comes from GetDividerAreaInfo, and every other record
' gets a spacer image of the record's width. GetRepositoryRelations uses the same ID scheme,
' prefixed with DZ, to pair each area of a base content with the area at the same index in a
' copied content, so the pairing relies on both lists coming back in matching order.
Imports System.ComponentModel
Imports System.Data
Imports System.Web.UI
Imports DrataVia.AccessManagement
Imports DrataVia.BaseProviders.FactoryBases
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports DrataVia.Menu
Imports DrataVia.Monitoring
Imports DrataVia.Objects
Imports DrataVia.Library
Imports DrataVia.Globalization
Imports DrataVia.ValdaRex.BaseModules.Management
Imports DrataVia.ValdaRex.Controls
Imports DrataVia.ValdaRex.UI
Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.ValdaRex.ValueObjects.Modules
Imports DrataVia.ValdaRex.BaseModules

''' <summary>
''' Divider class
''' </summary>

Public Class Divider
    Inherits BaseModulesFactory
    Implements IPortalRepositoryCreator
    ''' <summary>
    ''' Module GUID
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property ModuleGUID() As String
        Get
            Return "0E818774-9CA7-4673-8E97-FAC8CE9D7A80"
        End Get
    End Property
    ''' <summary>
    ''' Module name
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property ModuleName() As String
        Get
            Return "divider"
        End Get
    End Property
    ''' <summary>
    ''' Configuration page name
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property ConfigPage() As String
        Get
            Return "Divider.aspx"
        End Get
    End Property
    ''' <summary>
    ''' Interactive
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Interactive() As Boolean
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Delete Content
    ''' </summary>
    ''' <param name="ContentId">The content_id </param>
    ''' <returns></returns>
    ''' <remarks>The Dividers Management-DeleteAll function is called.</remarks>
    Public Overrides Function DeleteContent(ByVal ContentId As Integer) As Boolean
        ' Removes the divider records tied to the content; the result is True unless DeleteAll
        ' throws.
        Management.Divider.DeleteAll(ContentId)
        Return True
    End Function

    ''' <summary>
    ''' Maps each repository area ID of the base content to the area ID at the same index in the new
    ''' content, both prefixed with DZ. Example: a record named "left" under content 5 paired with
    ''' one named "left" under content 9 gives DZleft_5 -&gt; DZleft_9, and unnamed records with Ids
    ''' 3 and 7 give DZCTT_5_DIV_3 -&gt; DZCTT_9_DIV_7.
    ''' </summary>
    Public Function GetRepositoryRelations(BaseContentId As Integer, NewContentId As Integer) As Dictionary(Of String, String) Implements IPortalRepositoryCreator.GetRepositoryRelations
        Dim baseDividerList = Management.Divider.List(BaseContentId)
        Dim newDividersList = Management.Divider.List(NewContentId)

        ' Returns Nothing rather than an empty map when either list is missing or the counts
        ' differ, because index pairing would otherwise match the wrong areas.
        If baseDividerList Is Nothing OrElse newDividersList Is Nothing OrElse baseDividerList.Count() <> newDividersList.Count() Then
            Return Nothing
        End If

        Dim result As New Dictionary(Of String, String)
        For i = 0 To baseDividerList.Count - 1
            ' Dictionary.Add throws if two base records produce the same key, for example two
            ' records with the same Name under one content.
            result.Add($"DZ{GetDividerAreaInfo(baseDividerList.ElementAtOrDefault(i).Name, BaseContentId, baseDividerList.ElementAtOrDefault(i).Id)}", $"DZ{GetDividerAreaInfo(newDividersList.ElementAtOrDefault(i).Name, NewContentId, newDividersList.ElementAtOrDefault(i).Id)}")
        Next
        Return result
    End Function
    ''' <summary>
    ''' Duplicate a content
    ''' </summary>
    ''' <param name="BaseContentId">The original_content_id</param>
    ''' <param name="NewContentId">The new_content_id</param>
    ''' <returns></returns>
    ''' <remarks>The Dividers Management-List function is called.
    ''' The Dividers Management-Create function is called.</remarks>
    Public Overrides Function DuplicateContent(ByVal BaseContentId As Integer, ByVal NewContentId As Integer) As Boolean
        Try
            ' If List returns Nothing, the For Each throws and the Catch turns that into False.
            Dim dividers As IEnumerable(Of ValueObjects.Divider) = Management.Divider.List(BaseContentId)
            Dim newDivider As ValueObjects.Divider

            For Each baseDivider In dividers
                newDivider = New ValueObjects.Divider
                DrataVia.Library.Objects.Clone(newDivider, baseDivider)
                ' Id is reset and ContentId is pointed at the new content, so the copy does not
                ' keep the base record's identity or owner.
                newDivider.Id = 0
                newDivider.ContentId = NewContentId
                ' Create's return value is not checked, so only an exception yields False, and
                ' records created before that exception stay in place.
                Management.Divider.Create(newDivider)
            Next

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Export Content
    ''' </summary>
    ''' <param name="ContentId">The content_id to export</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ExportContent(ByVal ContentId As Integer) As String
        Return ""
    End Function
    ''' <summary>
    ''' Get Content Dependencies
    ''' </summary>
    ''' <param name="ContentId">The content_id to get the dependencies </param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function GetDependencies(ByVal ContentId As Integer) As ArrayList
        Return Nothing
    End Function
    ''' <summary>
    ''' Import Content
    ''' </summary>
    ''' <param name="ContentId">The content_id</param>
    ''' <param name="ContentConfig">The configuration to the content_id</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ImportContent(ByVal ContentId As Integer, ByVal ContentConfig As String) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Page initialization
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        ' The control's own ID string carries the content id, and CType throws if it is not
        ' numeric.
        Dim oTable As IEnumerable(Of ValueObjects.Divider) = Management.Divider.List(CType(ID, Integer))
        ' With no records, nothing is added to the control tree.
        If oTable IsNot Nothing AndAlso oTable.Count >= 1 Then
            Dim Win As New HtmlTable()
            Win.CellPadding = 0
            Win.CellSpacing = 0
            Win.Attributes.Add("class", "divider-table")
            If DrataVia.ValdaRex.Management.Settings.Request.IsEditMode Then
                Win.Width = "99%"
            Else
                Win.Width = "100%"
            End If

            Dim row As New HtmlTableRow

            ' Page info is looked up once from the first record and reused as BasePage for every
            ' repository, since all records were listed for the same content id.
            Dim content = DrataVia.ValdaRex.Management.Content.GetInfo(oTable(0).ContentId)
            For i = 0 To oTable.Count() - 1

                Dim col As New HtmlTableCell
                col.Width = oTable(i).Width
                col.VAlign = "Top"

                If oTable(i).HasContent Then
                    Dim repository As New Controls.Content.Repository
                    repository.ID = GetDividerAreaInfo(oTable(i).Name, oTable(i).ContentId, oTable(i).Id)
                    ' Static client ID mode keeps the rendered id equal to the GetDividerAreaInfo
                    ' value, which is the same string GetRepositoryRelations keys on after the DZ
                    ' prefix.
                    repository.ClientIDMode = ClientIDMode.Static
                    repository.Horizontal = False
                    repository.BasePage = content.PageId
                    repository.Width = Unit.Percentage(100)
                    col.Controls.Add(repository)
                Else
                    ' A column without content holds a blank image of the record's width, so the
                    ' column keeps its space.
                    col.Controls.Add(New LiteralControl($"<img src=""{DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.Root}WFResources/Common/Images/Icons/blank.gif"" width=""{oTable(i).Width}"" />"))
                End If

                row.Cells.Add(col)
            Next

            Win.Rows.Add(row)
            Me.Controls.Add(Win)
        End If
    End Sub

    ''' <summary>
    ''' Builds an area identifier: a named record gives Name_contentId, otherwise
    ''' CTT_contentId_DIV_dividerId. Example: Name "main" with content 12 gives main_12, and a blank
    ''' Name with content 12 and Id 4 gives CTT_12_DIV_4. No return type is declared, so the String
    ''' comes back as Object.
    ''' </summary>
    Private Function GetDividerAreaInfo(ByVal dividerAreaName As String, ByVal contentId As Integer, ByVal dividerId As Integer)
        ' Whitespace-only names count as blank.
        If String.IsNullOrWhiteSpace(dividerAreaName) Then
            Return $"CTT_{contentId}_DIV_{dividerId}"
        End If
        Return $"{dividerAreaName}_{contentId}"
    End Function
End Class
