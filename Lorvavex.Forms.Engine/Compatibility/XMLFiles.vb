' Migrates a form from an older set of XML files into the JSON-based FormularioConfig, and writes
' that configuration back out to the same files. The set has three files: a page-layout file
' (CONFIG type), a field-objects file (LAYOUT type) and an optional data-source file (DATA type).
' ImportXMLFiles makes two passes over the field file. The first finds procedure-backed text boxes
' to turn into combos. The second builds a temporary forms2005_XML document, which
' ImportFieldsConfiguration turns into ControlConfig objects, passing structured properties to the
' Process* helpers. Layout HTML is rewritten by plain string replacement, and data sources are
' loaded by their TYPE attribute before fields are converted, because procedure titles are
' resolved against them. ExportXMLFiles works the other way: it deletes the three files and writes
' them again from the stored layout, fields and data sources.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports Newtonsoft.Json
Imports Lorvavex.Forms.Engine.Configuration
Imports Lorvavex.Forms.Management
Imports Lorvavex.Forms.Management.Ferramentas
Imports Lorvavex.Forms.Objects
Imports Lorvavex.Forms.Structs
Imports Lorvavex.Forms.Toolbox
Imports Ionic.Zip
Imports Lorvavex.Forms.Engine.DataSources
Imports DrataVia
Imports DrataVia.Library
Imports DrataVia.Monitoring

