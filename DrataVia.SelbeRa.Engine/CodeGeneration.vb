''' <summary>
''' Runs the code-generation steps for one form through the parser, script and compiler classes, all
''' working under the files path given to the constructor. Each public method catches its own
''' exceptions, logs them through Monitoring.Events and returns a glossary error text, while success
''' gives "" or the generated text. Two steps depend on each other: GenerateCodeBehindASCX writes
''' alias.ascx.vb, which MakeAssemblyAscx then compiles. Both take the alias from DLFormulario for
''' the current user.
''' </summary>
Public Class CodeGeneration

    Private intFormID As Integer
    ''' <summary>
    ''' Joined directly to file names, e.g. "C:\f\" + "XMLConfig.xml", so it must end with a
    ''' separator.
    ''' </summary>
    Private strFilesPath As String

    Public Sub New(ByVal FormID As Integer, ByVal FilesPath As String)

        Me.intFormID = FormID
        Me.strFilesPath = FilesPath

    End Sub

    Public Function GenerateValueObjectFacade() As String

        Try

            Dim objParserClass As New ParserClass
            objParserClass.GenerateValueObjectFacade(Me.intFormID, Me.strFilesPath)

        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "SelbeRa.Engine.CodeGeneration.GenerateValueObjectFacade", ex.ToString())
            Return SelbeRa.Management.MngGlossary.GetText("E23")
        End Try

        Return ""

    End Function

    ''' <summary>
    ''' Shares E23 with GenerateValueObjectFacade, so the error text alone does not tell these two
    ''' steps apart.
    ''' </summary>
    Public Function MakeAssemblyValueObjectFacade() As String

        Try
            Dim objParserClass As New ParserClass
            objParserClass.MakeAssemblyValueObjectFacade(Me.intFormID, Me.strFilesPath)
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "SelbeRa.Engine.CodeGeneration.MakeAssemblyValueObjectFacade", ex.ToString())
            Return SelbeRa.Management.MngGlossary.GetText("E23")
        End Try

        Return ""

    End Function

    ''' <summary>
    ''' Returns the script text built by Scripts.MontaScript, or glossary text E22 on error.
    ''' </summary>
    Public Function GenerateScript() As String

        Dim strCode As String = ""

        Try

            Dim objScript As New Scripts
            strCode = objScript.MontaScript(Me.intFormID, Me.strFilesPath)

        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "SelbeRa.Engine.CodeGeneration.GenerateScript", ex.ToString())
            Return SelbeRa.Management.MngGlossary.GetText("E22")
        End Try

        Return strCode

    End Function

    Public Function GenerateASCX() As String

        Dim strCode As String = ""

        Try

            Dim objPartserAscxPrototype As New ParserAscxProtoType(Me.intFormID, Me.strFilesPath)
            strCode = objPartserAscxPrototype.GenerateAscxProtoType()

            ' Both parsers run in this order, but the prototype's returned text is overwritten, so
            ' only ParserHTMLToASCX's result is returned.
            Dim objParserHTMLAcx As New ParserHTMLAscx(Me.intFormID, Me.strFilesPath)
            strCode = objParserHTMLAcx.ParserHTMLToASCX()

        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "SelbeRa.Engine.CodeGeneration.GenerateASCX", ex.ToString())
            Return SelbeRa.Management.MngGlossary.GetText("E24")
        End Try

        Return strCode

    End Function

    ''' <summary>
    ''' Builds the code-behind from the form alias, XMLConfig.xml under the files path and the
    ''' ASCXVB template, then writes it as alias.ascx.vb. strCode is never assigned, so success
    ''' returns "" rather than the code, and errors give E25.
    ''' </summary>
    Public Function GenerateCodeBehindASCX() As String

        Dim strCode As String = ""

        Try

            Dim objParserAscxVB As New ParserAscxVB
            Dim formAlias As String = (New Management.DLFormulario()).GetInfo_FormID(Me.intFormID, Management.DataTools.CurrentUserId()).Apelido
            Dim xmlPath As String = Me.strFilesPath & "XMLConfig.xml"
            Dim xmlEstrutura As New Xml.XmlDocument
            xmlEstrutura = Template.GetXMLEstrutura(xmlPath)

            Dim xmlTemplate As New Xml.XmlDocument
            xmlTemplate = Template.GetXMLTemplateASCXVB()

            Dim result As String = objParserAscxVB.ParserTemplateAscxVB(formAlias, xmlEstrutura, xmlTemplate)

            Toolbox.File.Write(Me.strFilesPath & formAlias & ".ascx.vb", result) 'salva o arquivo físicamente

        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "SelbeRa.Engine.CodeGeneration.GenerateCodeBehindASCX", ex.ToString())
            Return SelbeRa.Management.MngGlossary.GetText("E25")
        End Try

        Return strCode

    End Function

    ''' <summary>
    ''' The dll is named after the form alias and placed in the bin folder. E.g. base
    ''' "C:\site\", search path "bin" and alias "Cad" give "C:\site\bin\Cad.dll". Any non-empty
    ''' compiler message becomes E26, and so does an exception, once it is logged.
    ''' </summary>
    Public Function MakeAssemblyAscx() As String

        Dim strReturn As String = ""

        Try

            Dim xmlTemplate As New Xml.XmlDocument
            xmlTemplate = Template.GetXMLTemplateASCXVB()

            Dim strBinFolder As String = (System.AppDomain.CurrentDomain.BaseDirectory + System.AppDomain.CurrentDomain.RelativeSearchPath + "\").Replace("/", "\")
            Dim strAlias As String = (New Management.DLFormulario()).GetInfo_FormID(Me.intFormID, Management.DataTools.CurrentUserId()).Apelido
            Dim strASCXPath As String = strBinFolder & strAlias & ".dll"

            ' The compiler reads the source from this file (Compiler.MakeAssembly compiles from a
            ' file), the one GenerateCodeBehindASCX writes.
            Dim strSource As String = Me.strFilesPath & strAlias & ".ascx.vb"

            Dim arrReference As ArrayList = New ArrayList(Me.GetReference(xmlTemplate))
            ' The match ignores case and surrounding spaces, so " debug " turns debugging on,
            ' while a missing option reads as "" and turns it off.
            Dim blnDebug As Boolean = Me.GetCompilerOption(xmlTemplate).Trim.ToUpper.Equals("DEBUG")

            Dim objCompiler As New Compiler
            strReturn = objCompiler.MakeAssembly(strSource, strASCXPath, strAlias, arrReference, blnDebug, "")
            ' Nothing or a blank message counts as success and is returned unchanged.
            If Not strReturn Is Nothing AndAlso strReturn.Trim.Length > 0 Then
                strReturn = SelbeRa.Management.MngGlossary.GetText("E26")
            End If


        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "SelbeRa.Engine.CodeGeneration.MakeAssemblyAscx", ex.ToString())
            Return SelbeRa.Management.MngGlossary.GetText("E26")
        End Try

        Return strReturn

    End Function

    ''' <summary>
    ''' Each child of the first Reference element gives one path, with %%ApplicationBin%% replaced
    ''' by the bin folder and / turned into \. Without a Reference element the error is logged and
    ''' an empty list is returned.
    ''' </summary>
    Private Function GetReference(ByVal objXML As Xml.XmlDocument) As ArrayList

        Dim arrReference As New ArrayList

        Try

            Dim strBin As String = System.AppDomain.CurrentDomain.BaseDirectory + System.AppDomain.CurrentDomain.RelativeSearchPath + "\"

            For Each objNode As Xml.XmlNode In objXML.GetElementsByTagName("Reference").Item(0).ChildNodes
                If Not objNode Is Nothing Then
                    Dim strPath As String = objNode.InnerText
                    strPath = strPath.Replace("%%ApplicationBin%%", strBin)
                    strPath = strPath.Replace("/", "\")
                    arrReference.Add(strPath)
                End If
            Next

        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "SelbeRa.Engine.CodeGeneration.GetReference", ex.ToString())
        End Try

        Return arrReference

    End Function

    ''' <summary>
    ''' When no CompilerOption exists, Item(0) is Nothing, so the error is logged and "" is
    ''' returned.
    ''' </summary>
    Private Function GetCompilerOption(ByVal objXML As Xml.XmlDocument) As String

        Dim strResult As String = ""

        Try

            If Not objXML.SelectNodes("*/CompilerOption") Is Nothing Then
                strResult = objXML.SelectNodes("*/CompilerOption").Item(0).InnerText
            End If

        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "SelbeRa.Engine.CodeGeneration.GetCompilerOption", ex.ToString())
        End Try

        Return strResult

    End Function

End Class
