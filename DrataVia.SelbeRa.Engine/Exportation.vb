Imports System.IO
Imports System.Linq
Imports System.Text
Imports Ionic.Zip
Imports DrataVia.Library
Imports DrataVia.Monitoring
Imports DrataVia.SelbeRa.Management
Imports DrataVia.SelbeRa.Structs

Public Class Exportation

    ''' <summary>
    ''' pstrPathFolderTemp is joined to "FormStruct.xml" by plain concatenation, so it must end with
    ''' a directory separator. Any failure, including a package without that file, returns Nothing.
    ''' </summary>
    Public Shared Function Import(pstrPathFileZIP As String, pstrPathFolderTemp As String) As confFormulario

        Dim objConfFormulario As confFormulario

        Try

            Library.Folders.Create(pstrPathFolderTemp, Nothing)

            Dim objReader As StreamReader

            Using objZipFile As ZipFile = ZipFile.Read(pstrPathFileZIP)

                objZipFile.UseUnicodeAsNecessary = True
                ' Setting Password here makes it apply to the Extract calls below.
                objZipFile.Password = "<zip-package-password>"

                For Each objItemZIP As ZipEntry In objZipFile
                    ' Entries whose names resolve outside the folder, such as names climbing out
                    ' with "..", are skipped without notice, and existing files are overwritten.
                    If IsEntryInsideFolder(objItemZIP, pstrPathFolderTemp) Then
                        objItemZIP.Extract(pstrPathFolderTemp, ExtractExistingFileAction.OverwriteSilently)
                    End If
                Next

                objZipFile.Dispose()

            End Using

            objConfFormulario = New confFormulario

            objReader = New StreamReader(pstrPathFolderTemp & "FormStruct.xml")
            Using objReader
                Dim objXMLSerializer As New System.Xml.Serialization.XmlSerializer(objConfFormulario.GetType)
                ' Deserialize returns Object, so this assignment relies on late conversion to
                ' confFormulario.
                objConfFormulario = objXMLSerializer.Deserialize(objReader)
                objReader.Close()
            End Using

            Return objConfFormulario

        Catch ex As Exception
            Events.Raise(EventTypes.ApplicationError, "SelbeRa.Engine.Exportation.Import", "Component failed", Monitoring.EventCodes.StackList, Nothing)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Creates the target folder when it is missing and extracts the entry only if it stays inside
    ''' that folder. Unlike Import, no overwrite action is passed here.
    ''' </summary>
    Private Shared Sub ExtrairArquivo(ByRef pZipEntry As ZipEntry, pstrDiretorio As String)

        If Directory.Exists(pstrDiretorio) = False Then
            Directory.CreateDirectory(pstrDiretorio)
        End If

        If IsEntryInsideFolder(pZipEntry, pstrDiretorio) Then
            pZipEntry.Extract(pstrDiretorio)
        End If

    End Sub

    ''' <summary>
    ''' Resolves the entry name against the folder and checks that the result stays under it. The
    ''' base is made absolute and forced to end with a separator, so a sibling such as C:\tmp2
    ''' cannot pass as a prefix of C:\tmp. An empty folder means the current directory, and the
    ''' check ignores case. Example: base C:\tmp\ with entry ..\a.txt resolves to C:\a.txt, which
    ''' does not start with C:\tmp\, so the result is False.
    ''' </summary>
    Private Shared Function IsEntryInsideFolder(pZipEntry As ZipEntry, pstrDiretorio As String) As Boolean

        Dim strBase As String = Path.GetFullPath(If(String.IsNullOrEmpty(pstrDiretorio), ".", pstrDiretorio))
        If Not strBase.EndsWith(Path.DirectorySeparatorChar.ToString) Then strBase &= Path.DirectorySeparatorChar

        Dim strTarget As String = Path.GetFullPath(Path.Combine(strBase, pZipEntry.FileName))
        Return strTarget.StartsWith(strBase, StringComparison.OrdinalIgnoreCase)

    End Function

    ''' <summary>
    ''' Builds the package for form pintFormId and returns its full path, or returns an empty string
    ''' after logging when any step fails.
    ''' </summary>
    Public Shared Function [Export](pintFormId As Integer) As String

        Dim strPathFiles As String
        Try

            Dim objDLFormulario As New DLFormulario
            Dim objConfFormulario As New confFormulario

            'Recupera as informações do formulário
            objConfFormulario = objDLFormulario.GetInfo_FormID(pintFormId, DataTools.CurrentUserId)

            ' strPathFiles is the form's folder and is used below as a prefix by concatenation, so
            ' it is expected to end with a backslash.
            strPathFiles = Ferramentas.Diretorios.GetPathName(objConfFormulario.PortalID, objConfFormulario.AreaID, pintFormId, DataTools.CurrentUserId, True)

            Dim strPathXML As String
            strPathXML = strPathFiles & "FormStruct.xml"

            'Apaga o arquivo XML se já existir
            Dim strMsgError As String
            ' Any deletion message goes only to strMsgError, and the file is then written fresh.
            Files.DeleteFile(strPathXML, strMsgError)

            'Cria o arquivo XML e termina se der problema
            If CreateXMLContent(objConfFormulario, strPathXML) = False Then Throw New Exception("CreateXMLContent Failed")

            Dim strZipFileName As String
            ' The package sits one level above the form folder. For form 12 with folder
            ' D:\forms\12\ and alias Pedido, the name is D:\forms\Pedido.fex.
            strZipFileName = strPathFiles.Replace("\" & pintFormId & "\", "\") & objConfFormulario.Apelido & ".fex"

            'Apaga o arquivo zipado se já existir
            strMsgError = Nothing
            Files.DeleteFile(strZipFileName, strMsgError)

            Dim strExtract As String
            ' Hour, minute, second and millisecond are joined without padding, so 09:05:07.042
            ' gives "95742". The value only keeps scratch folder names apart.
            strExtract = $"{System.DateTime.Now.Hour}{System.DateTime.Now.Minute}{System.DateTime.Now.Second}{System.DateTime.Now.Millisecond}"

            Dim strPathFilesTemp As String
            ' The scratch folder lives inside the form folder, but Directory.GetFiles lists only
            ' files, so the folder is never copied into itself.
            strPathFilesTemp = Path.Combine(strPathFiles, $"{objConfFormulario.Apelido}_{strExtract}")

            Try

                'Cria o diretório
                If Directory.Exists(strPathFilesTemp) = False Then
                    Directory.CreateDirectory(strPathFilesTemp)
                End If

                'Copiar arquivos DST antes de zipar
                Dim arrFiles As String() = Directory.GetFiles(strPathFiles)
                If (arrFiles IsNot Nothing) AndAlso (arrFiles.Any) Then

                    Dim objAuxXMLSQL As New Xml.XmlDocument, objSQL As New Xml.XmlDocument
                    Dim objNode As Xml.XmlNode = objAuxXMLSQL.DocumentElement
                    Dim blnFoundWS As Boolean = False

                    Try

                        ' A missing XMLDatasources.xml raises FileNotFoundException, which is
                        ' caught below, so forms without data sources still export.
                        objSQL.Load(strPathFiles & "XMLDatasources.xml")
                        objNode = objSQL.DocumentElement



                        For Each coNode In objNode.ChildNodes

                            If coNode.Name = "DATASOURCE" Then

                                Dim oXMLAtt As Xml.XmlAttribute = coNode.Attributes("TYPE")

                                If Not oXMLAtt Is Nothing Then

                                    If oXMLAtt.Value = "WEBSERVICE" Then

                                        oXMLAtt = coNode.Attributes("SUBTYPE")

                                        If oXMLAtt Is Nothing Then

                                            ' Only web-service data sources with no SUBTYPE and
                                            ' with a URL attribute are rewritten. The configured
                                            ' FormulaServiceRootUrl, or the application base URL
                                            ' when that setting is blank, is replaced with "/", so
                                            ' the package holds relative addresses.
                                            If Not coNode.Attributes("URL") Is Nothing Then
                                                Dim strBaseUrl As String = Settings.GetSetting(Of String)("SelbeRa.FormulaServiceRootUrl", String.Empty)
                                                If String.IsNullOrWhiteSpace(strBaseUrl) Then
                                                    coNode.Attributes("URL").Value = System.Text.RegularExpressions.Regex.Replace(coNode.Attributes("URL").Value, Settings.BaseAppUrl, "/", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                                                Else
                                                    ' A trailing slash is forced so that, with a root
                                                    ' ending in /app, a URL ending in /app/svc.asmx
                                                    ' becomes /svc.asmx rather than //svc.asmx.
                                                    If Not strBaseUrl.EndsWith("/") Then
                                                        strBaseUrl = strBaseUrl & "/"
                                                    End If
                                                    ' Regex.Replace treats the base URL as a pattern, so
                                                    ' any dots in it match any character.
                                                    coNode.Attributes("URL").Value = System.Text.RegularExpressions.Regex.Replace(coNode.Attributes("URL").Value, strBaseUrl, "/", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                                                End If
                                                blnFoundWS = True
                                            End If

                                        End If

                                    End If

                                End If

                            End If

                        Next

                        If blnFoundWS = True Then
                            ' The file in the form folder itself is overwritten before the copy
                            ' step, so the package holds the rewritten URLs. The file is saved
                            ' only when a node changed.
                            objSQL.Save(strPathFiles & "XMLDatasources.xml")
                        End If

                    Catch exFiLd As FileNotFoundException
                        ' do nothing in this case.
                    End Try

                    For intIndex As Integer = 0 To arrFiles.Count - 1

                        Dim strFileName As String = arrFiles(intIndex).Substring(arrFiles(intIndex).LastIndexOf("\") + 1)
                        ' Each file is copied into the scratch folder by putting
                        ' "<alias>_<stamp>\<name>" in place of its name within its own path, and
                        ' existing copies are overwritten.
                        File.Copy(arrFiles(intIndex), arrFiles(intIndex).Replace(strFileName, $"{objConfFormulario.Apelido}_{strExtract}" & "\" & strFileName), True)

                    Next

                End If

                Using objZipFile As ZipFile = New ZipFile(strZipFileName)
                    objZipFile.Password = "<zip-package-password>"
                    objZipFile.UseUnicodeAsNecessary = True
                    ' The scratch folder's contents go to the archive root with no folder prefix,
                    ' which is where Import looks for FormStruct.xml.
                    objZipFile.AddDirectory(strPathFilesTemp, "")
                    objZipFile.Save() 'save the zip file
                End Using

            Catch ex As Exception
                Events.Raise(EventTypes.ApplicationError, "SelbeRa.Export() - FileManipulation code", ex.ToString, EventCodes.StackList, Nothing)
                ' The Finally block still removes the scratch folder after this return.
                Return String.Empty
            Finally
                ' strPathFilesTemp is computed before this Try, so this cleanup can use it on
                ' every exit path, including failures.
                If Directory.Exists(strPathFilesTemp) Then
                    Directory.Delete(strPathFilesTemp, True)
                End If
            End Try

            Return strZipFileName

        Catch ex As Exception
            Events.Raise(EventTypes.ApplicationError, "SelbeRa.Export", ex.ToString, EventCodes.StackList, Nothing)
            Return String.Empty
        End Try

    End Function

    ''' <summary>
    ''' Serializes the form to XML and writes it to pstrXMLPath. It returns False after logging when
    ''' serializing, parsing or saving fails, and Export then stops.
    ''' </summary>
    Private Shared Function CreateXMLContent(pobjConfFormulario As confFormulario, pstrXMLPath As String) As Boolean

        Try

            Dim objStringBuilder As New StringWriter(New StringBuilder)
            Dim strXMLContent As String = ""
            Dim objXMLDocument As Xml.XmlDocument

            'serializando o obj para xml dos dados do formulario
            Dim objXMLSerializer As New System.Xml.Serialization.XmlSerializer(pobjConfFormulario.GetType)
            objXMLSerializer.Serialize(objStringBuilder, pobjConfFormulario)
            strXMLContent = objStringBuilder.ToString
            ' Strips the xsd and xsi namespace declarations that XmlSerializer adds to the root
            ' element.
            strXMLContent = strXMLContent.Replace("xmlns:xsd=""http://www.w3.org/2001/XMLSchema""", "")
            strXMLContent = strXMLContent.Replace("xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance""", "")
            ' The StringWriter makes the serializer declare utf-16, and removing that declaration
            ' keeps it out of the file saved below.
            strXMLContent = strXMLContent.Replace("<?xml version=""1.0"" encoding=""utf-16""?>", "")

            'carrega o conteudo em uma variaval do tipo document
            objXMLDocument = New Xml.XmlDocument

            'Carregando o xml com o contudo serializado
            objXMLDocument.LoadXml(strXMLContent)

            'criando o arquivo xml
            objXMLDocument.Save(pstrXMLPath)

        Catch ex As Exception
            Events.Raise(EventTypes.ApplicationError, "SelbeRa.Engine.Exportation.CreateXMLContent", ex.ToString, 105000, Nothing)
            Return False
        End Try

        Return True

    End Function

End Class
