' Lets a user upload an XML file as a data source for the parent DataSourceConfig form and keeps
' the data source object in ViewState between postbacks. The upload handler resolves the form id,
' saves the file under that form's physical folder, records its form-relative path and hides the
' upload controls. The upload, and InitializeControl on an already saved source, both ask the
' parent form to run a test. TestDataSource executes the XML source and stores one return value
' per result column.
Imports System.IO
Imports System.Web
Imports DrataVia.Library
Imports SELVILOR.Alvitix.Management
Imports SELVILOR.Alvitix.Objects

Public Class DataSourceXML
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Get or sets the datasource in ViewState
    ''' </summary>
    ''' <value>The DS datasource</value>
    ''' <returns>It recover the info in ViewState</returns>
    Public Property DataSourceInfo As SELVILOR.Alvitix.Objects.DataSource
        Get
            Return If(Me.ViewState("DataSourceInfo") Is Nothing, Nothing, DirectCast(Me.ViewState("DataSourceInfo"), SELVILOR.Alvitix.Objects.DataSource))
        End Get
        Set(value As SELVILOR.Alvitix.Objects.DataSource)
            Me.ViewState.Add("DataSourceInfo", value)
        End Set
    End Property

    ''' <summary>
    ''' Get the parent control
    ''' </summary>
    ''' <value>DataSourceConfig form</value>
    ''' <returns>DataSourceConfig form</returns>
    Public ReadOnly Property ConfigForm As DataSourceConfig
        Get
            ' Walks exactly four levels up the control tree, so the cast throws unless a
            ' DataSourceConfig sits at that depth.
            Return DirectCast(Me.Parent.Parent.Parent.Parent, DataSourceConfig)
        End Get
    End Property

    ''' <summary>
    ''' Initialize the control and load the form data
    ''' </summary>
    Public Sub InitializeControl()
        LoadGlobalization()
        LoadXMLItem()
    End Sub

    ''' <summary>
    ''' Load the globalization
    ''' </summary>
    Private Sub LoadGlobalization()
        ' Unlike the procedure control, the labels are reset from the glossary on every call.
        Me.lblFileName.Text = MngGlossary.GetText("filename")
        Me.btnLoadXML.Text = MngGlossary.GetText("fileload")
    End Sub

    ''' <summary>
    ''' Load the XML datasource data
    ''' </summary>
    Private Sub LoadXMLItem()
        If DataSourceInfo IsNot Nothing Then
            Dim dsItem As New SELVILOR.Alvitix.Objects.XMLFileDS(Me.DataSourceInfo)
            Me.lblSelectedFile.Text = dsItem.FileName
            ' Once a file has been chosen, the upload controls are hidden and only the stored name
            ' shows.
            Me.uplXml.Visible = False
            Me.lblSelectedFile.Visible = True
            Me.btnLoadXML.Visible = False

            ' Asks the parent form to test with no parameters, so the return values are refreshed
            ' for the saved file.
            Me.ConfigForm.TestDataSource(Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Method to Test the data source and extract the return values
    ''' </summary>
    ''' <returns>An enumerable with the different return values for the datasource</returns>
    Public Function TestDataSource(parameters As List(Of SELVILOR.Alvitix.Objects.DataSource.Parameter)) As IEnumerable(Of SELVILOR.Alvitix.Objects.DataSource.ReturnValue)

        If DataSourceInfo Is Nothing Then Return Nothing

        ' Here the parameters are only passed to execution and are not saved on the item, unlike
        ' in the procedure control.
        Dim dsItem As New SELVILOR.Alvitix.Objects.XMLFileDS(Me.DataSourceInfo)

        Dim returnValues As New List(Of SELVILOR.Alvitix.Objects.DataSource.ReturnValue)

        Dim res = dsItem.ExecuteDataSource(parameters, True)

        ' No rows gives Nothing as ReturnValues, even when the result has columns.
        If res Is Nothing OrElse res.Rows.Count < 1 Then
            returnValues = Nothing
        Else
            For Index As Integer = 0 To res.Columns.Count - 1
                returnValues.Add(New SELVILOR.Alvitix.Objects.DataSource.ReturnValue With {.Name = res.Columns.Item(Index).ColumnName, .Type = res.Columns.Item(Index).DataType.Name})
            Next
        End If

        dsItem.ReturnValues = returnValues
        DataSourceInfo = dsItem

        Return returnValues
    End Function

    ''' <summary>
    ''' Upload and assign the XML File data source
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub btnLoadXML_Click(sender As Object, e As EventArgs) Handles btnLoadXML.Click

        ' The check ignores case, so "data.XML" passes; any other upload is ignored without a
        ' message.
        If (Me.uplXml.FileName IsNot Nothing AndAlso Me.uplXml.FileName.EndsWith("xml", StringComparison.InvariantCultureIgnoreCase)) Then

            ' The form id comes first from the session, then from the FormId request value passed
            ' through Encryption.DecNumber, and falls back to 0.
            If Me.Session("FormId") IsNot Nothing Then
                Me.ConfigForm.FormId = CInt(Me.Session("FormId"))
            Else
                Dim strFormId = HttpContext.Current.Request("FormId")

                If strFormId IsNot Nothing Then
                    Me.ConfigForm.FormId = Encryption.DecNumber(strFormId)
                Else
                    Me.ConfigForm.FormId = 0
                End If
            End If

            ' GetFileName drops any directory part sent with the upload and keeps only the name.
            Dim uploadName = System.IO.Path.GetFileName(Me.uplXml.FileName)
            Dim basePath = SELVILOR.Alvitix.Management.Form.GetPhysicalPath(Me.ConfigForm.FormId)
            ' The physical path uses backslashes for saving, while the stored FileName below uses
            ' forward slashes.
            Dim location = System.IO.Path.Combine(basePath, uploadName).Replace("/", "\")

            ' Leaves without saving when the combined path resolves outside the form folder.
            If Not IsInsideFolder(basePath, location) Then Exit Sub

            Me.uplXml.SaveAs(location)

            Dim dsItem As SELVILOR.Alvitix.Objects.XMLFileDS

            If Me.DataSourceInfo Is Nothing Then
                dsItem = New SELVILOR.Alvitix.Objects.XMLFileDS
            Else
                dsItem = New SELVILOR.Alvitix.Objects.XMLFileDS(Me.DataSourceInfo)
            End If

            ' The stored name is built from Form.GetPath rather than from the physical base path,
            ' so it differs from the location written to disk.
            dsItem.FileName = System.IO.Path.Combine(SELVILOR.Alvitix.Management.Form.GetPath(Me.ConfigForm.FormId), uploadName).Replace("\", "/")
            Me.DataSourceInfo = dsItem
            Me.lblSelectedFile.Text = dsItem.FileName
            Me.lblSelectedFile.Visible = True
            Me.btnLoadXML.Visible = False
            Me.uplXml.Visible = False

            Me.ConfigForm.TestDataSource(Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Compares fully resolved paths, so segments such as .. are collapsed first. The trailing
    ''' separator stops a sibling such as C:\forms\12b\x.xml from matching base C:\forms\12, while
    ''' C:\forms\12\x.xml matches. An empty base resolves to the current directory.
    ''' </summary>
    Private Shared Function IsInsideFolder(basePath As String, location As String) As Boolean
        Dim fullBase = System.IO.Path.GetFullPath(If(String.IsNullOrEmpty(basePath), ".", basePath))
        If Not fullBase.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then
            fullBase &= System.IO.Path.DirectorySeparatorChar
        End If
        Dim fullLocation = System.IO.Path.GetFullPath(location)
        Return fullLocation.StartsWith(fullBase, StringComparison.OrdinalIgnoreCase)
    End Function

End Class
