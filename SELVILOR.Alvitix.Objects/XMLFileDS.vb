Imports DrataVia.Library
Imports DrataVia.Monitoring

''' <summary>
''' Objeto de acceso a datos a traves de archivos XML
''' </summary>
<Serializable()>
Public Class XMLFileDS
    Inherits DataSource

    ''' <summary>
    ''' Default constructor
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me.GUID = System.Guid.NewGuid.ToString
        Me.ControlClass = "WF.Alvitix.Objects.XMLFileDS"
        ' The XML source is the only one here marked Overridable when created.
        MyBase.Overridable = True
    End Sub

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="objDataSource"></param>
    Public Sub New(ByVal objDataSource As DataSource)
        MyBase.New(objDataSource)
        If String.IsNullOrWhiteSpace(Me.ControlClass) Then Me.ControlClass = "WF.Alvitix.Objects.XMLFileDS"
    End Sub

    ''' <summary>
    ''' Especifica el nombre del archivo que contiene el xml
    ''' </summary>
    Public Property FileName As String
        Get
            Return ReadConfiguration("FileName", "")
        End Get
        Set(value As String)
            WriteConfiguration("FileName", value)
        End Set
    End Property

#Region "Interface to implement"

    Public Overrides Function GetDependencyFields() As IEnumerable(Of String)
        Return Nothing
    End Function

    ''' <summary>
    ''' Name of the datasource. Control will use it to name the DataTable in the response
    ''' </summary>
    Public Overrides ReadOnly Property DataSourceName As String
        Get
            ' Only the last path segment is kept: "~/Data/cities.xml" and "C:\x\cities.xml"
            ' both give "cities.xml". A "/" is checked before a backslash.
            If FileName.Contains("/") Then
                Return FileName.Substring(FileName.LastIndexOf("/") + 1)
            ElseIf FileName.Contains("\") Then
                Return FileName.Substring(FileName.LastIndexOf("\") + 1)
            Else
                Return FileName
            End If
        End Get
    End Property

    ''' <summary>
    ''' Image to show in the UI designer for this datasource
    ''' </summary>
    Public Overrides ReadOnly Property ImageFile As String
        Get
            Return "~/WFResources/FormsMobile/Images/Editor/xml.png"
        End Get
    End Property

    Public Overrides ReadOnly Property [IsEditable] As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Datasource type
    ''' </summary>
    Public Overrides ReadOnly Property Type As String
        Get
            Return "XML"
        End Get
    End Property

    ''' <summary>
    ''' Deletes the XML file of the datasource, if it exists.
    ''' </summary>
    Public Overrides Sub Delete()
        ' A blank name or a missing file makes this a no-op.
        If String.IsNullOrWhiteSpace(FileName) Then Return
        Dim fileFullPath As String = FileName
        ' Only paths containing "/" are mapped to the server, and only inside a request. Other
        ' paths are used as given.
        If FileName.Contains("/") AndAlso Web.HttpContext.Current IsNot Nothing Then
            fileFullPath = Web.HttpContext.Current.Server.MapPath(FileName)
        End If

        If Files.FileExists(fileFullPath) Then
            Files.DeleteFile(fileFullPath, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Executes the datasource and returns the results
    ''' </summary>
    ''' <param name="params">Parameters expected by the datasource</param>
    ''' <returns>DataTable with the data collected that will be used to drive other fields in the forms</returns>
    Public Overrides Function ExecuteDataSource(ByVal params As System.Collections.Generic.List(Of DataSource.Parameter), Optional ByVal useTestValues As Boolean = False) As System.Data.DataTable
        If String.IsNullOrWhiteSpace(FileName) Then Return Nothing
        Dim fileFullPath As String = FileName
        If FileName.Contains("/") AndAlso Web.HttpContext.Current IsNot Nothing Then
            fileFullPath = Web.HttpContext.Current.Server.MapPath(FileName)
        End If

        ' A missing file returns Nothing, not an empty table.
        If Not Files.FileExists(fileFullPath) Then Return Nothing

        'Leemos el archivo y entregamos el dataset resultante
        Dim dsXML As New DataSet
        dsXML.ReadXml(fileFullPath)
        ' A document that infers no table returns an empty table, one that infers one table
        ' returns it; otherwise the second inferred table is returned.
        If dsXML.Tables.Count = 0 Then
            Return New DataTable
        ElseIf dsXML.Tables.Count = 1 Then
            Return dsXML.Tables(0)
        Else
            Return dsXML.Tables(1)
        End If
    End Function

    ''' <summary>
    ''' Devuelve el nombre de los archivos adjuntos a la fuente de datos
    ''' </summary>
    Public Overrides Function GetAttachments() As IEnumerable(Of String)
        ' Always one entry, the configured name, even when blank.
        Return New List(Of String) From {FileName}
    End Function

#End Region


End Class
