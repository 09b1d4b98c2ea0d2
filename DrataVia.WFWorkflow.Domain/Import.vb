' Prepares a workflow export package for import without importing anything. PreparaImportacao
' accepts only a zip, extracts it into a temporary folder beside the archive, and loads the first
' top-level ".wex" file as XML. It checks the product name and the major version against the
' running assembly, then collects the process name and identifier, roles, users and related items
' into a PrepareReturn. IsValidValue drops user mappings that carry no real value. Failures are
' logged as an error event and reported as PrepareResult.Error, and the temporary folder is
' deleted in the Finally block.
Imports System.Diagnostics.CodeAnalysis
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Xml
Imports Ionic.Zip
Imports DrataVia.Library
Imports DrataVia.Library.Objects
Imports DrataVia.Monitoring
Imports DrataVia.Objects
Imports DrataVia.Objects.Interfaces
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.WFWorkflow.Objects.Execucao.Export

Partial Public Module Import
    ''' <summary>
    ''' Sets Result only on failure: WrongRelease for a non-zip file or a product or version
    ''' mismatch, and Error for any exception. On success it returns the object with Result left
    ''' untouched.
    ''' </summary>
    Public Function PreparaImportacao(filename As String) As PrepareReturn
        Dim retorno As New PrepareReturn
        Dim dirPath As String = String.Empty
        Try
            If ZipFile.IsZipFile(filename) Then
                ' The temporary folder is a sibling of the zip, named by the current tick count,
                ' so "C:\in\pkg.zip" extracts into a folder such as "C:\in\638000000000000000".
                ' Slashes are normalised first so LastIndexOf can find the separator; a bare name
                ' with no separator makes Substring throw, which ends as Error.
                dirPath = filename.Replace("/", "\")
                dirPath = dirPath.Substring(0, dirPath.LastIndexOf("\"))
                dirPath = Path.Combine(dirPath, Date.Now.Ticks.ToString())
                Directory.CreateDirectory(dirPath)

                Using archive As ZipFile = New ZipFile(filename, Encoding.UTF8)
                    ' The trailing separator stops a sibling such as "C:\in\123abc" from passing
                    ' as inside "C:\in\123".
                    Dim basePath As String = Path.GetFullPath(dirPath).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
                    ' Every entry is checked before ExtractAll runs, so one escaping entry throws,
                    ' nothing is extracted, and the result is Error.
                    For Each entry As ZipEntry In archive
                        Dim targetPath As String = Path.GetFullPath(Path.Combine(dirPath, entry.FileName))
                        If Not targetPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase) Then
                            Throw New InvalidDataException("Zip entry outside the extraction directory: " & entry.FileName)
                        End If
                    Next
                    archive.ExtractAll(dirPath, ExtractExistingFileAction.OverwriteSilently)
                End Using
                Dim files = Directory.GetFiles(dirPath)
                If files IsNot Nothing AndAlso files.Any() Then
                    ' Only top-level files are searched, and the match is case-sensitive, so
                    ' ".WEX" is not found. Without a match, filename still points at the zip, its
                    ' load as XML throws, and the result is Error.
                    Dim filePath = files.Where(Function(x) x.EndsWith(".wex")).FirstOrDefault

                    If Not String.IsNullOrWhiteSpace(filePath) Then
                        filename = filePath
                    End If
                End If
            Else
                ' A non-zip input returns before any folder is created, so the Finally block has
                ' nothing to delete.
                retorno.Result = PrepareResult.WrongRelease
                Return retorno
            End If


            Dim doc As New XmlDocument()
            doc.Load(filename)
            ' The root element is expected as the second node, after the XML declaration. A
            ' missing node or attribute throws and ends as Error.
            Dim product = doc.ChildNodes(1).Attributes("PRODUCT").Value
            Dim exportVersion As String = doc.ChildNodes(1).Attributes("Version").Value
            Dim cFileVersion = System.Diagnostics.FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location)

            If product <> "WFWorkflow" OrElse CInt(exportVersion) <> cFileVersion.FileMajorPart Then
                retorno.Result = PrepareResult.WrongRelease
                Return retorno
            End If

            ' Children of the root with other names are ignored; if several "Processo" nodes
            ' appear, the last one supplies Name and Identifier.
            For i As Integer = 0 To doc.ChildNodes(1).ChildNodes.Count - 1
                If doc.ChildNodes(1).ChildNodes(i).Name = "Processo" Then
                    Dim proc As Objects.Processo = CType(Library.Objects.GetObjectFromString(GetType(Objects.Processo), doc.ChildNodes(1).ChildNodes(i).OuterXml), Objects.Processo)
                    retorno.Name = proc.Nome
                    retorno.Identifier = proc.Identifier
                ElseIf doc.ChildNodes(1).ChildNodes(i).Name = "ROLES" Then
                    For j As Integer = 0 To doc.ChildNodes(1).ChildNodes(i).ChildNodes.Count - 1
                        ' Each listed attribute is required. A missing one throws, and Result
                        ' becomes Error, although items already added stay in the returned lists.
                        Dim role As New Role With {
                            .Id = CInt(doc.ChildNodes(1).ChildNodes(i).ChildNodes(j).Attributes("Id").Value),
                            .Guid = doc.ChildNodes(1).ChildNodes(i).ChildNodes(j).Attributes("Guid").Value,
                            .Name = doc.ChildNodes(1).ChildNodes(i).ChildNodes(j).Attributes("Name").Value,
                            .Owner = CInt(doc.ChildNodes(1).ChildNodes(i).ChildNodes(j).Attributes("Owner").Value),
                            .WinRole = CBool(doc.ChildNodes(1).ChildNodes(i).ChildNodes(j).Attributes("WinRole").Value)
                        }
                        retorno.Roles.Add(role)
                    Next
                ElseIf doc.ChildNodes(1).ChildNodes(i).Name = "USERS" Then
                    For j As Integer = 0 To doc.ChildNodes(1).ChildNodes(i).ChildNodes.Count - 1
                        Dim user As New UserInfo With {
                            .Id = CInt(doc.ChildNodes(1).ChildNodes(i).ChildNodes(j).Attributes("Id").Value),
                            .Guid = doc.ChildNodes(1).ChildNodes(i).ChildNodes(j).Attributes("Guid").Value,
                            .FullName = doc.ChildNodes(1).ChildNodes(i).ChildNodes(j).Attributes("FullName").Value,
                            .Owner = CInt(doc.ChildNodes(1).ChildNodes(i).ChildNodes(j).Attributes("Owner").Value),
                            .Email = doc.ChildNodes(1).ChildNodes(i).ChildNodes(j).Attributes("Email").Value,
                            .Login = doc.ChildNodes(1).ChildNodes(i).ChildNodes(j).Attributes("Login").Value
                        }
                        retorno.Users.Add(user)
                    Next
                ElseIf doc.ChildNodes(1).ChildNodes(i).Name = "RELATED" Then
                    For j As Integer = 0 To doc.ChildNodes(1).ChildNodes(i).ChildNodes.Count - 1
                        Dim relItem As New RelatedItemsInfo With {
                            .ItemName = doc.ChildNodes(1).ChildNodes(i).ChildNodes(j).Attributes("Name").Value,
                            .ItemType = CType(CInt(doc.ChildNodes(1).ChildNodes(i).ChildNodes(j).Attributes("Type").Value), Importacao.TipoMapeamento),
                            .ItemValue = doc.ChildNodes(1).ChildNodes(i).ChildNodes(j).Attributes("Value").Value,
                            .NewValue = String.Empty
                        }
                        ' Duplicates are skipped only as far as RelatedItemsInfo's equality
                        ' recognises them.
                        If IsValidValue(relItem) AndAlso Not retorno.RelatedItems.Contains(relItem) Then retorno.RelatedItems.Add(relItem)
                    Next
                End If
            Next
            Return retorno
        Catch ex As Exception
            ' Every failure is reported with the FileNotFound event code, whatever its actual
            ' cause.
            Events.Raise(EventTypes.Error, "Process Import", ex.ToString(), EventCodes.FileNotFound, Nothing)
            retorno.Result = PrepareResult.Error
            Return retorno
        Finally
            ' Runs on success, on WrongRelease and on error. It removes the extracted copy, so
            ' nothing read from it may be used after this method returns.
            If Not String.IsNullOrWhiteSpace(dirPath) AndAlso Directory.Exists(dirPath) Then
                Directory.Delete(dirPath, True)
            End If
        End Try

    End Function

    ''' <summary>
    ''' Filters only user mappings; every other type passes. Empty or blank values are rejected, as
    ''' are "0", "u0" and "p0" after trimming, so " u0 " is dropped while "u12" is kept. The
    ''' comparison is case-sensitive, so "U0" is kept.
    ''' </summary>
    Private Function IsValidValue(relItem As RelatedItemsInfo) As Boolean
        If relItem.ItemType <> Importacao.TipoMapeamento.Usuario Then Return True
        If String.IsNullOrWhiteSpace(relItem.ItemValue) Then Return False
        If relItem.ItemValue.Trim.Equals("0") OrElse
           relItem.ItemValue.Trim.Equals("u0") OrElse
           relItem.ItemValue.Trim.Equals("p0") Then Return False
        Return True
    End Function

End Module