Namespace Compatibility
    ''' <summary>
    ''' The class has no fields and all its members are Shared, so state moves between steps only
    ''' through locals and the FormularioConfig passed in, whose AreaId and Id decide every file
    ''' path used here.
    ''' </summary>
    Public Class XMLFiles


#Region " OLD XML Methods "

        ''' <summary>
        ''' Returns True only when both the CONFIG-type file (page layout) and the LAYOUT-type file
        ''' (field objects) exist. The DATA file is optional and is not checked here. formConfig is
        ''' only read.
        ''' </summary>
        Public Shared Function CheckExistsXMLFiles(ByRef formConfig As FormularioConfig) As Boolean
            Dim xmlLayoutPath As String = Diretorios.GetPathName(formConfig.AreaId, formConfig.Id, Lorvavex.Forms.Management.Ferramentas.Diretorios.TipoArquivo.CONFIG)
            Dim xmlFormPath As String = Diretorios.GetPathName(formConfig.AreaId, formConfig.Id, Lorvavex.Forms.Management.Ferramentas.Diretorios.TipoArquivo.LAYOUT)

            ' Both files are needed to attempt migration; when either is missing, a critical event
            ' is logged.
            If File.Exists(xmlFormPath) AndAlso File.Exists(xmlLayoutPath) Then Return True

            ' xmlLayoutPath holds the CONFIG path and xmlFormPath the LAYOUT path; the message
            ' labels each path by its type, so it reads correctly whatever the variables are
            ' called.
            Events.Raise(Monitoring.EventTypes.Critical, "LorvavexMigration",
                         $"Forms files not found {vbNewLine}CONFIG:{xmlLayoutPath}{vbNewLine}LAYOUT:{xmlFormPath}", Monitoring.EventCodes.Migration, Nothing)

            Return False
        End Function

        ''' <summary>
        ''' Order matters here. Combos are found before the layout rewrite, which needs their names.
        ''' Data sources are loaded before ImportFieldsConfiguration, which matches procedure titles
        ''' against them. Controls are serialized before each data-source provider receives them.
        ''' The result keeps MigrationOK False when the files are missing or no control could be
        ''' built.
        ''' </summary>
        Public Shared Function ImportXMLFiles(ByRef formConfig As FormularioConfig) As Compatibility.Migration.MigrationResult
            ' MigrationOK starts False, so every early return reports failure together with the
            ' ErrorMessage set just before it.
            Dim result = New Compatibility.Migration.MigrationResult With {
                .ConfigInfo = formConfig, .MigrationOK = False
                }

            ' When a file is missing, the migration ends before any file is read, and the glossary
            ' key supplies the message shown to the user.
            If Not CheckExistsXMLFiles(formConfig) Then
                result.ErrorMessage = MngGlossary.GetText("errcfgnotfound")
                Return result
            End If

            ' The LAYOUT-type file holds the per-field object definitions under the document
            ' element's Objetos node. It is parsed here and parsed again for the second pass.
            Dim LayoutPath As String = Diretorios.GetPathName(formConfig.AreaId, formConfig.Id, Management.Ferramentas.Diretorios.TipoArquivo.LAYOUT)

            ' ##########################################################################################
            ' Estrutura dos Combos atuais possui 2 campos auxiliares com os dados da Procedure
            '
            ' Armazena os nomes dos campos usados para carregamento da Procedure de todos os Combos AC
            '      Chave = TextBoxXX      Valor = cp_proced|p_saida
            Dim lsComboProc As New List(Of KeyValuePair(Of String, String))

            'Armazena campos auxiliares que serão ocultados e usados para carregar dados da Procedure
            Dim dictHidden As New Dictionary(Of String, String)

            'XML de dados do Formulário contém Campos auxiliares dos Combos AC
            '   localiza os campos e monta estrutura necessária para migração do Combo
            Dim docXML = New XmlDocument

            ' Load throws on a missing or malformed file, and nothing in this method catches it,
            ' so the exception reaches the caller.
            docXML.Load(LayoutPath)

            For Each xnode As XmlNode In docXML.SelectNodes("*/Objetos/*")
                ' Contains is a substring test, so names such as TextBox12 match. Only these nodes
                ' can become combos.
                If xnode.Name.Contains("TextBox") Then
                    ' Finds the first child named Procedure, ignoring case. FirstOrDefault gives
                    ' Nothing when there is none, so a plain text box falls through with no entry.
                    Dim cp_proced As XmlNode = xnode.ChildNodes.Cast(Of Object).
                        Where(Function(n) ((CType(n, XmlNode).Name IsNot Nothing) AndAlso (CType(n, XmlNode).Name.Equals("Procedure", StringComparison.OrdinalIgnoreCase)))).Select(Function(n) CType(n, XmlNode)).FirstOrDefault

                    If Not cp_proced Is Nothing Then

                        Dim cp_item As XmlNode = cp_proced.ChildNodes.Cast(Of Object).
                            Where(Function(n) ((CType(n, XmlNode).Name IsNot Nothing) AndAlso (CType(n, XmlNode).Name.Equals("NomeProcedureComplete", StringComparison.OrdinalIgnoreCase)))).Select(Function(n) CType(n, XmlNode)).FirstOrDefault
                        Dim cp_value As XmlNode = cp_proced.ChildNodes.Cast(Of Object).
                        Where(Function(n) ((CType(n, XmlNode).Name IsNot Nothing) AndAlso (CType(n, XmlNode).Name.Equals("ParametroSaidaComplete", StringComparison.OrdinalIgnoreCase)))).Select(Function(n) CType(n, XmlNode)).FirstOrDefault

                        ' Only a text box whose Procedure node has both NomeProcedureComplete and
                        ' ParametroSaidaComplete counts as a combo. For example, TextBox7 with
                        ' values P and OUT adds the pair (TextBox7, "P|OUT") and the hidden-field
                        ' mapping TextBox7 -> ComboAC7.
                        If cp_item IsNot Nothing AndAlso cp_value IsNot Nothing Then
                            lsComboProc.Add(New KeyValuePair(Of String, String)(xnode.Name, $"{cp_item.InnerText}|{cp_value.InnerText}"))
                            ' Dictionary.Add throws on a key that is already present, so two
                            ' Objetos children with the same name that both qualify would stop the
                            ' import here.
                            dictHidden.Add(xnode.Name, xnode.Name.Replace("TextBox", "ComboAC"))
                        End If
                    End If
                End If
            Next

            ' ##########################################################################################
            ' Carregar e ajustar o Layout do formulário
            Dim xmlLayoutPath As String = Diretorios.GetPathName(formConfig.AreaId, formConfig.Id, Lorvavex.Forms.Management.Ferramentas.Diretorios.TipoArquivo.CONFIG)
            ' The CONFIG-type file is read as Windows-1252 text. ExportLayoutFile writes it with
            ' no XML declaration, so one is added below before parsing.
            Dim XMLLayout As String = Library.Files.ReadFile(xmlLayoutPath, Nothing, Encoding.GetEncoding(1252))

            Dim newDocXML = New XmlDocument
            ' LoadXml parses a string that is already decoded, so the declaration only has to be
            ' well formed. The PAGES root and its PAGE0001 child must be present, or the lookups
            ' below fail.
            newDocXML.LoadXml("<?xml version=""1.0"" encoding=""ISO-8859-1""?>" & XMLLayout)

            Dim qtPag As Integer = newDocXML.Item("PAGES").ChildNodes.Count

            'Retirar caracteres previstos
            Dim _xmlBody As String = XmlConvert.DecodeName(newDocXML.SelectSingleNode("PAGES/PAGE0001").InnerText)


            ' Verificar necessidade de ajustes no layout
            ' 1. trocar moditemid do FormGrid para FormChild
            ' 2. Alterar o tipo do elemento FormGrid para FormChild
            ' 3. Alterar o ID do bloco FormGrid para FormChildG
            ' 4. Alterar o icone FormGrid para o Icone do Form Child
            _xmlBody = _xmlBody.Replace("moditemid=""92887aeb-294d-4c50-9b18-cecb0d305619""", "moditemid=""d7bbe01d-a427-42ea-9486-9e609e33c932""")
            _xmlBody = _xmlBody.Replace("tipo=""FormGrid""", "tipo=""FormChild""")
            ' These are plain substring replacements over the whole body, so every match is
            ' changed, not only the first. For example, id="FormGrid3" becomes id="FormChildG3",
            ' which matches the FormChildG element names built in the second pass.
            _xmlBody = _xmlBody.Replace("id=""FormGrid", "id=""FormChildG")
            _xmlBody = _xmlBody.Replace("formgrid.png", "childform.png")

            ' Alterar layout dos combos AC para combos padrão
            For Each field In lsComboProc
                ' IndexOf finds the first place the text-box name appears in the body. The two
                ' loops then move left to the nearest '<' and right to the nearest '>' to cut out
                ' the whole tag that holds it. With <img ... id="TextBox7" />, vIni lands on that
                ' '<' and vFin on the final '>', so fldOut is the full tag.
                Dim vItem As Integer = _xmlBody.IndexOf(field.Key)
                Dim vIni As Integer = 0
                Dim vFin As Integer = 0
                ' The backward scan stops at the first '<' it meets. If none is found, vIni ends
                ' at 0.
                For ind As Integer = vItem To 0 Step -1
                    vIni = ind
                    If _xmlBody.Substring(vIni, 1) = "<" Then Exit For
                Next
                ' The forward scan stops at the first '>' at or after the name, which for a
                ' self-closing image tag is the end of its '/>'.
                For ind As Integer = vItem To _xmlBody.Length
                    vFin = ind
                    If _xmlBody.Substring(vFin, 1) = ">" Then Exit For
                Next

                ' captura o componente Dropdown completo
                Dim fldOut As String = _xmlBody.Substring(vIni, vFin - vIni + 1)
                ' The new tag is a self-closing dropdown image whose id swaps TextBox for ComboAC,
                ' for example TextBox7 -> ComboAC7. This is the same name dictHidden maps to and
                ' the same element name built for the field in the second pass; formid links the
                ' tag to this form.
                Dim fldIn As String = $"<img alt="""" moditemid=""584c7deb-1025-4721-bbbb-40f937cc1617"" formid=""{formConfig.Id}"" tipo=""Combo"" id=""{field.Key.Replace("TextBox", "ComboAC")}"" src=""/wfresources/formsweb/Tools/dropdown.png"" xmlns=""http://www.w3.org/1999/xhtml"" />"

                ' Alterar o componente para ComboAC (chave)
                _xmlBody = _xmlBody.Replace(fldOut, fldIn)
            Next

            ' Inserir o novo layout no Formulário
            formConfig.FormLayout = _xmlBody

            ' ##########################################################################################
            ' Carregar e ajustar a estrutura das configurações (DataSources) do formulário
            Dim lsDSDep As New List(Of DataSourceConfig)
            ' The DATA-type file is optional. Without it, lsDSDep stays empty, no data sources are
            ' migrated, and procedure titles later match nothing.
            Dim dataPath As String = Diretorios.GetPathName(formConfig.AreaId, formConfig.Id, Management.Ferramentas.Diretorios.TipoArquivo.DATA)

            'Construir Datasources, se necessário
            If File.Exists(dataPath) Then
                newDocXML = New XmlDocument
                newDocXML.Load(dataPath)
                ' One provider instance per source type is created once and reused for every
                ' DATASOURCE node of that type.
                Dim procDS As New Engine.DataSources.Procedures
                Dim soapDS As New Engine.DataSources.SOAPServices
                Dim restDS As New Engine.DataSources.RESTServices
                Dim formDS As New Engine.DataSources.LorvavexForms
                Dim xmlDS As New Engine.DataSources.XMLFiles
                ' The root must be named DATASOURCES. Each child's TYPE attribute chooses the
                ' branch, and types not listed below are skipped without any log.
                For Each xChild As XmlNode In newDocXML.Item("DATASOURCES").ChildNodes
                    ' A child without a TYPE attribute throws here, and because this part has no
                    ' Try, the whole import ends.
                    Dim tpDS As String = xChild.Attributes("TYPE").Value
                    If tpDS = "PROCEDURE" Then
                        lsDSDep.Add(procDS.LoadConfigFromFile(xChild))
                    ElseIf tpDS = "WEBSERVICE" Then
                        Dim ds = soapDS.LoadConfigFromFile(xChild)
                        ' Only a provider value of FORMULAS is replaced, with the node's TYPE
                        ' value, which in this branch is always WEBSERVICE.
                        If ds.Provider = "FORMULAS" Then ds.Provider = xChild.Attributes("TYPE").Value

                        lsDSDep.Add(ds)
                    ElseIf tpDS = "REST" Then
                        Dim ds = restDS.LoadConfigFromFile(xChild)

                        'Necessário ajustar o tipo de Dado dos Campos 
                        ' - VerifIcar o arquivo de configurações
                        '   <DATASOURCE TYPE="REST" NAME="GeoNames">

                        ' - Ler arquivo para combinar dados do retorno (Nome, Tipo,...)
                        Dim fldTypes As New List(Of KeyValuePair(Of String, String))
                        ' Selects, across the whole document, the child of RestApi at the fixed
                        ' position 11 and takes its full markup as text, so that its escaped body
                        ' can be reparsed as a separate document.
                        Dim xmlCfg = newDocXML.SelectNodes($"*/DATASOURCE/CONFIG/RestApi/*")(11).OuterXml
                        ' OuterXml keeps the entity-escaped text, so &lt; and &gt; are turned back
                        ' into angle brackets before reparsing. Other entities such as &amp; are
                        ' left as they are.
                        xmlCfg = xmlCfg.Replace("&lt;", "<").Replace("&gt;", ">")
                        Dim newDocCfg = New XmlDocument
                        newDocCfg.LoadXml(xmlCfg)
                        ' The field list sits under an element named after the data-source title,
                        ' with spaces replaced by underscores. For example, the title "Geo Names"
                        ' is looked up as Geo_Names.
                        For Each node As XmlNode In newDocCfg.SelectNodes($"*/{ds.Title.Replace(" ", "_")}/*")
                            ' A double underscore in an element name stands for a path dot, so
                            ' city__name becomes the key city.name. This matches the Name computed
                            ' for each return value below.
                            fldTypes.Add(New KeyValuePair(Of String, String)($"{node.Name.Replace("__", ".")}", node.Attributes("type").Value))
                        Next

                        ' - Atualizar DataSource de acordo com o Tipo de Campo escolhido no XML
                        For Each fld In ds.ReturnValues
                            ' Name must be taken from AccessPath before AccessPath is rewritten on
                            ' the next line. For example, a__b gives Name a.b and AccessPath
                            ' [a].b.
                            fld.Name = fld.AccessPath.Replace("__", ".")
                            fld.AccessPath = $"[{fld.AccessPath.Replace("__", "].")}"
                            ' FirstOrDefault on a list of KeyValuePair returns a pair whose key
                            ' and value are Nothing when no entry matches. Such a field then
                            ' compares unequal to "A" and is typed Int64.
                            Dim rest = fldTypes.FirstOrDefault(Function(x) x.Key = fld.Name)
                            Dim oldType As String = rest.Value
                            ' Only the code A becomes String. Every other code, a missing one
                            ' included, becomes Int64.
                            fld.ValueType = IIf(oldType = "A", "String", "Int64").ToString        ' A = String, D = Int64
                        Next

                        lsDSDep.Add(ds)
                    ElseIf tpDS = "XML" Then
                        'pegar o nome do arquivo do DataSource para carregar o XInclude
                        Dim XMLFile As New FileInfo(dataPath)
                        ' XML sources are listed by NAME, and the content file is looked for in
                        ' the folder that holds the DATA file, under that name.
                        Dim objDS As DataSources.XMLFiles.XMLConfig = xmlDS.LoadConfigFromFile(xChild)
                        Dim srcFile As String = String.Concat(XMLFile.Directory.ToString, "\\", xChild.Attributes("NAME").Value)
                        ' When the file exists, its text is stored inline as Base64 of its UTF-8
                        ' bytes. Otherwise Content keeps whatever the provider loaded.
                        If File.Exists(srcFile) Then
                            objDS.Content = Convert.ToBase64String(Encoding.UTF8.GetBytes(File.ReadAllText(srcFile)))
                        End If

                        lsDSDep.Add(objDS)
                    ElseIf tpDS = "FORMULARIO" Then

                        Dim ds = formDS.LoadConfigFromFile(xChild)

                        ' - Atualizar DataSource de acordo com o Tipo de Campo escolhido no XML (alterar Long para Int)
                        For Each fld In ds.ReturnValues
                            ' Of a linked form's return fields, only CodigoAutomatico and
                            ' CodigoUsuario become INT. Every other field is typed nVarChar,
                            ' whatever its original type.
                            If fld.Name = "CodigoAutomatico" OrElse fld.Name = "CodigoUsuario" Then
                                fld.ValueType = "INT"
                            Else
                                fld.ValueType = "nVarChar"
                            End If
                        Next

                        lsDSDep.Add(ds)
                    End If
                Next
            End If

            ' ################################################################################################################
            ' LORVAVEX Configurações são armazenadas numa estrutura Json, com o XML precisamos armazenas ns propriedades numa
            'estrutura denominada FIELDS.
            'Desta forma é necessário gerar um XML temporario com as informações do Layout e Fields para ser processado. 
            '<forms2005_XML><Objetos><Chave><ModuleIdentifier></ModuleIdentifier></Chave>
            '<Text1>Codigo</Text1><ValueSplit>True</ValueSplit></Text1Tipo ></Text1>< Memo4></Memo4></Objetos></forms2005_XML>

            ' ################################################################################################################
            ' Criar array com nomes dos Child Forms para alteração da configuração dos Controls Children no Arquivo
            Dim lsChildForm As New List(Of String)


            ' Montar estrutura para carregamento de configurações Controls
            Dim strXML As String = "<forms2005_XML><Objetos>"

            ' The field file is loaded again into a fresh document. This second pass builds, as
            ' text, the temporary forms2005_XML that ImportFieldsConfiguration expects.
            docXML = New XmlDocument
            docXML.Load(LayoutPath)

            For Each xnode As XmlNode In docXML.SelectNodes("*/Objetos/*")
                ' A grid field is rewritten as a FormChildG element that keeps the grid's suffix,
                ' for example FormGrid2 -> FormChildG2, which matches the id rewrite made on the
                ' layout.
                If xnode.Name.Contains("FormGrid") Then

                    Dim gridName As String = xnode.Name.Replace("FormGrid", "")

                    ' The constant children give the element the child-form ModItemID and type, so
                    ' ImportFieldsConfiguration selects its module from ModItemID.
                    strXML &= $"<FormChildG{gridName}>"
                    ' Children are read by position: the first gives the alias here, and the one
                    ' at index 8 gives Facade below. A node with fewer children throws.
                    strXML &= $"<Apelido>{xnode.ChildNodes(0).InnerText}</Apelido>"
                    strXML &= "<ModItemID>d7bbe01d-a427-42ea-9486-9e609e33c932</ModItemID>"
                    strXML &= "<Tipo>FormChild</Tipo>"
                    strXML &= "<MaxLenght>100</MaxLenght>"
                    strXML &= "<Obrigatorio>True</Obrigatorio>"
                    strXML &= "<CssClass />"
                    strXML &= "<TipoCampo />"
                    strXML &= "<SaveParent>False</SaveParent>"
                    strXML &= "<OpenChildInline>False</OpenChildInline>"
                    strXML &= $"<Facade>{xnode.ChildNodes(8).InnerText}</Facade>"

                    ' A Migração dos Fields do ChildForm está incorreta, está trocando o conteúdo pelo nome do Apelido
                    ' utilizado em sua configuração.
                    ' Por exemplo:
                    ' Grid Folder/Arquivo:
                    ' Arquivo -> Arquivo, Data -> Data, Usuario -> Usuario
                    ' Tipo -> Tipo, Tamanho -> Tamanho, Movido -> Movido
                    Dim FieldsNode = xnode.ChildNodes.Cast(Of Object).
                        Where(Function(n) (Not (String.IsNullOrWhiteSpace(CType(n, XmlNode).Name)) AndAlso (CType(n, XmlNode).Name.Equals("Fields", StringComparison.OrdinalIgnoreCase)))).Select(Function(n) CType(n, XmlNode)).First

                    ' The Fields node holds Base64 of UTF-8 JSON that maps column field names to
                    ' titles. First throws when the grid has no Fields child.
                    Dim _columns As Dictionary(Of String, String) = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(
                            Encoding.UTF8.GetString(Convert.FromBase64String(FieldsNode.InnerText)))

                    strXML &= $"<Columns>"
                    For Each col As KeyValuePair(Of String, String) In _columns
                        ' value is filled only when the title differs from the field name. For
                        ' example, {"Arquivo":"Arquivo"} gives value="" and {"Dt":"Data"} gives
                        ' value="Data", which ProcessColumns later reads as the column title. Keys
                        ' and values are inserted as raw text, so they must not contain quotes or
                        ' markup characters.
                        strXML &= $"<Column value=""{IIf(col.Key <> col.Value, col.Value, String.Empty)}"" campo=""{col.Key}"" count=""False"" sum=""False"" formato="""" order=""0"" sort=""0""></Column>"
                    Next
                    strXML &= $"</Columns>"

                    strXML &= $"</FormChildG{gridName}>"

                    ' Aliases recorded here later give the matching controls ChildMode GRID.
                    lsChildForm.Add(xnode.ChildNodes(0).InnerText)

                ElseIf xnode.Name.Contains("TextBox") AndAlso lsComboProc.Any(Function(x) x.Key = xnode.Name) Then

                    ' This branch is reached only for text boxes collected in the first pass, from
                    ' the same file, so the First lookups below find the same nodes that qualified
                    ' there.
                    Dim objName As String = xnode.Name.Replace("TextBox", "")

                    ' ComboAC plus the suffix gives the identifier that the layout rewrite used,
                    ' for example TextBox7 -> ComboAC7.
                    strXML &= $"<ComboAC{objName}>"
                    strXML &= $"<Apelido>{xnode.ChildNodes(0).InnerText}</Apelido>"
                    strXML &= "<ModItemID>584c7deb-1025-4721-bbbb-40f937cc1617</ModItemID>"
                    strXML &= "<Tipo>Combo</Tipo>"
                    strXML &= "<MaxLenght>100</MaxLenght>"
                    ' The child at index 4 gives Obrigatorio, so this relies on the old nodes
                    ' keeping a fixed child order.
                    strXML &= $"<Obrigatorio>{xnode.ChildNodes(4).InnerText}</Obrigatorio>"
                    strXML &= "<CssClass />"
                    strXML &= "<TipoCampo>nVarChar</TipoCampo>"
                    strXML &= $"<Procedure>"

                    ' Identificar ComboAC
                    Dim cp_proced As XmlNode = xnode.ChildNodes.Cast(Of Object).
                        Where(Function(n) (Not (String.IsNullOrWhiteSpace(CType(n, XmlNode).Name)) AndAlso (CType(n, XmlNode).Name.Equals("Procedure", StringComparison.OrdinalIgnoreCase)))).Select(Function(n) CType(n, XmlNode)).First

                    'NomeProcedureComplete
                    Dim cp_item As XmlNode = cp_proced.ChildNodes.Cast(Of Object).
                        Where(Function(n) (Not (String.IsNullOrWhiteSpace(CType(n, XmlNode).Name)) AndAlso (CType(n, XmlNode).Name.Equals("NomeProcedureComplete", StringComparison.OrdinalIgnoreCase)))).Select(Function(n) CType(n, XmlNode)).First
                    'ParametroSaidaComplete
                    Dim cp_value As XmlNode = cp_proced.ChildNodes.Cast(Of Object).
                        Where(Function(n) (Not (String.IsNullOrWhiteSpace(CType(n, XmlNode).Name)) AndAlso (CType(n, XmlNode).Name.Equals("ParametroSaidaComplete", StringComparison.OrdinalIgnoreCase)))).Select(Function(n) CType(n, XmlNode)).First

                    ' The procedure values are copied as NomeProcedureSel/ParametroSaidaSel.
                    ' ProcessDataSource turns these into a DefaultValue token when the procedure
                    ' name matches a loaded data-source title.
                    strXML &= $"<NomeProcedureSel>{cp_item.InnerText}</NomeProcedureSel>"
                    strXML &= $"<ParametroSaidaSel>{cp_value.InnerText}</ParametroSaidaSel>"
                    strXML &= $"</Procedure>"
                    strXML &= $"</ComboAC{objName}>"
                Else

                    ' Every other field is copied unchanged, inner markup included.
                    strXML &= $"<{xnode.Name}>{xnode.InnerXml}</{xnode.Name}>"

                End If

            Next
            strXML &= "</Objetos></forms2005_XML>"

            ' newDocXML is reused, and LoadXml replaces whatever it held before. The forms2005_XML
            ' root is matched only by the wildcard path in ImportFieldsConfiguration, so its name
            ' is not checked.
            newDocXML.LoadXml(strXML)

            ' Realizar a leitura para tratamento e conversão (criar um arquivo de config simulando o que seria o formato anterior ao FORMS 7.0)
            Dim _result As ImportConfigsResult = ImportFieldsConfiguration(newDocXML, lsDSDep)

            ' Each converted control's values are copied into a new dictionary so that data-source
            ' item paths can be normalised on the way. ValuesCollection is cast to Dictionary(Of
            ' String, Object) to enumerate it.
            For Each item As ControlConfig In _result.Configs
                Dim ctlValue As New Dictionary(Of String, Object)
                For Each strItem As KeyValuePair(Of String, Object) In CType(item.ValuesCollection, Dictionary(Of String, Object))
                    If strItem.Key = "ItemTextDataSource" OrElse strItem.Key = "ItemValueDataSource" Then
                        ' Item tokens have the form %%|dsId|path%%. For %%|7|a__b%%, Split gives
                        ' "%%", "7" and "a__b%%", which are rebuilt as %%|7|[a].b%%.
                        If strItem.Value.ToString.Contains("__") Then
                            Dim spl() As String = strItem.Value.ToString.Split("|"c)
                            ctlValue.Add(strItem.Key, $"{spl(0)}|{spl(1)}|[{spl(2).Replace("__", "].")}")
                        Else
                            ' A value containing '(' has its middle part, the data-source id,
                            ' passed through Library.Text.ClearString. Any other value is kept as
                            ' it is.
                            If strItem.Value.ToString.Contains("(") Then
                                Dim spl() As String = strItem.Value.ToString.Split("|"c)

                                ctlValue.Add(strItem.Key, $"{spl(0)}|{Library.Text.ClearString(spl(1))}|{spl(2)}")
                            Else
                                ctlValue.Add(strItem.Key, strItem.Value)
                            End If
                        End If
                    Else
                        ctlValue.Add(strItem.Key, strItem.Value)
                    End If
                Next

                ' Conferir se o Module é Combo e ajustar as configurações
                ' Os Itens Text e Value recebem o Default do Field que irá receber a opção
                If item.ModuleName = "Combo" AndAlso lsComboProc.Any(Function(x) x.Key.Replace("TextBox", "ComboAC") = item.Identifier) Then
                    ' For converted combos the dictionary just rebuilt is replaced as a whole.
                    ' Both item sources take the DefaultValue token that ProcessDataSource set
                    ' from NomeProcedureSel, distinct filtering is off and AutoComplete is on.
                    ' DefaultValue is then cleared so the token is not also applied as a default.
                    ctlValue = New Dictionary(Of String, Object) From
                        {
                        {"ItemTextDataSource", item.DefaultValue},
                        {"ItemValueDataSource", item.DefaultValue},
                        {"FilterDistinctText", False},
                        {"FilterDistinctValue", False},
                        {"AutoComplete", "True"}
                        }
                    item.DefaultValue = Nothing
                End If
                item.ValuesCollection = ctlValue

                ' Module identifiers are stored upper-case from here on.
                item.ModuleIdentifier = item.ModuleIdentifier.ToUpper

                ' DateString1%% alterado para DateString.%%
                If Not String.IsNullOrWhiteSpace(item.DefaultValue) AndAlso
                            item.DefaultValue.EndsWith("String%%") Then
                    ' For example, %%DateString%% ends with String%% and becomes %%Date.%%.
                    item.DefaultValue = item.DefaultValue.Replace("String%%", ".%%")
                End If


                ' The match is on alias, so any control whose Apelido equals a grid's alias is
                ' switched to GRID mode.
                If lsChildForm.Contains(item.Apelido) Then
                    ' Caso Campo seja um Form, definir o Modo do Campo como GRID
                    item.SetPropertyValue("ChildMode", "GRID")
                End If
            Next

            ' ?.Any gives Nothing when Configs is Nothing, and If treats Nothing as False, so both
            ' a missing list and an empty one take the error branch.
            If _result.Configs?.Any Then
                ' salvando o formato novo
                formConfig.Configuration = ConfigurationManager.SerializeControlsConfig(_result.Configs)
                ' The hierarchy update runs only after Configuration holds the newly serialized
                ' controls.
                ConfigurationManager.UpdateControlsHierarchy(formConfig)

                result.MigrationOK = True
            Else
                result.ErrorMessage = MngGlossary.GetText("errcfginvalid")
                ' When this branch returns, FormLayout has already been replaced in memory, but
                ' nothing has been saved or deleted.
                Return result
            End If
            ' ##########################################################################################
            ' Carregar e ajustar a estrutura das configurações (DataSources) do formulário
            If lsDSDep IsNot Nothing AndAlso lsDSDep.Any Then
                ' Each data source is passed to its provider's UpdateConfigParams together with
                ' the final control list and the TextBox-to-ComboAC name map. The list is then
                ' serialized into formConfig.
                For Each Ds As DataSourceConfig In lsDSDep
                    Ds = Management.FormsDataSources.GetProvider(Ds.Provider).UpdateConfigParams(Ds, _result.Configs, dictHidden)
                Next
                formConfig.DataSources = ConfigurationManager.SerializeDataSourcesConfig(lsDSDep)
            End If


            ' Execution reaches this point only when MigrationOK is True, because the failure
            ' branch above returns.
            If result.MigrationOK Then
                ' If form is External and has field ID, rename ID to ID_FIELD
                If Not String.IsNullOrWhiteSpace(_result.OldIdColumnName) Then

                    ' The form's data column is renamed before any file is deleted. If the rename
                    ' fails, the three new configuration parts are cleared, and nothing is saved
                    ' or deleted.
                    If Not DataTools.RenameDataColumn(formConfig.Apelido, _result.OldIdColumnName, _result.NewIdColumnName) Then
                        ' Falha ao alterar o nome da coluna, não salva a alteração e retorna erro
                        result.ErrorMessage = $"Error changing column name for {formConfig.Apelido} [{_result.OldIdColumnName}->{_result.NewIdColumnName}]"
                        formConfig.FormLayout = Nothing
                        formConfig.Configuration = Nothing
                        formConfig.DataSources = Nothing
                        Return result
                    End If
                End If

                ' Old files are removed before the save, and only when the setting asks for
                ' removal. An exception from ExportBackup passes out through DeleteConfigFiles, so
                ' the save is skipped as well.
                DeleteConfigFiles(formConfig)
                Management.FormConfigManager.Save(formConfig)
            End If

            result.MigrationOK = True
            If Not String.IsNullOrWhiteSpace(_result.OldIdColumnName) Then
                ' The note records the column rename; with the default setting, a field named id
                ' is reported as changed to ID_FIELD.
                result.Comment = $"Campo {_result.OldIdColumnName} alterado para {_result.NewIdColumnName}."
            End If

            Return result

        End Function

#Region " Auxiliary Methods "
        ''' <summary>
        ''' Carries the converted controls and the id rename found from an Apelido of id. Both names
        ''' stay Nothing when no such field exists, and Configs stays Nothing when the input
        ''' document is empty.
        ''' </summary>
        Private Class ImportConfigsResult
            Property Configs As List(Of ControlConfig)
            Property OldIdColumnName As String
            Property NewIdColumnName As String
        End Class

        ''' <summary>
        ''' Turns each Objetos child into a ControlConfig. It first finds the module from a
        ''' ModuleIdentifier or ModItemID child; Chave starts with a fixed module id. It then copies
        ''' properties one at a time: structured ones go to the Process* helpers, and others are
        ''' renamed, decrypted or re-encoded. Children whose module is not found are logged and
        ''' skipped, so Configs may hold fewer entries than there are nodes.
        ''' </summary>
        Private Shared Function ImportFieldsConfiguration(objXmlConfig As XmlDocument, dataSourceConfigs As IEnumerable(Of DataSourceConfig)) As ImportConfigsResult

            Dim result As New ImportConfigsResult

            ' An empty or missing document returns a result whose Configs is Nothing, which the
            ' caller treats as failure.
            If (objXmlConfig Is Nothing) OrElse (objXmlConfig.ChildNodes.Count = 0) Then
                Return result
            End If


            ' 1. identificar o tipo do control
            ' 2. Popular um objeto com as informações do control genérico
            ' 3. carregar o template do Field conforme SP
            ' 4. Carregar os valores padrões do Field

            Dim fieldModules As IEnumerable(Of Providers.ControlProviderBase) = Management.FormModule.ListModules(True)
            ' Counts Chave nodes, which become Hidden1p1, Hidden2p1 and so on, with Order set to
            ' the counter minus 5: -4, -3, and so on.
            Dim hiddenCounter As Integer = 1
            ' PROBLEMA NA MIGRAÇÃO DO CAMPO PROCEDURE
            result.Configs = New List(Of ControlConfig)
            For Each nodeFields As XmlNode In objXmlConfig.SelectNodes("*/Objetos/*")
                Dim objModuleIdentifier As String = "NONE"
                ' A Chave node gets a fixed module id first. A ModuleIdentifier or ModItemID
                ' child, when present, replaces it.
                If nodeFields.Name.Equals("Chave", StringComparison.InvariantCultureIgnoreCase) Then
                    objModuleIdentifier = "C9C67ADD-F663-40D2-BE17-A3DEA83AA6A6"
                End If
                'Caso não seja um HiddenKey, procurar o Module para ser usado na criação do objeto Control
                Dim nodeModule As XmlNode = nodeFields.ChildNodes.Cast(Of Object).
                    Where(Function(n) CType(n, XmlNode).Name.Equals("ModuleIdentifier") OrElse CType(n, XmlNode).Name.Equals("ModItemID")).Select(Function(n) CType(n, XmlNode)).FirstOrDefault
                If nodeModule IsNot Nothing Then objModuleIdentifier = nodeModule.InnerText

                ' The module is matched ignoring case. A node with no id keeps NONE, which finds
                ' no module unless one carries that identifier, so such nodes are logged and
                ' skipped.
                Dim objModule As Providers.ControlProviderBase = fieldModules.Where(Function(m) m.Identifier.Equals(objModuleIdentifier, StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault
                If objModule Is Nothing Then
                    Events.Raise(Monitoring.EventTypes.Error, "XMLTools.LoadControlConfigs.ModuleLoad", $"NODE:{nodeFields.Name} Module not FOUND!!", Monitoring.EventCodes.Migration, Nothing)
                    Continue For
                End If

                ' Carregou as informações padrões do Control, criado um objeto ControlConfig
                Dim newControl As New ControlConfig With {.Identifier = nodeFields.Name}
                ' The setting is read once per field, with ID_FIELD passed as its default.
                Dim _idField As String = Library.Settings.GetSetting(Of String)("Lorvavex.Forms.MigrationIdField", "ID_FIELD")

                ' Carregar as propriedades do Field com as informações da Configuração pre-LORVAVEX
                For Each nodeProps As XmlNode In nodeFields.ChildNodes
                    ' Each property is converted inside its own Try, so a bad value is logged and
                    ' the rest of the field still loads.
                    Try
                        Dim propName As String = nodeProps.Name
                        ' InnerXml keeps child markup, so structured values reach the helpers, and
                        ' the '/>' test below, unchanged.
                        Dim propValue As String = nodeProps.InnerXml
                        ' Teste para Skip de Propriedades já carregadas (controlado pelo Módulo, ou como HiddenKey)
                        If String.IsNullOrWhiteSpace(propValue) OrElse SkipProperty(newControl, propName) Then Continue For

                        'Não carregar Datasources no Valuescollection
                        'Carrega as propriedades do Datasource como ValueCollectionItems
                        If IsPropertyName(propName, "Procedure") Then
                            ' The structured properties go to helpers that set their own keys.
                            ' Continue For keeps them from also being stored under their own name.
                            ProcessDataSource(newControl, nodeProps, dataSourceConfigs)
                            Continue For
                        ElseIf IsPropertyName(propName, "Items") Then
                            ProcessItems(newControl, nodeProps)
                            Continue For
                        ElseIf IsPropertyName(propName, "Fields") Then
                            ProcessFields(newControl, nodeProps)
                            Continue For
                        ElseIf IsPropertyName(propName, "Columns") Then
                            ProcessColumns(newControl, nodeProps)
                            Continue For
                        ElseIf IsPropertyName(propName, "DSDependent") Then
                            UpdateAccess(newControl, nodeProps, dataSourceConfigs)
                            Continue For
                        End If

                        ' þ separates alternative names, so this matches Acessa, Edita or Exclui
                        ' and renames them to AC_VIEW, AC_EDIT or AC_DELETE.
                        If IsPropertyName(propName, "AcessaþEditaþExclui") Then

                            If propName.ToLower.Trim = "acessa" Then propName = "AC_VIEW"
                            If propName.ToLower.Trim = "edita" Then propName = "AC_EDIT"
                            If propName.ToLower.Trim = "exclui" Then propName = "AC_DELETE"

                            'Caso esteja definida uma expressão de acesso dependente de Procedure, não sobrescrever
                            If newControl.GetPropertyValue(propName) IsNot Nothing Then Continue For

                            ' SkipProperty checked only the old name, so the check above on the
                            ' new AC_* key keeps a value set earlier from DSDependent. A value
                            ' that passes is decrypted with DecQueryStr.
                            propValue = Encryption.DecQueryStr(propValue)
                        ElseIf IsPropertyName(propName, "ExpressaoRegularþRangeþValidacaoCustomizada") Then
                            ProcessTextValidation(newControl, nodeProps)
                            Continue For

                        ElseIf propValue.Contains("/>") Then
                            ' Any other value holding a self-closing tag is kept as XMLVALUE[...].
                            ' EncodeName escapes the characters that are not valid in XML names,
                            ' so the markup is carried as plain text.
                            propValue = $"XMLVALUE[{XmlConvert.EncodeName(nodeProps.InnerXml)}]"
                        ElseIf IsPropertyName(propName, "ToolTip") Then
                            ' ToolTip fills Titulo and is then still stored as ToolTip at the end
                            ' of the loop.
                            newControl.SetPropertyValue("Titulo", propValue)
                        ElseIf IsPropertyName(propName, "DefaultVisibility") AndAlso (objModule.Identifier.Equals("7EF7C972-91A5-49AB-82A0-B7AFD7AED5B1")) Then
                            propName = "VisibilityMode"
                            If CBool(propValue) Then
                                propValue = "DIV"
                            Else
                                propValue = "HIDDENDIV"
                            End If
                        ElseIf IsPropertyName(propName, "Apelido") Then

                            ' Usar o TOOLTIP como TITULO do CONTROL
                            If String.IsNullOrWhiteSpace(newControl.GetPropertyValue(Of String)("Titulo", String.Empty)) Then
                                ' The title falls back to the alias only when no ToolTip has
                                ' already set it, so child order decides which one wins.
                                newControl.SetPropertyValue("Titulo", propValue)
                            End If
                            ' An alias of id, in any case, is replaced by the ID_FIELD setting and
                            ' recorded, so that the caller can rename the data column to match.
                            If propValue.Equals("id", StringComparison.OrdinalIgnoreCase) Then
                                'Alterar o Apelido do campo ID para ID_FIELD
                                result.OldIdColumnName = propValue
                                result.NewIdColumnName = _idField
                                propValue = _idField
                            End If
                        End If

                        ' Plain properties are stored here, under their name and value after any
                        ' renaming above.
                        newControl.SetPropertyValue(propName, propValue)
                    Catch ex As Exception
                        Events.Raise(Monitoring.EventTypes.Error, "XMLTools.LoadControlConfigs.SetPropertyValue", $"PROPERTY:{nodeProps.Name} / VALUE:{nodeProps.InnerText}{vbNewLine}{ex}", Monitoring.EventCodes.Migration, Nothing)
                    End Try
                Next

                ' Incluir o Primeiro Item (0 =  Selecione)
                If IsCollection(objModuleIdentifier) Then
                    ' Collection modules get SelectBy Text unless a value is already loaded. The
                    ' converted combo module is one of them.
                    If String.IsNullOrWhiteSpace(newControl.GetPropertyValue(Of String)("SelectBy", String.Empty)) Then
                        newControl.SetPropertyValue("SelectBy", "Text")
                    End If
                End If

                ' Alterar a propriedade Identifier de CHAVE para HIDDEN1,...HIDDENNN
                If nodeFields.Name.Equals("Chave", StringComparison.InvariantCultureIgnoreCase) Then

                    ' The Chave identifier is replaced only after its properties are set, so
                    ' SkipProperty and the helpers saw the original name. The module id is then
                    ' set to the one chosen for this node.
                    newControl.Identifier = $"Hidden{hiddenCounter}p1"
                    newControl.Order = hiddenCounter - 5
                    hiddenCounter += 1
                    newControl.ModuleIdentifier = objModuleIdentifier
                End If
                result.Configs.Add(newControl)


            Next

            Return result
        End Function

        ''' <summary>
        ''' The id is upper-cased before matching, so lower-case identifiers also match. The list
        ''' includes the Combo module id used for converted combos.
        ''' </summary>
        Private Shared Function IsCollection(moduleIdentifier As String) As Boolean
            Select Case moduleIdentifier.ToUpper
                Case "28C2D99F-3AA8-48EA-BC20-48D12D3074B2",
                        "5ABE82CD-FFAB-497E-943B-219454A00C88",
                        "584C7DEB-1025-4721-BBBB-40F937CC1617",
                        "9949BEEF-D317-4456-89D4-94527291FBD4",
                        "CA814178-4AA3-4AF6-B6EC-660F453EEBCC"
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' DefaultValue is skipped once it is set, for example by a Procedure node processed
        ''' earlier. Any other name is skipped when ValuesCollection already holds that key as
        ''' given; with no collection yet, nothing is skipped.
        ''' </summary>
        Private Shared Function SkipProperty(newControl As ControlConfig, propertyName As String) As Boolean

            Select Case propertyName.ToLower.Trim
                Case "defaultvalue"
                    Return Not String.IsNullOrEmpty(newControl.DefaultValue)
                Case Else
                    If newControl.ValuesCollection Is Nothing Then Return False
                    Return CType(newControl.ValuesCollection, Dictionary(Of String, Object)).ContainsKey(propertyName)
            End Select
        End Function

        ''' <summary>
        ''' Compares trimmed names ignoring case, and blank input never matches. With þ in
        ''' searchName, GetValuesList gives the alternatives, so AcessaþEditaþExclui matches edita.
        ''' </summary>
        Private Shared Function IsPropertyName(ByVal propertyName As String, searchName As String) As Boolean
            If String.IsNullOrWhiteSpace(propertyName) OrElse String.IsNullOrWhiteSpace(searchName) Then
                Return False
            End If
            If searchName.Contains("þ") Then
                ' Há mais de uma opção de nome de propriedade
                For Each name As String In Toolbox.ServerControls.WebControlExtensions.GetValuesList(searchName, False, Nothing)
                    If propertyName.ToLower.Trim.Equals(name.ToLower.Trim) Then Return True
                Next
                Return False
            End If
            Return propertyName.ToLower.Trim.Equals(searchName.ToLower.Trim)
        End Function

        ''' <summary>
        ''' Reads up to three pairs from a Procedure node and resolves each procedure name against
        ''' the loaded data-source titles, trimmed and ignoring case. The Complete pair sets
        ''' AutoComplete, the Sel pair sets DefaultValue, and NomeProcedure with
        ''' ParametroSaidaText/Value sets the item text and value sources. Each writes
        ''' %%|dsId|param%%; for example, title Clientes with id 12 and parameter Nome gives
        ''' %%|12|Nome%%. A name with no matching title sets nothing.
        ''' </summary>
        Private Shared Sub ProcessDataSource(ByRef newControl As ControlConfig, propertyNode As XmlNode, dataSourceConfigs As IEnumerable(Of DataSourceConfig))
            ' Está mudando o campoValue para o Valor de outro campo ao exportar
            ' Descrição: Carregava o valor do XMLNode de quanquer campo que possuísse a tag</ValorSaida>
            ' Ajuste: Foi incluído a pesquisa pelo valor correto dentro do path em conjunto com a tag.
            '           path "*/Objetos" -> Foi utilizado .cast(Of Object) para se poder realizar a query do Linq
            '           Procura pelo Node Name: ValorSaida

            ' Ajuste realizado para todas os nodes que possam causar a mesma falha, ValorSaida, BuscaLookup e ValorEntrada

            Dim propertyName As String = propertyNode.Name
            Dim propertyValue As String = propertyNode.InnerXml

            ' Verificar se é um Campo Form. Autofill com DS que aponte para o mesmo DS
            Dim nodeProcedure As Object = propertyNode.ChildNodes.Cast(Of Object).
                Where(Function(n) CType(n, XmlNode).Name.Equals("NomeProcedureComplete", StringComparison.InvariantCultureIgnoreCase)).
                Select(Function(n) n).FirstOrDefault

            Dim nodeParametroSaida As Object = propertyNode.ChildNodes.Cast(Of Object).
                Where(Function(n) CType(n, XmlNode).Name.Equals("ParametroSaidaComplete", StringComparison.InvariantCultureIgnoreCase)).
                Select(Function(n) n).FirstOrDefault

            ' For an XmlNode, HasValue tests ToString, which gives the type name, so this check
            ' only confirms that the node exists.
            If HasValue(nodeProcedure) AndAlso HasValue(nodeParametroSaida) Then
                ' Caso seja Autofill de DS atual, incluído no Valuescollection um item com o DS referente, e os campos Source e Target
                Dim itemDS As String = dataSourceConfigs.Where(Function(d) d.Title.Trim.ToLower.Equals(CType(nodeProcedure, XmlNode).InnerText.Trim.ToLower)).Select(Function(d) d.Identifier).FirstOrDefault

                If Not String.IsNullOrWhiteSpace(itemDS) Then

                    propertyName = "AutoComplete"
                    Dim itemProv As String = $"%%|{itemDS}|{CType(nodeParametroSaida, XmlNode).InnerText.Trim}%%"

                    newControl.SetPropertyValue(propertyName, itemProv)
                End If
            End If

            nodeProcedure = propertyNode.ChildNodes.Cast(Of Object).
                Where(Function(n) CType(n, XmlNode).Name.Equals("NomeProcedureSel", StringComparison.InvariantCultureIgnoreCase)).
                Select(Function(n) n).FirstOrDefault

            nodeParametroSaida = propertyNode.ChildNodes.Cast(Of Object).
                Where(Function(n) CType(n, XmlNode).Name.Equals("ParametroSaidaSel", StringComparison.InvariantCultureIgnoreCase)).
                Select(Function(n) n).FirstOrDefault

            If HasValue(nodeProcedure) AndAlso HasValue(nodeParametroSaida) Then
                ' Caso seja um valor padrão definido por DS do Juridico, buscar o valor de DefaultValue
                Dim itemDS As String = dataSourceConfigs.Where(Function(d) d.Title.Trim.ToLower.Equals(CType(nodeProcedure, XmlNode).InnerText.Trim.ToLower)).Select(Function(d) d.Identifier).FirstOrDefault

                ' Não verificar se o nome do DataSource já existe, pois pode ser uma referencia de um campo do Form atual
                If Not String.IsNullOrWhiteSpace(itemDS) Then
                    ' This overwrites any DefaultValue already set. For converted combos the
                    ' caller then moves the token into the item sources.
                    propertyName = "DefaultValue"
                    Dim itemProv As String = $"%%|{itemDS}|{CType(nodeParametroSaida, XmlNode).InnerText.Trim}%%"

                    newControl.SetPropertyValue(propertyName, itemProv)
                End If

            End If

            ' Incluir o DS como Item do ValueCollection
            nodeProcedure = propertyNode.ChildNodes.Cast(Of Object).
                Where(Function(n) CType(n, XmlNode).Name.Equals("NomeProcedure", StringComparison.InvariantCultureIgnoreCase)).
                Select(Function(n) n).FirstOrDefault

            If HasValue(nodeProcedure) Then
                ' Aqui existe Procedure para ser executada no Campo (pode ter DS ou Não)
                Dim nodeItemsTextDistinct As Object = propertyNode.ChildNodes.Cast(Of Object).
                        Where(Function(n) CType(n, XmlNode).Name.Equals("ItemsTextDistinct", StringComparison.InvariantCultureIgnoreCase)).
                        Select(Function(n) n).FirstOrDefault

                ' CBool throws on text that is not boolean. The caller's Catch logs it, and the
                ' remaining settings from this node are not applied.
                If nodeItemsTextDistinct IsNot Nothing Then newControl.SetPropertyValue("FilterDistinctText", CBool(CType(nodeItemsTextDistinct, XmlNode).InnerText))
                Dim nodeItemsValueDistinct As Object = propertyNode.ChildNodes.Cast(Of Object).
                        Where(Function(n) CType(n, XmlNode).Name.Equals("ItemsValueDistinct", StringComparison.InvariantCultureIgnoreCase)).
                        Select(Function(n) n).FirstOrDefault
                If nodeItemsValueDistinct IsNot Nothing Then newControl.SetPropertyValue("FilterDistinctValue", CBool(CType(nodeItemsValueDistinct, XmlNode).InnerText))

                Dim nodeParSaidaText As Object = propertyNode.ChildNodes.Cast(Of Object).
                    Where(Function(n) CType(n, XmlNode).Name.Equals("ParametroSaidaText", StringComparison.InvariantCultureIgnoreCase)).
                Select(Function(n) n).FirstOrDefault
                Dim nodeParSaidaValue As Object = propertyNode.ChildNodes.Cast(Of Object).
                    Where(Function(n) CType(n, XmlNode).Name.Equals("ParametroSaidaValue", StringComparison.InvariantCultureIgnoreCase)).
                Select(Function(n) n).FirstOrDefault

                ' Caso Haja Datasource, não executar, pois já foi incluirdo como AutoComplete
                Dim itemDS As String = dataSourceConfigs.Where(Function(d) d.Title.Trim.ToLower.Equals(CType(nodeProcedure, XmlNode).InnerText.Trim.ToLower)).Select(Function(d) d.Identifier).FirstOrDefault
                ' Both output fields and a matching data source are required. Without a title
                ' match, no item sources are set.
                If HasValue(nodeParSaidaText) AndAlso HasValue(nodeParSaidaValue) AndAlso HasValue(itemDS) Then
                    propertyName = "ItemTextDataSource"
                    Dim itemProv As String = $"%%|{itemDS}|{CType(nodeParSaidaText, XmlNode).InnerText.Trim}%%"

                    newControl.SetPropertyValue(propertyName, itemProv)

                    propertyName = "ItemValueDataSource"
                    itemProv = $"%%|{itemDS}|{CType(nodeParSaidaValue, XmlNode).InnerText.Trim}%%"

                    newControl.SetPropertyValue(propertyName, itemProv)
                End If
            End If

        End Sub
        ''' <summary>
        ''' Builds the option list from item children. Text comes from the inner text and value from
        ''' the Value or value attribute; when one is blank it takes the other, and both are
        ''' trimmed. Items blank on both sides are dropped.
        ''' </summary>
        Private Shared Sub ProcessItems(ByRef newControl As ControlConfig, propertyNode As XmlNode)
            Dim propertyName As String = propertyNode.Name
            Dim propertyValue As String = propertyNode.InnerXml


            '<Opcoes><item value="True">Verdadeiro</ item>< item value="False">Falso</item></Opcoes>

            ' Aqui é necessari varrer o conteúdo para incluir os itens no ValueCollectionItem

            Dim lsItem As New List(Of ControlConfig.CollectionItem)
            Dim idx As Integer = 1

            For Each itemNode As XmlNode In propertyNode.ChildNodes
                'key= e value=
                Dim vItem As New ControlConfig.CollectionItem
                vItem.ItemText = itemNode.InnerText
                ' Attribute names are case-sensitive, so "Value" is read first and "value" after
                ' it. An item with neither throws, and the caller logs the error and drops the
                ' whole Items property.
                vItem.ItemValue = If(itemNode.Attributes("Value"), itemNode.Attributes("value")).Value
                vItem.DependencyType = ControlConfig.DepType.None

                If Not (String.IsNullOrWhiteSpace(vItem.ItemText) AndAlso
                    String.IsNullOrWhiteSpace(vItem.ItemValue)) Then

                    If String.IsNullOrWhiteSpace(vItem.ItemText) Then
                        vItem.ItemText = vItem.ItemValue
                    ElseIf String.IsNullOrWhiteSpace(vItem.ItemValue) Then
                        vItem.ItemValue = vItem.ItemText
                    End If
                    vItem.ItemText = vItem.ItemText.Trim
                    vItem.ItemValue = vItem.ItemValue.Trim

                    If itemNode.Attributes("DependencyText") IsNot Nothing Then vItem.DependentItem = itemNode.Attributes("DependencyText").Value
                    If itemNode.Attributes("DependencyCheck") IsNot Nothing Then
                        ' DependencyCheck True gives Checked and False gives Unchecked. Without
                        ' the attribute, the type stays None.
                        If CBool(itemNode.Attributes("DependencyCheck").Value) Then
                            vItem.DependencyType = ControlConfig.DepType.Checked
                        Else
                            vItem.DependencyType = ControlConfig.DepType.Unchecked
                        End If
                    End If

                    ' An item equal to one already added is skipped and does not use up an order
                    ' number, so orders count 1, 2, 3 over kept items only.
                    If Not lsItem.Contains(vItem) Then
                        vItem.Order = idx
                        idx += 1
                        lsItem.Add(vItem)
                    End If
                End If
            Next

            ' The whole collection is replaced, so a later Items node would overwrite an earlier
            ' one.
            newControl.Collection = lsItem
        End Sub

        ''' <summary>
        ''' Decodes the Base64 UTF-8 JSON field map into grid columns, numbered from 1 in
        ''' enumeration order. For example, {"Arquivo":"Arquivo","Dt":"Data"} gives Arquivo at 1 and
        ''' Dt titled Data at 2.
        ''' </summary>
        Private Shared Sub ProcessFields(ByRef newControl As ControlConfig, propertyNode As XmlNode)
            Dim propertyName As String = propertyNode.Name
            Dim propertyValue As String = propertyNode.InnerXml

            ' Recuperando dados para migração
            Dim _columns As Dictionary(Of String, String) = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(
                            Encoding.UTF8.GetString(Convert.FromBase64String(propertyValue)))

            Dim Columns As New List(Of ControlConfig.GridColumn)
            Dim Count = 1
            For Each _field As String In _columns.Keys
                Columns.Add(New ControlConfig.GridColumn With {
                    .FieldName = _field,
                    .FieldTitle = _columns(_field),
                    .Order = Count
                })

                Count += 1
            Next

            newControl.GridColumns = Columns

        End Sub

        ''' <summary>
        ''' Reads the attributes of each Column element written during import. Missing ones fall
        ''' back to defaults: order 1, sort 0, and count and sum False. Tooltip takes the inner
        ''' text, which is empty for the generated columns.
        ''' </summary>
        Private Shared Sub ProcessColumns(ByRef newControl As ControlConfig, propertyNode As XmlNode)
            Dim propertyName As String = propertyNode.Name
            Dim propertyValue As String = propertyNode.InnerXml

            Dim currentColumns As New List(Of ControlConfig.GridColumn)
            ' Aqui é necessari varrer o conteúdo para incluir os itens no ValueCollectionItem
            For Each itemNode As XmlNode In propertyNode.ChildNodes

                currentColumns.Add(New ControlConfig.GridColumn With {
                    .AddCounter = GetAttribute(Of Boolean)(itemNode, "count", False),
                    .AddSum = GetAttribute(Of Boolean)(itemNode, "sum", False),
                    .FieldName = GetAttribute(Of String)(itemNode, "campo", String.Empty),
                    .FieldTitle = GetAttribute(Of String)(itemNode, "value", String.Empty),
                    .Tooltip = itemNode.InnerText,
                    .Order = GetAttribute(Of Integer)(itemNode, "order", 1),
                    .SortOrder = GetAttribute(Of Integer)(itemNode, "sort", 0)
                    })

            Next

            newControl.GridColumns = currentColumns

        End Sub

        ''' <summary>
        ''' Converts the attribute text using the invariant culture. Nullable(Of X) is converted to
        ''' X, since ChangeType cannot target Nullable. For example, count="False" read as Boolean
        ''' gives False. Text that cannot be converted throws to the caller.
        ''' </summary>
        Private Shared Function GetAttribute(Of T)(itemNode As XmlNode, attName As String, defaultValue As T) As T

            If itemNode.Attributes(attName) Is Nothing Then
                Return defaultValue
            End If

            Dim attributeType As Type = GetType(T)

            If (attributeType.IsGenericType AndAlso attributeType.GetGenericTypeDefinition() = GetType(Nullable(Of ))) Then
                attributeType = [Nullable].GetUnderlyingType(attributeType)
            End If

            Return CType(Convert.ChangeType(itemNode.Attributes(attName).Value, attributeType, System.Globalization.CultureInfo.InvariantCulture), T)
        End Function
        ''' <summary>
        ''' Processa as configurações de visibilidade do campo conforme possivel configuração executada por procedure
        ''' e/ou Datasource
        ''' </summary>
        ''' <param name="newControl"></param>
        ''' <param name="propertyNode"></param>
        Private Shared Sub UpdateAccess(ByRef newControl As ControlConfig, propertyNode As XmlNode, dataSourceConfigs As IEnumerable(Of DataSourceConfig))

            ' Each access kind reads its own DSName_/DSField_ pair, and only resolved pairs are
            ' set. A later plain Acessa, Edita or Exclui node skips a key that already has a
            ' value.
            Dim value As String = GetDependentValue(propertyNode, dataSourceConfigs, "Acessa")
            If Not String.IsNullOrWhiteSpace(value) Then newControl.SetPropertyValue("AC_VIEW", value)

            value = GetDependentValue(propertyNode, dataSourceConfigs, "Edita")
            If Not String.IsNullOrWhiteSpace(value) Then newControl.SetPropertyValue("AC_EDIT", value)

            value = GetDependentValue(propertyNode, dataSourceConfigs, "Exclui")
            If Not String.IsNullOrWhiteSpace(value) Then newControl.SetPropertyValue("AC_DELETE", value)

        End Sub
        ''' <summary>
        ''' ExpressaoRegular sets regex validation. Range needs start;end, with each part mapped by
        ''' GetDateValue; for example, 0;30 gives the current date and #ADDDAYS(30)#.
        ''' ValidacaoCustomizada stores its value upper-cased as ValidationType. A Range without ';'
        ''' sets nothing.
        ''' </summary>
        Private Shared Sub ProcessTextValidation(ByRef newControl As ControlConfig, propertyNode As XmlNode)
            Dim propertyName As String = propertyNode.Name
            Dim propertyValue As String = propertyNode.InnerXml

            Select Case propertyName.ToLower.Trim
                Case "expressaoregular"
                    newControl.SetPropertyValue("ValidationType", "REGEXEXPRESSION")
                    newControl.SetPropertyValue("RegexValidation", propertyValue)

                Case "range"
                    ' no range pode ser informado valores para datas, que podem conter #ADDDIS(n), Numero Fixo, Ou Null para considerar Atual
                    If propertyValue.Contains(";") Then
                        newControl.SetPropertyValue("DateStart", GetDateValue(propertyValue.Split(";"c)(0)))
                        newControl.SetPropertyValue("DateEnd", GetDateValue(propertyValue.Split(";"c)(1)))
                    End If
                Case "validacaocustomizada"
                    ' Pode receber um dos 4 tipos padrões de validação ou RANGE
                    'expressaoregular = rexpr
                    'funcaocustomizada = FUNCTION
                    'procedureregra = PROCEDURERULE
                    'pessoacuit = CUIT
                    'datainvalida = INVALIDDATE
                    'datamaiorque = GREATERTHAN
                    'datamenorque = LESSTHAN
                    newControl.SetPropertyValue("ValidationType", propertyValue.ToUpper)
            End Select

        End Sub

        ''' <summary>
        ''' Text that is not numeric, such as an empty part or an existing expression, is returned
        ''' unchanged. Numbers are converted with CInt, so 2.5 becomes 2 and -5 gives #ADDDAYS(-5)#.
        ''' </summary>
        Private Shared Function GetDateValue(ByVal baseValue As String) As String
            If IsNumeric(baseValue) Then
                If CInt(baseValue) = 0 Then
                    baseValue = "%%Date.CurrentDate%%"
                Else
                    baseValue = $"#ADDDAYS({CInt(baseValue)})#"
                End If
            End If

            Return baseValue
        End Function

        ''' <summary>
        ''' Treats Nothing, a blank ToString, or a ToString that throws as having no value. Strings
        ''' and nodes go through the same test.
        ''' </summary>
        Private Shared Function HasValue(ByVal value As Object) As Boolean
            Try
                Return (value IsNot Nothing) AndAlso Not String.IsNullOrWhiteSpace(value.ToString)
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Looks for DSName_&lt;accType&gt; and DSField_&lt;accType&gt;, for example DSName_Edita.
        ''' Returns %%|id|field%% only when the name matches a loaded data-source title; otherwise
        ''' it returns Nothing.
        ''' </summary>
        Private Shared Function GetDependentValue(ByVal propertyNode As XmlNode, dataSourceConfigs As IEnumerable(Of DataSourceConfig), accType As String) As String

            Dim nodeDataSource As Object = propertyNode.ChildNodes.Cast(Of Object).
                Where(Function(n) CType(n, XmlNode).Name.Equals($"DSName_{accType}", StringComparison.InvariantCultureIgnoreCase)).
                Select(Function(n) n).FirstOrDefault

            Dim nodeDSField As Object = propertyNode.ChildNodes.Cast(Of Object).
                Where(Function(n) CType(n, XmlNode).Name.Equals($"DSField_{accType}", StringComparison.InvariantCultureIgnoreCase)).
                Select(Function(n) n).FirstOrDefault

            If nodeDataSource IsNot Nothing AndAlso nodeDSField IsNot Nothing Then
                Dim itemDS As String = dataSourceConfigs.Where(Function(d) d.Title.Trim.ToLower.Equals(CType(nodeDataSource, XmlNode).InnerText.Trim.ToLower)).Select(Function(d) d.Identifier).FirstOrDefault
                If Not String.IsNullOrWhiteSpace(itemDS) Then Return $"%%|{itemDS}|{CType(nodeDSField, XmlNode).InnerText.Trim}%%"

            End If
            Return Nothing
        End Function
#End Region


        ''' <summary>
        ''' Parses a DATASOURCES string, and for each node lets the provider named by its TYPE load
        ''' the config, with FormId set first. A source that fails is logged and skipped. The result
        ''' is Nothing when the root has no children.
        ''' </summary>
        Private Shared Function ImportDataSourcesConfiguration(oldDSXML As String, formId As Integer) As IEnumerable(Of DataSourceConfig)

            Dim XMLdoc = New XmlDocument
            XMLdoc.LoadXml("<?xml version=""1.0"" encoding=""ISO-8859-1""?>" & oldDSXML)
            If XMLdoc.Item("DATASOURCES").HasChildNodes Then
                Dim result As New List(Of DataSourceConfig)
                For Each xml As XmlNode In XMLdoc.Item("DATASOURCES").ChildNodes
                    Dim provider As String = "N/A"
                    Try
                        provider = xml.Attributes("TYPE").Value
                        Dim Ds As Providers.DataSourceProvider = Management.FormsDataSources.GetProvider(provider)
                        Ds.FormId = formId
                        Dim FieldDsConfig As DataSourceConfig = Ds.LoadConfigFromFile(xml)

                        If FieldDsConfig IsNot Nothing Then
                            ' When an equal config is already present, the identifier is given _1,
                            ' _2 and so on until it no longer matches, stopping after _49. A
                            ' config that is still equal after that is dropped.
                            If result.Contains(FieldDsConfig) Then
                                Dim cont As Integer = 1
                                Dim baseId As String = FieldDsConfig.Identifier
                                Do While result.Contains(FieldDsConfig) AndAlso cont < 50
                                    FieldDsConfig.Identifier = $"{baseId}_{cont}"
                                    cont += 1
                                Loop
                            End If

                            If Not result.Contains(FieldDsConfig) Then result.Add(FieldDsConfig)
                        End If

                    Catch ex As Exception
                        Monitoring.Events.Raise(Monitoring.EventTypes.Error, "SelbeRa.Engine.Compatibility.XMLFiles.ReadOldDatasourceConfig", $"Identifier:{provider}{vbNewLine}{ex.ToString}", Monitoring.EventCodes.Compatibility, Nothing)
                    End Try
                Next
                Return result

            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Only when KeepCompatibleConfigurations is False does it back up and then delete; True is
        ''' passed as the default. It deletes the three files, then every top-level file in the form
        ''' folder with an alvitix, vb, xml, ascx or sql extension.
        ''' </summary>
        Private Shared Sub DeleteConfigFiles(formConfig As FormularioConfig)

            If Not Library.Settings.GetSetting(Of Boolean)("Lorvavex.Forms.KeepCompatibleConfigurations", True) Then
                'Antes da exclusão, fazer registro de backup
                ExportBackup(formConfig)


                DeleteFile(formConfig, Ferramentas.Diretorios.TipoArquivo.CONFIG)
                DeleteFile(formConfig, Ferramentas.Diretorios.TipoArquivo.LAYOUT)
                DeleteFile(formConfig, Ferramentas.Diretorios.TipoArquivo.DATA)


                'Deletar os outros arquivos de configuração, para evitar nova migração e conflito com o Lorvavex
                'Arquivos: .alvitix, .sql, .xml, .vb, .ascx
                Dim FilesList = Directory.GetFiles(FormManagement.GetFormPath(formConfig.Id, False),
                                       "*.*", SearchOption.TopDirectoryOnly).Where(
                                                        Function(f) IsFormFile(f)).
                                                        Select(Function(f) f)
                For Each formFile In FilesList
                    File.Delete(formFile)
                Next

            End If
        End Sub

        ''' <summary>
        ''' Takes the text after the last dot, lower-cased; for example, Form.ASCX gives ascx. A dot
        ''' in a folder name with none in the file name gives a tail containing a separator, which
        ''' never matches.
        ''' </summary>
        Private Shared Function IsFormFile(fileName As String) As Boolean

            If String.IsNullOrWhiteSpace(fileName) OrElse (Not fileName.Contains(".")) Then Return False

            fileName = fileName.ToLower.Substring(fileName.LastIndexOf(".") + 1)

            Return (New List(Of String) From {"alvitix", "vb", "xml", "ascx", "sql"}).Contains(fileName)

        End Function

        ''' <summary>
        ''' A missing file is ignored.
        ''' </summary>
        Private Shared Sub DeleteFile(formConfig As FormularioConfig, fileType As Ferramentas.Diretorios.TipoArquivo)
            Dim path As String = Diretorios.GetPathName(formConfig.AreaId, formConfig.Id, fileType)
            If File.Exists(path) Then File.Delete(path)
        End Sub

        ''' <summary>
        ''' Zips whichever of the three files exist into a password-protected .fex archive in a
        ''' !BACKUP subfolder of the form folder. The name carries the form id padded to three
        ''' digits and a timestamp; id 7 gives MIGRATION_007.&lt;timestamp&gt;.fex.
        ''' </summary>
        Public Shared Sub ExportBackup(formConfig As FormularioConfig)
            Try
                Dim backupName As String = $"MIGRATION_{formConfig.Id.ToString("000")}.{Now.ToString("yyMMddhhmm")}.fex"
                Dim backupPath As String = $"{FormManagement.GetFormPath(formConfig.Id, False)}!BACKUP\"
                Dim backupFile As String = Path.Combine(backupPath, backupName)
                Folders.Create(backupPath, Nothing)

                Using zipFile As New ZipFile(backupFile)
                    zipFile.Password = "<BACKUP_PACKAGE_PASSWORD>"
                    Dim fileName As String

                    fileName = Diretorios.GetPathName(formConfig.AreaId, formConfig.Id, Management.Ferramentas.Diretorios.TipoArquivo.CONFIG)
                    ' An empty archive directory puts each file at the root of the zip.
                    If IO.File.Exists(fileName) Then zipFile.AddFile(fileName, "")

                    fileName = Diretorios.GetPathName(formConfig.AreaId, formConfig.Id, Management.Ferramentas.Diretorios.TipoArquivo.LAYOUT)
                    If IO.File.Exists(fileName) Then zipFile.AddFile(fileName, "")

                    fileName = Diretorios.GetPathName(formConfig.AreaId, formConfig.Id, Management.Ferramentas.Diretorios.TipoArquivo.DATA)
                    If IO.File.Exists(fileName) Then zipFile.AddFile(fileName, "")

                    zipFile.Save()
                End Using

            Catch ex As Exception
                ' A failure here is logged and rethrown, so DeleteConfigFiles deletes no
                ' files.
                Monitoring.Events.Raise(Monitoring.EventTypes.Critical, "XMLFiles.ExportBackup()", ex.ToString, Monitoring.EventCodes.Compatibility, Nothing)
                Throw
            End Try

        End Sub
        ''' <summary>
        ''' The three files are deleted first and then written again. Each exporter logs its own
        ''' failure, so a failed or empty export leaves its file absent.
        ''' </summary>
        Public Shared Sub ExportXMLFiles(ByRef formConfig As FormularioConfig)
            ' delete current files
            DeleteFile(formConfig, Ferramentas.Diretorios.TipoArquivo.CONFIG)
            DeleteFile(formConfig, Ferramentas.Diretorios.TipoArquivo.LAYOUT)
            DeleteFile(formConfig, Ferramentas.Diretorios.TipoArquivo.DATA)

            ' export xml files
            ExportLayoutFile(formConfig)
            ExportConfigurationFile(formConfig)
            ExportDataSourcesConfigurationFile(formConfig)
        End Sub

        ''' <summary>
        ''' Writes the layout as EncodeName text inside a CDATA section in PAGE0001, the reverse of
        ''' the DecodeName applied on import. Only one page is written.
        ''' </summary>
        Private Shared Sub ExportLayoutFile(ByVal formConfig As FormularioConfig)
            Try
                Dim sbLayout As New StringBuilder
                sbLayout.AppendLine("<PAGES>")
                sbLayout.Append("     <PAGE0001><![CDATA[")
                'ao salvar um formulario no forms, o editor troca <br /> por <br/> e isso quebra o processo de migração
                sbLayout.Append(XmlConvert.EncodeName(formConfig.FormLayout.Replace("<br xmlns=""http://www.w3.org/1999/xhtml"" />", "<br />")))
                sbLayout.Append("]]></PAGE0001>")
                sbLayout.AppendLine("</PAGES>")

                ' Writes to the CONFIG-type path, which is the file the import reads as PAGES.
                Files.WriteFile(Diretorios.GetPathName(formConfig.AreaId, formConfig.Id, Ferramentas.Diretorios.TipoArquivo.CONFIG),
                    sbLayout.ToString, Nothing, Nothing)
            Catch e As Exception
                Monitoring.Events.Raise(Monitoring.EventTypes.Error, "SelbeRa.Engine.Compatibility.XMLFiles.ExportLayoutFile", e.ToString, Monitoring.EventCodes.Compatibility, Nothing)
            End Try
        End Sub

        Private Shared Sub ExportConfigurationFile(ByVal formConfig As FormularioConfig)
            Try
                Dim JSONFields = Configuration.ConfigurationManager.GetFieldsConfiguration(formConfig, False)
                ' With no fields, the LAYOUT file that ExportXMLFiles deleted is not recreated.
                If JSONFields Is Nothing OrElse Not JSONFields.Any Then Exit Sub

                Dim _builder As New StringBuilder
                _builder.AppendLine()

                Dim document As New XDocument(
                    New XDeclaration("1.0", "iso-8859-1", Nothing))
                Dim xfields As New XElement("FORMFIELDS")
                Dim xobjetos As New XElement("Objetos")

                For Each field In JSONFields
                    ' Each identifier becomes an element name, and each property a child holding
                    ' its ToString text, with Nothing stored as empty. A name that is not a valid
                    ' XML name throws; the error is logged and this export ends.
                    Dim xNode = New XElement(field.Identifier)
                    For Each prop As String In field.PropertyNames
                        Dim propValue As Object = field.GetPropertyValue(prop)
                        If propValue Is Nothing Then propValue = String.Empty
                        xNode.Add(New XElement(prop, propValue.ToString))
                    Next
                    xobjetos.Add(xNode)
                Next

                xfields.Add(xobjetos)

                document.Add(xfields)

                ' XDocument.ToString leaves out the declaration, so the declaration is placed in
                ' front of it.
                Files.WriteFile(Diretorios.GetPathName(formConfig.AreaId, formConfig.Id, Ferramentas.Diretorios.TipoArquivo.LAYOUT),
                    String.Concat(document.Declaration.ToString, document.ToString), Nothing, Nothing)

            Catch e As Exception
                Monitoring.Events.Raise(Monitoring.EventTypes.Error, "SelbeRa.Engine.Compatibility.XMLFiles.ExportConfigurationFile", e.ToString, Monitoring.EventCodes.Compatibility, Nothing)
            End Try
        End Sub
        Private Shared Sub ExportDataSourcesConfigurationFile(ByVal formConfig As FormularioConfig)
            Try
                Dim datasources = Configuration.ConfigurationManager.GetDataSourcesConfig(formConfig)
                If datasources Is Nothing OrElse Not datasources.Any Then Exit Sub

                Dim document As New XDocument
                Dim xDataSources As New XElement("DATASOURCES")

                For Each ds In datasources
                    ' Each provider builds its own DATASOURCE element, and a provider that returns
                    ' Nothing is left out.
                    Dim xNode As XElement = Lorvavex.Forms.Management.FormsDataSources.GetProvider(ds.Provider).ExportFileConfig(ds, formConfig)
                    If xNode IsNot Nothing Then xDataSources.Add(xNode)
                Next
                document.Add(xDataSources)

                Files.WriteFile(Diretorios.GetPathName(formConfig.AreaId, formConfig.Id, Ferramentas.Diretorios.TipoArquivo.DATA),
                    document.ToString, Nothing, Nothing)

            Catch e As Exception
                Monitoring.Events.Raise(Monitoring.EventTypes.Error, "SelbeRa.Engine.Compatibility.XMLFiles.ExportDataSourcesConfigurationFile", e.ToString, Monitoring.EventCodes.Compatibility, Nothing)
            End Try
        End Sub

#End Region

    End Class
End Namespace
