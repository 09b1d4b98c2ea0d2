' Helpers for the management code: JSON serialization with one set of settings, locating a form's
' generated assembly, and setting or resolving "%%" context placeholders. GetClassName builds a
' name from a form's table and id, and GetAssemblyFullPath turns such a name into a DLL path
' beside this assembly. ReplaceContextStrings resolves keys such as "%%DATE%%", which
' CreateContextValues sets.
Imports System.IO
Imports SELVILOR.Alvitix.Objects
Imports Newtonsoft.Json
Imports DrataVia.Library.CacheManagement

Public Module Tools

    Function SerializeInfo(objectInfo As Object) As String
        ' Nulls are left out when writing and not assigned when reading, and Replace builds new
        ' objects and collections instead of adding to ones a constructor made. Both deserializers
        ' repeat these settings so reading matches writing.
        Dim myJsonSerializer As New JsonSerializerSettings With
            {.NullValueHandling = NullValueHandling.Ignore,
             .ObjectCreationHandling = ObjectCreationHandling.Replace}
        Return JsonConvert.SerializeObject(objectInfo, myJsonSerializer)
    End Function

    Function DeserializeInfo(Of T)(objectInfo As String) As T
        Dim myJsonSerializer As New JsonSerializerSettings With
            {.NullValueHandling = NullValueHandling.Ignore,
             .ObjectCreationHandling = ObjectCreationHandling.Replace}
        Return JsonConvert.DeserializeObject(Of T)(objectInfo, myJsonSerializer)
    End Function

    Function DeserializeInfo(objectInfo As String, objType As Type) As Object
        Dim myJsonSerializer As New JsonSerializerSettings With
            {.NullValueHandling = NullValueHandling.Ignore,
             .ObjectCreationHandling = ObjectCreationHandling.Replace}
        Return JsonConvert.DeserializeObject(objectInfo, objType, myJsonSerializer)
    End Function

    Public Function GetAssemblyFullPath(className As String) As String
        ' Blank names give Nothing, so a Nothing from GetClassName for form 0 passes straight
        ' through.
        If String.IsNullOrWhiteSpace(className) Then Return Nothing

        ' EscapedCodeBase is turned into a local path via Uri, giving the folder of this
        ' assembly's file.
        Dim localPath As String = Path.GetDirectoryName(New Uri(GetType(Tools).Assembly.EscapedCodeBase).LocalPath)
        ' The DLL is looked for beside this assembly. Example: "AlvitixOrders12" becomes
        ' "D.AlvitixOrders12.dll", and the Replace turns it into "D.Alvitix.Orders12.dll".
        Return Path.Combine(localPath, String.Format("D.{0}.dll", className).Replace("D.Alvitix", "D.Alvitix."))

    End Function

    ''' <summary>
    ''' A formId of 0 yields Nothing. Otherwise the result is "Alvitix" plus the table name plus the
    ''' id, e.g. TableName "Orders" with formId 12 gives "AlvitixOrders12".
    ''' </summary>
    Function GetClassName(formId As Integer, Optional ByVal publishId As Integer = 0) As String
        If formId = 0 Then Return Nothing
        Dim formInfo As Objects.Form = Form.GetInfo(formId)
        Return String.Format("Alvitix{0}{1}", formInfo.TableName, formId)
    End Function

    Sub CreateContextValues()
        DrataVia.Library.Context.SetContextValue("%%DATE%%", DrataVia.Library.DateTime.ToShortDate(Now))
        DrataVia.Library.Context.SetContextValue("%%DATETIME%%",
                                                       String.Format("{0} {1}",
                                                                     DrataVia.Library.DateTime.ToShortDate(Now),
                                                                     Now.ToShortTimeString))
    End Sub

    Function ReplaceContextStrings(baseString As String) As String

        ' baseString must not be Nothing; text not starting with "%%" is returned unchanged.
        If Not baseString.StartsWith("%%") Then Return baseString

        If System.Web.HttpContext.Current Is Nothing Then Return baseString
        ' A value stored in the request's Items under the placeholder key wins over the library
        ' lookup.
        If Not System.Web.HttpContext.Current.Items(baseString) Is Nothing Then _
            Return CStr(System.Web.HttpContext.Current.Items(baseString))

        Dim contextValue As String = DrataVia.Library.Context.ReplaceContextStrs(baseString)
        ' A blank replacement keeps the placeholder text as it is.
        If Not String.IsNullOrWhiteSpace(contextValue) Then Return contextValue

        Return baseString

    End Function
End Module
