' Generates and runs the database scripts for a configured form: one table script plus save,
' delete, get, list and get-by-parent procedure scripts. Each is built by filling %%placeholder%%
' markers in XML templates taken from a folder chosen by database provider. MontaScript drives the
' whole path. It loads the form's XMLConfig.xml into the shared objXml and strips its Chave
' entries. It then builds the table script, which through MontaCampos and PegaCampos fills the
' shared objCampos array that the procedure builders read, runs the six scripts in order and stops
' at the first one that reports a message. On success it writes the combined SQL to Script.sql
' beside the XML and stores fresh Chave entries for the key and user columns back in the XML.
Imports DrataVia.ConnectionString
Imports DrataVia.Monitoring
Imports DrataVia.Providers
Imports DrataVia.SelbeRa.Management
Imports DrataVia.SelbeRa.Management.Constants
Imports DrataVia.SelbeRa.Structs
Imports System.Text
Imports System.Xml
Imports DrataVia.Library

''' <summary>
''' Each instance keeps its working state in fields (the loaded XML, the parsed field array and the
''' four fixed column names), and MontaScript sets all of it up before any private builder runs.
''' </summary>
Public Class Scripts
    ''' <summary>
    ''' Read once in the constructor; MontaCampos, MontaProcedureAdd and MontaProcedureList branch
    ''' on it, while GetXMLTemplateScriptPath opens its own connection to choose the template
    ''' folder.
    ''' </summary>
    Dim provType As ConnectionStringProvider.ProviderTypes
    ''' <summary>
    ''' Parsed field definitions from the XML's first Objetos element, set by MontaCampos through
    ''' PegaCampos while the table script is built and then read by every procedure builder, so the
    ''' table script must be built first.
    ''' </summary>
    Dim objCampos As ConfCampos()

    ''' <summary>
    ''' A missing setting leaves Nothing in these four fields, which MontaScript replaces with a
    ''' default column name before any script is built.
    ''' </summary>
    Dim CampoChave As String = Library.Settings.GetSetting(Of String)("CampoChave", Nothing)
    Dim CampoUsuario As String = Library.Settings.GetSetting(Of String)("CampoUsuario", Nothing)
    Dim CampoGUID As String = Library.Settings.GetSetting(Of String)("CampoGUID", Nothing)
    Dim CampoParentGUID As String = Library.Settings.GetSetting(Of String)("CampoParentGUID", Nothing)
    ''' <summary>
    ''' Working copy of XMLConfig.xml: MontaScript loads it, PegaCampos reads it, ApagarChaves and
    ''' InserirPK_XML edit it, and MontaScript saves it only after every script has run without a
    ''' message.
    ''' </summary>
    Dim objXml As XmlDocument = New XmlDocument

    Sub New()
        ' The provider of this connection decides which SQL dialect the builders emit.
        Dim cn As Connection = New Connection(Constantes.GetConnectionAlias)
        Me.provType = cn.ProviderType
    End Sub

    ''' <summary>
    ''' Returns an empty string on success or the first non-blank text returned by ExecutaScript.
    ''' FilePath is joined straight to the file name, so it needs its trailing separator: a folder
    ''' path ending in a backslash gives that folder's XMLConfig.xml.
    ''' </summary>
    Public Function MontaScript(ByVal intFormID As Integer, ByVal FilePath As String) As String
        Dim confForm As confFormulario = New DLFormulario().GetInfo_FormID(intFormID, DataTools.CurrentUserId)
        Dim strXMLCampos As String = FilePath & "XMLConfig.xml"
        Dim objScripts As New Scripts

        'Caso os Campos obrigatórios não existam, são criados automáticamente pelo sistema
        If CampoChave Is Nothing Then
            ' The defaults stay on the instance, so every builder and InserirPK_XML use the same
            ' names; an absent CampoChave setting, for example, gives a key column named
            ' CodigoAutomatico.
            CampoChave = "CodigoAutomatico"
        End If

        If CampoUsuario Is Nothing Then
            CampoUsuario = "CodigoUsuario"
        End If

        If CampoGUID Is Nothing Then
            CampoGUID = "GUID"
        End If

        If CampoParentGUID Is Nothing Then
            CampoParentGUID = "ParentGUID"
        End If
        'Fim Campos obrigatórios

        objXml.Load(strXMLCampos)
        ' Removing every Chave element before parsing means PegaCampos meets only real field
        ' entries, so its Chave skip never leaves a slot of its array unassigned.
        ApagarChaves()

        ' Index order is execution order, so the table script runs before the procedures that name
        ' its columns.
        Dim Scripts(5) As String
        ' Must stay first: building the table script is what fills objCampos, and the five calls
        ' below read objCampos as their argument only after this line has run.
        Scripts(0) = MontaTabela(confForm, strXMLCampos).Trim
        Scripts(1) = MontaProcedureAdd(confForm, objCampos).Trim
        Scripts(2) = MontaProcedureDel(confForm, objCampos).Trim
        Scripts(3) = MontaProcedureGet(confForm, objCampos).Trim
        Scripts(4) = MontaProcedureList(confForm, objCampos).Trim
        Scripts(5) = MontaProcedureGetByParent(confForm, objCampos).Trim

        Dim File As String = ""
        Dim intRes As String
        Dim dlg As DLFormulario = New DLFormulario

        ' Scripts run one at a time as they are reached. On the first non-blank result the method
        ' returns at once, so scripts already run stay applied, Script.sql is not written and the
        ' XML is not saved.
        For i = 0 To Scripts.Length - 1
            intRes = dlg.ExecutaScript(Scripts(i), DataTools.CurrentUserId)

            If intRes.Trim <> "" Then
                Return intRes
            Else
                ' Successful scripts are joined with two line breaks into the text that is later
                ' written to Script.sql.
                File &= vbCrLf & vbCrLf & Scripts(i)
            End If
        Next

        ' The file goes into the XML's own folder, and CreateText overwrites any earlier
        ' Script.sql there.
        Dim sw As System.IO.StreamWriter = System.IO.File.CreateText(System.IO.Path.GetDirectoryName(strXMLCampos) & "\Script.sql")
        sw.Write(File)
        sw.Close()

        ' Valor da CampoChave, Sincronizar as novas chaves e apaga as antigas.
        ApagarChaves()
        ' Clearing Chave entries again keeps repeated runs from piling them up. The key column is
        ' then recorded with PK True and the user column with PK False, in that order, and the
        ' document is saved only after both are added.
        InserirPK_XML(strXMLCampos, CampoChave, "True")
        InserirPK_XML(strXMLCampos, CampoUsuario, "False")
        objXml.Save(strXMLCampos)

        Return ""
    End Function

    ''' <summary>
    ''' Fills TemplateScriptTable.xml with two column lists: %%ScriptField%% built for an existing
    ''' table and %%ScriptFieldNew%% for a new one. Each MontaCampos call parses the XML into
    ''' objCampos again, so both lists come from the same field set.
    ''' </summary>
    Private Function MontaTabela(ByVal objConfForm As confFormulario, ByVal strXMLCampos As String) As String
        ' %%TableName%% is replaced a second time after the field lists are inserted, which also
        ' fills table-name markers inside the inserted text, such as those in the
        ' ScriptDropTempTable part that MontaCampos appends after its own last replacement.
        Return GetXMLScript("TemplateScriptTable.xml").Replace("%%TableName%%", objConfForm.Apelido).Replace("%%ScriptField%%", MontaCampos(objConfForm, True)).Replace("%%ScriptFieldNew%%", MontaCampos(objConfForm, False)).Replace("%%TableName%%", objConfForm.Apelido).Replace("%%CampoChave%%", CampoChave).Replace("%%CampoUsuario%%", CampoUsuario).Replace("%%CampoGUID%%", CampoGUID).Replace("%%CampoParentGUID%%", CampoParentGUID).Replace("%%ProcSave%%", objConfForm.ProcSave).Replace("%%ProcDel%%", objConfForm.ProcDel).Replace("%%ProcList%%", objConfForm.ProcList).Replace("%%ProcGet%%", objConfForm.ProcGet).Replace("%%ProcGetByParent%%", objConfForm.ProcGetByParent)
    End Function

    ''' <summary>
    ''' With ExistsTable the result is the ScriptDefaultTableExists text, then one copy of
    ''' ScriptFields per column, then the ScriptDropTempTable text. Without it, the result is one
    ''' copy of the default Script node per column, each followed by a line break. Fields named
    ''' Chave and FormChild, FormGrid, Label and DIV controls produce no column.
    ''' </summary>
    Private Function MontaCampos(ByVal objConfForm As confFormulario, ByVal ExistsTable As Boolean) As String
        Dim Script As String = ""
        Dim strType As String
        Dim ScriptField As String = ""
        Dim intCont As Integer = 0

        If ExistsTable Then
            Script = GetXMLScript("TemplateScriptField.xml", True)
        End If

        If ExistsTable Then
            ScriptField = GetXMLScript("TemplateScriptField.xml", , True)
        End If

        ' Parses the field list from objXml again and stores it on the instance for the procedure
        ' builders.
        objCampos = PegaCampos()

        For i = 0 To objCampos.Length - 1
            ' DIV is compared case-insensitively and the other control names exactly; each field
            ' is expected to carry a Tipo element, since ToUpper is called on Controle.
            If objCampos(i).Nome <> "Chave" AndAlso objCampos(i).Controle <> "FormChild" AndAlso objCampos(i).Controle <> "FormGrid" AndAlso objCampos(i).Controle <> "Label" AndAlso objCampos(i).Controle.ToUpper <> "DIV" Then
                Select Case Me.provType
                    Case ConnectionStringProvider.ProviderTypes.MSSqlServer, ConnectionStringProvider.ProviderTypes.AzureMSSQLServer
                        ' SQL Server: INT, DateTime and Decimal take no length but may carry
                        ' TipoConfig, so Decimal with " (16,2)" gives "Decimal (16,2)". Text stays
                        ' bare. Any other type gets its length, switching to MAX above 4000:
                        ' nvarchar 200 gives nvarchar(200) and nvarchar 5000 gives nvarchar(MAX).
                        If objCampos(i).Tipo = "INT" Or objCampos(i).Tipo = "DateTime" Or objCampos(i).Tipo = "Decimal" Then
                            strType = objCampos(i).Tipo

                            If Not String.IsNullOrWhiteSpace(objCampos(i).TipoConfig) Then
                                strType &= objCampos(i).TipoConfig
                            End If
                        Else
                            If objCampos(i).Tipo = "text" Then
                                strType = objCampos(i).Tipo
                            Else
                                If objCampos(i).Tamanho > 4000 Then
                                    strType = objCampos(i).Tipo & "(MAX)"
                                Else
                                    strType = objCampos(i).Tipo & "(" & objCampos(i).Tamanho & ")"
                                End If
                            End If
                        End If
                    Case ConnectionStringProvider.ProviderTypes.OracleDataAccess, ConnectionStringProvider.ProviderTypes.ManagedDataAccessOracle
                        ' Oracle follows the same split, but takes type names from
                        ' FormTypeToOracleType and has no MAX rule; varchar 50 gives varchar2(50)
                        ' and Decimal gives "number (16,2)".
                        If (objCampos(i).Tipo = "INT") Or (objCampos(i).Tipo = "DateTime") Or objCampos(i).Tipo = "Decimal" Then
                            strType = FormTypeToOracleType(objCampos(i).Tipo)

                            If Not String.IsNullOrWhiteSpace(objCampos(i).TipoConfig) Then
                                strType &= objCampos(i).TipoConfig
                            End If
                        Else
                            If objCampos(i).Tipo = "text" Then
                                strType = FormTypeToOracleType(objCampos(i).Tipo)
                            Else
                                strType = FormTypeToOracleType(objCampos(i).Tipo) & "(" & objCampos(i).Tamanho & ")"
                            End If
                        End If
                    Case Else
                        ' Providers other than SQL Server and Oracle stop the table script with an
                        ' exception, and MontaScript does not catch it.
                        Throw New Exception("Provider not implemented")
                End Select

                If ExistsTable Then
                    Script &= ScriptField
                Else
                    Script &= GetXMLScript("TemplateScriptField.xml") & vbCrLf
                End If

                ' The placeholders are replaced on the whole accumulated text right after each
                ' append, so each new template copy takes the current field's name and type before
                ' the next copy is added. Doing these replacements after the loop instead would
                ' give every column the last field's values.
                Script = Script.Replace("%%TableName%%", objConfForm.Apelido)
                Script = Script.Replace("%%FieldName%%", objCampos(i).Nome)
                Script = Script.Replace("%%FieldType%%", strType)
                intCont += 1
            End If
        Next

        ' Fills table-name markers in the leading ScriptDefaultTableExists text when no field
        ' qualified and the in-loop replacement never ran.
        Script = Script.Replace("%%TableName%%", objConfForm.Apelido)

        If ExistsTable Then
            ' Appended after the final replacement, so its markers are left for MontaTabela's
            ' later %%TableName%% pass.
            Script &= GetXMLScript("TemplateScriptField.xml", , , True)
        End If

        Return Script
    End Function

    ''' <summary>
    ''' Builds one ConfCampos per child of the first Objetos element found anywhere under the root,
    ''' with index j matching child j in document order. Returns Nothing when the root has no
    ''' children or holds no Objetos element.
    ''' </summary>
    Private Function PegaCampos() As ConfCampos()
        Dim root As XmlElement = objXml.DocumentElement
        Dim childs As XmlNodeList

        If root.HasChildNodes Then
            childs = root.GetElementsByTagName("Objetos")

            For i As Integer = 0 To childs.Count - 1
                If childs(i).Name = "Objetos" Then
                    Dim obj As XmlElement
                    Dim campos As XmlNodeList
                    Dim retorno(CShort(childs(i).ChildNodes.Count) - 1) As ConfCampos

                    For j As Integer = 0 To childs(i).ChildNodes.Count - 1
                        obj = CType(childs(i), XmlElement)

                        If obj.ChildNodes(j).Name <> "Chave" Then
                            ' Selecting "." returns only this node, so the inner loop runs once
                            ' per field.
                            campos = obj.ChildNodes(j).SelectNodes(".")
                            retorno(j) = New ConfCampos

                            For k As Integer = 0 To campos.Count - 1
                                obj = CType(campos(k), XmlElement)

                                If obj.GetElementsByTagName("Apelido").Count > 0 Then
                                    retorno(j).Nome = obj.Item("Apelido").InnerText
                                End If

                                If obj.GetElementsByTagName("MaxLenght").Count > 0 Then
                                    retorno(j).Tamanho = CInt(obj.Item("MaxLenght").InnerText)
                                End If

                                If obj.GetElementsByTagName("Obrigatorio").Count > 0 Then
                                    retorno(j).Obrigatorio = CBool(obj.Item("Obrigatorio").InnerText)
                                End If

                                If obj.GetElementsByTagName("TipoCampo").Count > 0 Then
                                    retorno(j).Tipo = obj.Item("TipoCampo").InnerText

                                    ' Decimal precision is stored in TipoConfig with a fixed 16
                                    ' digits: Precisao 4 gives " (16,4)" and no Precisao gives "
                                    ' (16,2)". The leading space is kept in table scripts and
                                    ' trimmed in the save procedure.
                                    If retorno(j).Tipo = "Decimal" Then
                                        If obj.GetElementsByTagName("Precisao").Count > 0 Then
                                            retorno(j).TipoConfig = String.Format(" (16,{0})", obj.Item("Precisao").InnerText)
                                        Else
                                            retorno(j).TipoConfig = " (16,2)"
                                        End If
                                    End If
                                End If

                                ' Checked after TipoCampo and MaxLenght, so GerarTipoSQL sizes
                                ' from the length already read and its type and length replace the
                                ' earlier ones; a sensitive Decimal field, for example, becomes
                                ' nVarChar or text. An empty Sensivel value counts as false.
                                If Not obj.GetElementsByTagName("Sensivel") Is Nothing AndAlso Not obj.Item("Sensivel") Is Nothing AndAlso Not String.IsNullOrWhiteSpace(obj.Item("Sensivel").InnerText) AndAlso CBool(obj.Item("Sensivel").InnerText) Then
                                    Dim confTipo As (Tipo As String, Tamanho As Integer) = GerarTipoSQL(retorno(j).Tamanho)
                                    retorno(j).Tipo = confTipo.Tipo
                                    retorno(j).Tamanho = confTipo.Tamanho
                                End If

                                If obj.GetElementsByTagName("Tipo").Count > 0 Then
                                    retorno(j).Controle = obj.Item("Tipo").InnerText
                                End If
                            Next
                        End If
                    Next
                    ' Only the first Objetos element is used, because the method returns inside
                    ' the loop.
                    Return retorno
                End If
            Next
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Fills TemplateScriptSave.xml with a parameter declaration list, an insert column list, a
    ''' matching value list, an update assignment list and a where clause on the key column. The
    ''' GUID, parent GUID and user columns are seeded into the column and value lists but get no
    ''' declaration or update assignment from this code.
    ''' </summary>
    Private Function MontaProcedureAdd(ByVal objConfForm As confFormulario, ByVal confCampos As ConfCampos()) As String
        Dim retorno As String = GetXMLScript("TemplateScriptSave.xml")
        Dim Campos As String = ""
        Dim Valores As String = ""
        Dim Declares As String
        Dim Wheres As String = ""
        Dim ValoresUpdate As String = ""

        retorno = retorno.Replace("%%Date%%", DateTime.ToShortDate(Now.Date))
        retorno = retorno.Replace("%%ProcName%%", objConfForm.ProcSave)
        retorno = retorno.Replace("%%TableName%%", objConfForm.Apelido)
        retorno = retorno.Replace("%%CampoChave%%", CampoChave)
        retorno = retorno.Replace("%%CampoUsuario%%", CampoUsuario)
        retorno = retorno.Replace("%%CampoGUID%%", CampoGUID)
        retorno = retorno.Replace("%%CampoParentGUID%%", CampoParentGUID)

        ' QRYPref is joined to each column name to form its parameter name, so each value in
        ' Valores matches the column at the same position in Campos.
        Campos = CampoGUID & ", " & CampoParentGUID & "," & CampoUsuario
        Valores = QRYPref & CampoGUID & "," & QRYPref & CampoParentGUID & "," & QRYPref & CampoUsuario

        For i As Integer = 0 To confCampos.Length - 1
            If confCampos(i).Controle <> "FormChild" AndAlso confCampos(i).Controle <> "FormGrid" AndAlso confCampos(i).Controle <> "Label" AndAlso confCampos(i).Controle.ToUpper <> "DIV" Then
                ' A provider matching neither case adds nothing for the field, so the three lists
                ' keep only their seeds.
                Select Case Me.provType
                    Case ConnectionStringProvider.ProviderTypes.MSSqlServer, ConnectionStringProvider.ProviderTypes.AzureMSSQLServer
                        ' Campos starts non-empty, so this check is always true and every field,
                        ' including the first, is preceded by a comma and line break in all three
                        ' lists; Declares therefore begins with a comma.
                        If Campos <> "" Then
                            Valores &= "," & vbCrLf
                            Campos &= "," & vbCrLf
                            Declares &= "," & vbCrLf
                        End If

                        ' SQL Server declarations: string types take the field length, or MAX
                        ' above 4000. Datetime parameters default to NULL, and decimal uses the
                        ' trimmed TipoConfig or (16,2). A decimal Valor with TipoConfig " (16,4)"
                        ' is declared as the prefixed Valor followed by Decimal(16,4).
                        Select Case confCampos(i).Tipo.ToString.ToLower
                            Case "nvarchar", "char", "nchar", "varchar"
                                If confCampos(i).Tamanho > 4000 Then
                                    Declares &= "    " & QRYPref & confCampos(i).Nome & "    " & confCampos(i).Tipo & "(MAX)"
                                Else
                                    Declares &= "    " & QRYPref & confCampos(i).Nome & "    " & confCampos(i).Tipo & "(" & confCampos(i).Tamanho & ")"
                                End If
                            Case "ntext", "text"
                                Declares &= "    " & QRYPref & confCampos(i).Nome & "    " & confCampos(i).Tipo
                            Case "datetime", "smalldatetime"
                                Declares &= "    " & QRYPref & confCampos(i).Nome & "    " & confCampos(i).Tipo & " = NULL"
                            Case "decimal"
                                Declares &= "    " & QRYPref & confCampos(i).Nome & "    " & confCampos(i).Tipo

                                If Not String.IsNullOrWhiteSpace(confCampos(i).TipoConfig) Then
                                    Declares &= confCampos(i).TipoConfig.Trim
                                Else
                                    Declares &= "(16,2)"
                                End If
                            Case Else
                                Declares &= "    " & QRYPref & confCampos(i).Nome & "    " & confCampos(i).Tipo
                        End Select

                        Campos &= "    " & confCampos(i).Nome
                        Valores &= "    " & QRYPref & confCampos(i).Nome
                    Case ConnectionStringProvider.ProviderTypes.OracleDataAccess, ConnectionStringProvider.ProviderTypes.ManagedDataAccessOracle
                        If Campos <> "" Then
                            Valores &= "," & vbCrLf
                            Campos &= "," & vbCrLf
                            Declares &= "," & vbCrLf
                        End If

                        ' Oracle parameters are IN parameters with the mapped type and no length,
                        ' so a varchar field is declared as varchar2.
                        Select Case confCampos(i).Tipo.ToString.ToLower
                            Case "nvarchar", "char", "nchar", "varchar"
                                Declares &= "    " & QRYPref & confCampos(i).Nome & " IN   " & FormTypeToOracleType(confCampos(i).Tipo)
                            Case "ntext", "text"
                                Declares &= "    " & QRYPref & confCampos(i).Nome & " IN   " & FormTypeToOracleType(confCampos(i).Tipo)
                            Case "datetime", "smalldatetime"
                                Declares &= "    " & QRYPref & confCampos(i).Nome & " IN   " & FormTypeToOracleType(confCampos(i).Tipo)
                            Case "decimal"
                                Declares &= "    " & QRYPref & confCampos(i).Nome & " IN   " & FormTypeToOracleType(confCampos(i).Tipo)
                            Case Else
                                Declares &= "   " & QRYPref & confCampos(i).Nome & " IN   " & FormTypeToOracleType(confCampos(i).Tipo)
                        End Select

                        Campos &= "    " & confCampos(i).Nome
                        Valores &= "   " & QRYPref & confCampos(i).Nome
                End Select
            End If
        Next

        retorno = retorno.Replace("%%CamposDeclare%%", Declares)
        retorno = retorno.Replace("%%Campos%%", Campos)
        retorno = retorno.Replace("%%Valores%%", Valores)

        Wheres &= "    " & CampoChave & " = " & QRYPref & CampoChave

        ' Loops over objCampos while testing confCampos; MontaScript passes objCampos as
        ' confCampos, so the indexes line up. Each qualifying field becomes "Nome = prefixNome",
        ' separated by comma and line break, with no leading comma.
        For i As Integer = 0 To objCampos.Length - 1
            If objCampos(i).Controle <> "FormChild" AndAlso objCampos(i).Controle <> "FormGrid" AndAlso confCampos(i).Controle <> "Label" AndAlso confCampos(i).Controle.ToUpper <> "DIV" Then
                If ValoresUpdate <> "" Then
                    ValoresUpdate &= "," & vbCrLf
                End If

                ValoresUpdate &= "    " & objCampos(i).Nome & " = " & QRYPref & objCampos(i).Nome
            End If
        Next

        retorno = retorno.Replace("%%ValoresUpdate%%", ValoresUpdate)
        ' Updates are matched on CampoChave against its own parameter.
        retorno = retorno.Replace("%%Where%%", Wheres)
        Return retorno
    End Function

    ''' <summary>
    ''' Fills TemplateScriptDel.xml with only the date, procedure name, table name and key column.
    ''' </summary>
    Private Function MontaProcedureDel(ByVal objConfForm As confFormulario, ByVal confCampos As ConfCampos()) As String
        Return GetXMLScript("TemplateScriptDel.xml").Replace("%%Date%%", DateTime.ToShortDate(Now.Date)).Replace("%%ProcName%%", objConfForm.ProcDel).Replace("%%TableName%%", objConfForm.Apelido).Replace("%%CampoChave%%", CampoChave)
    End Function

    ''' <summary>
    ''' Builds the select list from qualifying fields, each followed by a line break and each after
    ''' the first preceded by a comma, then appends the key, user, GUID and parent GUID columns.
    ''' With fields Nome and Idade and default names, the list is Nome, Idade, CodigoAutomatico,
    ''' CodigoUsuario, GUID, ParentGUID across lines.
    ''' </summary>
    Private Function MontaProcedureGet(ByVal objConfForm As confFormulario, ByVal confCampos As ConfCampos()) As String
        Dim retorno As String = GetXMLScript("TemplateScriptGet.xml")
        Dim Campos As String = ""

        Dim ctr As Integer = 0

        For i As Integer = 0 To objCampos.Length - 1
            If confCampos(i).Controle <> "FormChild" AndAlso confCampos(i).Controle <> "FormGrid" AndAlso confCampos(i).Controle <> "Label" AndAlso confCampos(i).Controle.ToUpper <> "DIV" Then

                If ctr <> 0 Then
                    Campos &= ","
                End If

                Campos &= objCampos(i).Nome & vbCrLf
                ctr += 1
            End If
        Next

        Campos &= ", " & CampoChave & ", " & CampoUsuario & ", " & CampoGUID & ", " & CampoParentGUID

        retorno = retorno.Replace("%%Date%%", DateTime.ToShortDate(Now.Date))
        retorno = retorno.Replace("%%ProcName%%", objConfForm.ProcGet)
        retorno = retorno.Replace("%%TableName%%", objConfForm.Apelido)
        retorno = retorno.Replace("%%CampoChave%%", CampoChave)
        retorno = retorno.Replace("%%Campos%%", Campos)

        If Campos <> "" Then
            Return retorno
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Lists the four fixed columns first, then each qualifying field preceded by a comma and
    ''' followed by a line break; of the fixed names, only the parent GUID column is put into the
    ''' template's own markers.
    ''' </summary>
    Private Function MontaProcedureGetByParent(ByVal objConfForm As confFormulario, ByVal confCampos As ConfCampos()) As String
        Dim retorno As String = GetXMLScript("TemplateScriptGetByParent.xml")
        Dim Campos As String = ""

        'Organiza os Campos padrões.
        Campos &= CampoChave & ","
        Campos &= CampoUsuario & ","
        Campos &= CampoGUID & ","
        Campos &= CampoParentGUID

        For i As Integer = 0 To objCampos.Length - 1
            If confCampos(i).Controle <> "FormChild" AndAlso confCampos(i).Controle <> "FormGrid" AndAlso confCampos(i).Controle <> "Label" AndAlso confCampos(i).Controle.ToUpper <> "DIV" Then
                Campos &= "," & objCampos(i).Nome
                Campos &= vbCrLf
            End If
        Next

        retorno = retorno.Replace("%%Date%%", DateTime.ToShortDate(Now.Date))
        retorno = retorno.Replace("%%ProcName%%", objConfForm.ProcGetByParent)
        retorno = retorno.Replace("%%TableName%%", objConfForm.Apelido)
        retorno = retorno.Replace("%%CampoParentGUID%%", CampoParentGUID)
        retorno = retorno.Replace("%%Campos%%", Campos)

        If Campos <> "" Then
            Return retorno
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Date-like fields are returned as formatted text under their own column name, and other
    ''' fields as they are. Each entry ends with a comma, and the key and user columns close the
    ''' list, so no trailing comma remains.
    ''' </summary>
    Private Function MontaProcedureList(ByVal objConfForm As confFormulario, ByVal confCampos As ConfCampos()) As String
        Dim retorno As String = GetXMLScript("TemplateScriptList.xml")
        Dim Campos As String = ""
        Dim strType As String

        For i As Integer = 0 To confCampos.Length - 1
            If confCampos(i).Controle <> "FormChild" AndAlso confCampos(i).Controle <> "FormGrid" AndAlso confCampos(i).Controle <> "Label" AndAlso confCampos(i).Controle.ToUpper <> "DIV" Then
                Select Case Me.provType
                    Case ConnectionStringProvider.ProviderTypes.MSSqlServer, ConnectionStringProvider.ProviderTypes.AzureMSSQLServer
                        strType = confCampos(i).Tipo.ToString.ToLower

                        ' For a datetime field Nascimento on SQL Server, this gives
                        ' CONVERT(CHAR,Nascimento, followed by the glossary's dataformat text, a
                        ' closing parenthesis and the alias Nascimento; the glossary text goes
                        ' into the SQL unchanged.
                        If strType = "datetime" OrElse strType = "smalldatetime" OrElse strType = "timestamp" Then
                            Campos &= "    CONVERT(CHAR," & confCampos(i).Nome
                            Campos &= "," & MngGlossary.GetText("dataformat") & ")"
                            Campos &= " " & confCampos(i).Nome
                        Else
                            Campos &= "    " & confCampos(i).Nome
                        End If

                        Campos &= ","
                    Case ConnectionStringProvider.ProviderTypes.OracleDataAccess, ConnectionStringProvider.ProviderTypes.ManagedDataAccessOracle
                        strType = confCampos(i).Tipo.ToString.ToLower

                        ' Oracle does the same with TO_CHAR and the SQL function Func_FormatDate
                        ' wrapped around the glossary text.
                        If strType = "datetime" OrElse strType = "smalldatetime" OrElse strType = "timestamp" Then
                            Campos &= "    TO_CHAR(" & confCampos(i).Nome
                            Campos &= ",Func_FormatDate(" & MngGlossary.GetText("dataformat") & "))"
                            Campos &= " " & confCampos(i).Nome
                        Else
                            Campos &= "    " & confCampos(i).Nome
                        End If

                        Campos &= ","
                    Case Else
                        ' Other providers add no column for this field.
                        Continue For
                End Select
            End If
        Next

        ' If no field qualified, the list holds only the key and user columns.
        Campos &= " " & CampoChave
        Campos &= ", " & CampoUsuario
        retorno = retorno.Replace("%%Date%%", DateTime.ToShortDate(Now.Date))
        retorno = retorno.Replace("%%ProcName%%", objConfForm.ProcList)
        retorno = retorno.Replace("%%TableName%%", objConfForm.Apelido)
        retorno = retorno.Replace("%%Campos%%", Campos)

        Return retorno
    End Function

    ''' <summary>
    ''' Appends an empty Chave to each Objetos element, then fills every childless Chave in the
    ''' document with Apelido, TipoCampo INT and PK. Entries filled by an earlier call already have
    ''' children and are left alone, so two calls leave the key entry followed by the user entry.
    ''' The change stays in memory until MontaScript saves objXml.
    ''' </summary>
    Private Sub InserirPK_XML(ByVal strArquivoXML As String, ByVal Campo As String, ByVal isPK As String)
        Dim root As XmlElement = objXml.DocumentElement
        Dim childs As XmlNodeList
        Dim Obj As XmlElement
        Dim newElem As XmlElement


        If root.HasChildNodes Then
            childs = root.GetElementsByTagName("Objetos")

            For i As Integer = 0 To childs.Count - 1
                If childs(i).Name = "Objetos" Then
                    Obj = CType(childs(i), XmlElement)
                    newElem = objXml.CreateElement("Chave")
                    Obj.AppendChild(newElem)
                    newElem = Nothing

                    Dim chaves As XmlNodeList = root.GetElementsByTagName("Chave")

                    Dim obj2 As XmlElement = CType(chaves.Item(i), XmlElement)

                    For j As Integer = 0 To chaves.Count - 1
                        If chaves.Item(j).ChildNodes.Count = 0 Then
                            Obj = CType(chaves.Item(j), XmlElement)
                            newElem = objXml.CreateElement("Apelido")
                            newElem.InnerText = Campo
                            Obj.AppendChild(newElem)
                            newElem = Nothing

                            newElem = objXml.CreateElement("TipoCampo")
                            newElem.InnerText = "INT"
                            Obj.AppendChild(newElem)
                            newElem = Nothing

                            newElem = objXml.CreateElement("PK")
                            newElem.InnerText = isPK
                            Obj.AppendChild(newElem)
                            newElem = Nothing
                        End If
                    Next
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Removes Chave elements at any depth. The list is queried anew on each pass because each
    ''' removal changes it, and the loop ends once none remain.
    ''' </summary>
    Private Sub ApagarChaves()
        Dim root As XmlElement = objXml.DocumentElement

        While root.GetElementsByTagName("Chave").Count > 0
            root.GetElementsByTagName("Chave").Item(0).ParentNode.RemoveChild(root.GetElementsByTagName("Chave").Item(0))
        End While
    End Sub

    ''' <summary>
    ''' Loads the template from the provider folder and returns the text of the first matching node
    ''' for the first flag set, checked in this order: table-exists, fields, drop-temp-table, then
    ''' the default Script node. A missing node gives an empty string. A load or parse failure is
    ''' reported through Events.Raise and also gives an empty string, so callers carry on with empty
    ''' text.
    ''' </summary>
    Private Function GetXMLScript(ByVal pstrXML As String, Optional ByVal blnScriptTable As Boolean = False, Optional ByVal blnScriptFields As Boolean = False, Optional ByVal blnScriptDropTempTable As Boolean = False) As String
        Dim sbScript As New System.Text.StringBuilder
        Try
            Dim xmlDoc As XmlDocument = New XmlDocument
            xmlDoc.Load(GetXMLTemplateScriptPath() & pstrXML)
            If blnScriptTable Then
                If xmlDoc.SelectNodes("TemplateProc/ScriptDefaultTableExists") IsNot Nothing AndAlso xmlDoc.SelectNodes("TemplateProc/ScriptDefaultTableExists").Count > 0 Then
                    sbScript.Append(xmlDoc.SelectNodes("TemplateProc/ScriptDefaultTableExists").Item(0).InnerText)
                End If
            ElseIf blnScriptFields Then
                If xmlDoc.SelectNodes("TemplateProc/ScriptFields") IsNot Nothing AndAlso xmlDoc.SelectNodes("TemplateProc/ScriptFields").Count > 0 Then
                    sbScript.Append(xmlDoc.SelectNodes("TemplateProc/ScriptFields").Item(0).InnerText)
                End If
            ElseIf blnScriptDropTempTable Then
                If xmlDoc.SelectNodes("TemplateProc/ScriptDropTempTable") IsNot Nothing AndAlso xmlDoc.SelectNodes("TemplateProc/ScriptDropTempTable").Count > 0 Then
                    sbScript.Append(xmlDoc.SelectNodes("TemplateProc/ScriptDropTempTable").Item(0).InnerText)
                End If
            Else
                If xmlDoc.SelectNodes("TemplateProc/Script") IsNot Nothing AndAlso xmlDoc.SelectNodes("TemplateProc/Script").Count > 0 Then
                    sbScript.Append(xmlDoc.SelectNodes("TemplateProc/Script").Item(0).InnerText)
                End If
            End If
        Catch ex As Exception
            Events.Raise(EventTypes.Exception, "SelbeRa.Engine.Scripts.GetXMLScript", ex.ToString, EventCodes.EngineScripts)
        End Try
        Return sbScript.ToString
    End Function

    ''' <summary>
    ''' Appends a provider folder with a trailing backslash to the base template path; SQL Server,
    ''' for example, gives the base path plus SQLDB\. For an unsupported provider, the exception is
    ''' raised as an event and the base path is returned alone.
    ''' </summary>
    Public Shared Function GetXMLTemplateScriptPath() As String
        Dim strRet As String = Template.GetPathBaseTemplate()
        Dim cn As New Connection(Constantes.GetConnectionAlias)

        Try
            Select Case cn.ProviderType
                Case ConnectionStringProvider.ProviderTypes.InformixSqlNet
                    strRet &= "InformixDB\"
                Case ConnectionStringProvider.ProviderTypes.OleDb
                    strRet &= "OleDbDB\"
                Case ConnectionStringProvider.ProviderTypes.OracleDataAccess, ConnectionStringProvider.ProviderTypes.ManagedDataAccessOracle
                    strRet &= "OracleDB\"
                Case ConnectionStringProvider.ProviderTypes.MSSqlServer, ConnectionStringProvider.ProviderTypes.AzureMSSQLServer
                    strRet &= "SQLDB\"
                Case Else
                    Throw New Exception("Provider not implemented!")
            End Select
        Catch ex As Exception
            Events.Raise(EventTypes.Exception, "SelbeRa.Engine.Scripts.GetXMLTemplateScriptPath", ex.ToString, EventCodes.EngineScripts)
        End Try

        Return strRet
    End Function

    ''' <summary>
    ''' Matches case-insensitively, and unlisted types pass through lowercased: DateTime gives date,
    ''' smalldatetime stays smalldatetime, and uniqueidentifier becomes char with no length added
    ''' here.
    ''' </summary>
    Private Function FormTypeToOracleType(ByVal strType As String) As String
        Select Case strType.ToLower
            Case "int"
                Return "integer"
            Case "varchar", "nvarchar"
                Return "varchar2"
            Case "datetime"
                Return "date"
            Case "text", "ntext"
                Return "clob"
            Case "decimal"
                Return "number"
            Case "nchar"
                Return "char"
            Case "uniqueidentifier"
                Return "char"
            Case Else
                Return strType.ToLower
        End Select
    End Function

    ''' <summary>
    ''' Gerar um tipo para o SQL com tamanho seguro para criptografia do WF.
    ''' </summary>
    ''' <param name="tamanho">Tamanho original</param>
    ''' <returns>Tupla contendo o resultado</returns>
    Private Function GerarTipoSQL(tamanho As Integer) As (Tipo As String, Tamanho As Integer)
        ' Above 8000 the field becomes text with length 0 at once. Otherwise a random sample of
        ' exactly tamanho characters is encrypted, and the growth in length plus 10 percent,
        ' rounded down, is added. If 100 characters encrypt to 180, growth 80 plus 8 gives
        ' nVarChar 188. The sample is random, so results can vary between runs; a total above 8000
        ' also falls back to text.
        If tamanho > 8000 Then
            Return ("text", 0)
        Else
            Dim tmpText As String

            Do
                ' With these arguments LoremIpsum yields one sentence of 1 to 10000 words, so the
                ' loop repeats until a sample is at least tamanho characters long.
                tmpText = LoremIpsum(0, 10000, 0, 0, 1)
            Loop While tmpText.Length < tamanho

            ' Cut to the exact length; tamanho 0, for example, gives an empty sample.
            If tmpText.Length > tamanho Then tmpText = tmpText.Substring(0, tamanho)

            ' Only the difference in length is kept; the ciphertext itself is discarded.
            Dim encLength As Integer = Encryption.Encrypt(tmpText, True).Length - tmpText.Length

            'Como as letras maísculas que o string aletário tem polaridades, então precisamos colocar uma margem maior.
            encLength += Convert.ToInt32(Math.Floor(encLength * 0.1))

            If tmpText.Length + encLength > 8000 Then
                Return ("text", 0)
            Else
                Return ("nVarChar", tmpText.Length + encLength)
            End If
        End If
    End Function

    ''' <summary>
    ''' Gera um texto aleatório no estilo Lorem Ipsum.
    ''' </summary>
    ''' <param name="minWords">Número mínimo de palavras</param>
    ''' <param name="maxWords">Número máximo de palavras</param>
    ''' <param name="minSentences">Número mínimo de sentenças</param>
    ''' <param name="maxSentences">Número máximo de sentenças</param>
    ''' <param name="numParagraphs">Número máximo de paragrafos</param>
    ''' <returns></returns>
    Private Function LoremIpsum(minWords As Integer, maxWords As Integer,
    minSentences As Integer, maxSentences As Integer,
    numParagraphs As Integer) As String
        ' Words are drawn uniformly from this fixed list of twenty.
        Dim words As New List(Of String) From {"lorem", "ipsum", "dolor", "sit", "amet", "consectetuer", "adipiscing", "elit", "sed", "diam", "nonummy", "nibh", "euismod", "tincidunt", "ut", "laoreet", "dolore", "magna", "aliquam", "erat"}
        Dim rand As New System.Random()
        ' Random.Next(n) returns 0 to n-1, so each count falls between min+1 and max when max
        ' exceeds min, and equals min+1 when they are equal: (0,0) gives 1 sentence and (0,10000)
        ' gives 1 to 10000 words. A max below min makes Random.Next throw.
        Dim numSentences As Integer = rand.Next(maxSentences - minSentences) + minSentences + 1
        Dim numWords As Integer = rand.Next(maxWords - minWords) + minWords + 1

        Dim result As New StringBuilder()

        ' Every sentence in every paragraph has the same word count. Sentences end with a period
        ' and a space, and paragraphs get no separator, so zero paragraphs yield an empty string.
        For p As Integer = 0 To numParagraphs - 1
            For s As Integer = 0 To numSentences - 1
                For w As Integer = 0 To numWords - 1
                    If w > 0 Then
                        result.Append(" ")
                    End If

                    result.Append(words(rand.Next(words.Count)))
                Next

                result.Append(". ")
            Next
        Next

        Return result.ToString()
    End Function
End Class
