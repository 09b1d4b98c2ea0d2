' Installs and maintains a web portal. It runs the database schema scripts, writes default
' settings, loads seed content, registers containers and modules, loads language messages and
' edits web.config. Setup runs these steps in order and passes one ConfigurationResult through all
' of them. Each step appends headers and messages to that result instead of throwing, and the next
' step runs only while the result still reports success. SQL scripts come from the
' WFResources/Common/setup folder and are split into batches by ExecuteSQLFile.
' UpdateConfigAfterSetup removes the SetupMode key from web.config at the end, so SetupMode reads
' false afterwards.
Imports System.Configuration
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.Hosting
Imports System.Web.Security
Imports Ionic.Zip
Imports DrataVia.DataAccess
Imports DrataVia.DataAccess.Controls
Imports DrataVia.DataMapper
Imports DrataVia.Library
Imports DrataVia.Monitoring
Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.PortalCore
Imports DrataVia.ValdaRex.ValueObjects
Friend Module Configurator

    ''' <summary>
    ''' Collects ordered messages from the setup steps, together with a flag that is Nothing until
    ''' the first error is added and False from then on. A fresh instance or one that holds only
    ''' informational messages reports Success; a single error message makes it fail permanently.
    ''' </summary>
    <Serializable()> Public Class ConfigurationResult

#Region " CONSTRUCTOR "

        Public Sub New()
        End Sub

#End Region

#Region " MODELO DE RESULTADO "

        ''' <summary>
        ''' One immutable message entry. IsHeader marks section titles such as "Inicialização do
        ''' banco de dados:", which are always added with isError False.
        ''' </summary>
        <Serializable()> Public Structure ConfigurationResultMessage

            Public Sub New(ByVal message As String, ByVal isError As Boolean, Optional ByVal isHeader As Boolean = False)

                Me._message = message
                Me._error = isError
                Me._isHeader = isHeader

            End Sub

            Public ReadOnly Property Message() As String
                Get
                    Return Me._message
                End Get
            End Property

            Public ReadOnly Property IsError() As Boolean
                Get
                    Return Me._error
                End Get
            End Property

            Public ReadOnly Property IsHeader() As Boolean
                Get
                    Return Me._isHeader
                End Get
            End Property

            Private _message As String
            Private _error As Boolean
            Private _isHeader As Boolean

        End Structure

#End Region

        Public Sub Add(ByVal message As String, Optional ByVal isError As Boolean = False, Optional ByVal isHeader As Boolean = False)

            ' Blank or whitespace messages are dropped entirely, so they neither appear in
            ' Messages nor change Success, even when isError is True.
            If Not String.IsNullOrWhiteSpace(message) Then

                ' The list is created on the first accepted message, so an unused result holds no
                ' list.
                Me._messages = If(Me._messages, New List(Of ConfigurationResultMessage))
                Me._messages.Add(New ConfigurationResultMessage(message, isError, isHeader))

                ' Trace: starting from Nothing, Add("a") leaves Nothing, Add("b", True) sets
                ' False, and a later Add("c") keeps False. Informational messages never set True;
                ' they keep whatever value is already there.
                Me.isSuccess = If(Not Me.isSuccess Is Nothing AndAlso Not Me.isSuccess, False, If(Not isError, Me.isSuccess, False))

            End If

        End Sub

        ''' <summary>
        ''' Appends a line break and the full exception text to the message. The entry counts as an
        ''' error only when ex is not Nothing; with Nothing it is a plain informational message.
        ''' </summary>
        Public Sub Add(ByVal message As String, ByVal ex As Exception)

            If Not ex Is Nothing Then
                message = String.Concat(message, vbCrLf, ex.ToString)
            End If

            Me.Add(message, ex IsNot Nothing)

        End Sub

        ''' <summary>
        ''' Never returns Nothing, so Setup and LoadContent can enumerate another result's messages
        ''' directly when merging them.
        ''' </summary>
        Public ReadOnly Property Messages() As System.Collections.Generic.IEnumerable(Of ConfigurationResultMessage)
            Get
                Return If(Me._messages, New List(Of ConfigurationResultMessage))
            End Get
        End Property

        ''' <summary>
        ''' True both for a fresh result and for one with only informational messages, because
        ''' isSuccess stays Nothing in those cases.
        ''' </summary>
        Public ReadOnly Property Success() As Boolean
            Get
                Return Me.isSuccess Is Nothing OrElse Me.isSuccess.Value
            End Get
        End Property

        Private _messages As IList(Of ConfigurationResultMessage)
        Private isSuccess As Boolean?

    End Class

    ''' <summary>
    ''' The setupType values of Setup: Basic loads the basic content, CustomerContent the demo
    ''' content of WFResources/Common/setup, Empty only the empty base.
    ''' </summary>
    Public Enum ConfigurationModes As Integer
        Empty = 1
        Basic = 2
        CustomerContent = 3
    End Enum

    ''' <summary>
    ''' setupType defaults to 2 (Basic). If a result that has already failed is passed in, no step
    ''' runs and it is returned unchanged. Each step is gated on result.Success, so the first error
    ''' skips every later step. Any exception that escapes a step is turned into an error message
    ''' and a SysError event.
    ''' </summary>
    Public Function Setup(Optional ByVal setupType As Integer = 2, Optional ByVal result As ConfigurationResult = Nothing) As ConfigurationResult

        result = If(result, New ConfigurationResult)

        Try

            If result.Success Then

                ' When SetupMode is off, an informational message is added, not an error, so the
                ' returned result still reports Success.
                If Configurator.SetupMode Then

                    ' The schema script runs only when database creation is allowed and
                    ' IsDatabaseInitialized finds no portal row. Otherwise setup goes straight to
                    ' loading settings.
                    If Configurator.CanCreateDatabase AndAlso Not Configurator.IsDatabaseInitialized Then
                        Configurator.InitializeDatabase(result, False)
                    End If

                    If result.Success Then
                        Configurator.LoadSettings(result)
                    End If

                    If result.Success Then
                        Configurator.LoadContent(setupType, result)
                    End If

                    If result.Success Then
                        Configurator.UpdateConfigAfterSetup(result)
                    End If

                    If result.Success Then

                        result.Add("Republicação das páginas:", False, True)
                        Configurator.ExecProvider("2E529DED-390E-4034-AF2D-05F5FDCBF73C", result)
                        result.Add("Páginas republicadas com sucesso!")

                    End If

                    If result.Success Then

                        ' Modules runs with its own fresh result. Only its Success value is
                        ' reflected here, as one summary line; its detailed messages are not
                        ' copied.
                        Dim moduleResult = Configurator.Modules()
                        If moduleResult.Success Then
                            result.Add("Módulos atualizados com sucesso !")
                        Else
                            ' This is added without the error flag, so a module failure leaves
                            ' result.Success unchanged and the language step still runs.
                            result.Add("Erro ao atualizar os módulos instalados !")
                        End If

                    End If

                    If result.Success Then
                        ' Uses the current UI culture's language code. The language messages are
                        ' merged with their flags, so a missing language script marks the whole
                        ' setup as failed.
                        Dim lang = Configurator.UpdateLanguage()
                        For Each m As ConfigurationResult.ConfigurationResultMessage In lang.Messages
                            result.Add(m.Message, m.IsError, m.IsHeader)
                        Next
                    End If

                Else
                    result.Add("A rotina de setup não pode ser executada pois o SetupMode está desativado.")
                End If

            End If

        Catch ex As Exception
            ' The isError flag makes the returned result report failure; the details go only to
            ' the event log.
            result.Add("Ocorreu um problema como setup, verifique o log da aplicação (erros de execução no banco de dados)!", True)
            Events.Raise(EventTypes.SysError, "SETUP", ex.ToString, EventCodes.SetupError, Nothing)
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Runs four steps in order. It migrates module references in published content, discontinues
    ''' or deletes modules whose files are gone, installs containers if asked, and then imports
    ''' every .ascx under the modules folder. Passing Nothing creates a new result in
    ''' MigrateModules. silentMode hides the per-file IMPORTADO and SEM INTERFACE lines, but ERRO
    ''' lines are always reported.
    ''' </summary>
    Public Function Modules(Optional ByVal result As ConfigurationResult = Nothing, Optional ByVal addContainers As Boolean = True, Optional ByVal silentMode As Boolean = False) As ConfigurationResult

        result = Configurator.MigrateModules(result)
        result = Configurator.DiscontinueRemovedModules(result)

        If result.Success AndAlso addContainers Then
            Configurator.InstallContainers(result, False)
        End If

        If result.Success Then

            Dim modulesDir As String = Management.Settings.AppSettings.Paths.ModulesPhysical
            ' Searches subfolders too. Directory.GetFiles throws when the folder is missing, and
            ' Modules has no handler, so the exception reaches the caller's Try.
            Dim allModules = Directory.GetFiles(modulesDir, "*.ascx", SearchOption.AllDirectories)
            Dim newModules As Integer = 0

            If (allModules IsNot Nothing AndAlso allModules.Any) Then

                For Each moduleFile As String In allModules

                    ' Makes the path relative to the modules folder. Example: modulesDir
                    ' "C:\site\Modules\" and file "C:\site\Modules\News\List.ascx" give
                    ' "News\List.ascx". Regex.Escape makes the backslashes match literally, and
                    ' IgnoreCase tolerates a difference in letter case.
                    Dim do_module = Regex.Replace(moduleFile, Regex.Escape(modulesDir), String.Empty, RegexOptions.IgnoreCase)
                    Dim vResult As ValueObjects.Constants.ModuleImportResult
                    ' vResult is read after the call as the import outcome. An outcome other than
                    ' the three checked below adds no message.
                    Management.Modules.ImportModule(do_module, vResult)

                    If vResult = ValueObjects.Constants.ModuleImportResult.Imported Then
                        newModules += 1
                        If Not silentMode Then
                            result.Add(String.Format("IMPORTADO - {0}", do_module))
                        End If
                    ElseIf vResult = ValueObjects.Constants.ModuleImportResult.Errors Then
                        result.Add(String.Format("ERRO - {0}", do_module), True)
                    ElseIf vResult = ValueObjects.Constants.ModuleImportResult.WithoutInterface Then
                        If Not silentMode Then
                            result.Add(String.Format("SEM INTERFACE - {0}", do_module))
                        End If
                    End If

                Next

            End If

            ' Only Imported outcomes are counted, so this message also appears when every file
            ' ended in an error or had no interface.
            If newModules = 0 Then
                result.Add("Nenhum módulo novo encontrado!")
            End If

        End If

        Return result

    End Function

    ''' <summary>
    ''' Scans all published content for a DynamicLoader tag whose Configuration attribute holds a
    ''' binary-serialized ContentConfig. When the module id stored there differs from the content
    ''' record's current module id, it rewrites the attribute with the current id and saves the
    ''' content. Only the first matching tag of each content item is examined.
    ''' </summary>
    Private Function MigrateModules(ByVal result As ConfigurationResult) As ConfigurationResult

        result = If(result, New ConfigurationResult())
        Dim allContents = DBContext.ListAllItems(Of PublishedContent)(Nothing, False, Nothing, 0, 0, Nothing, True)

        If allContents IsNot Nothing AndAlso allContents.Any Then

            ' Group 1 captures everything up to "Configuration=", and the cfg group captures the
            ' quoted value. Because .+ is greedy and does not cross line breaks, a line that holds
            ' several such tags yields the last Configuration attribute on that line.
            Dim cfgMatch As String = "(\<WFC\:DynamicLoader.+Configuration=)""(?<cfg>[^""]+)"""

            For Each pubContent As PublishedContent In allContents

                ' Any exception for one content item is swallowed here, including the one rethrown
                ' inside, and the loop moves on to the next item. The messages already added are
                ' the only trace of that item.
                Try

                    Dim m = Regex.Match(If(pubContent.Content, String.Empty), cfgMatch)

                    If m.Success Then

                        Dim cfgString = m.Groups.Item("cfg").Value
                        ' TryCast gives Nothing when the string deserializes to another type. The
                        ' cfg.ContentId read below then throws, and the outer handler skips that
                        ' item.
                        Dim cfg = TryCast(Library.Objects.GetObjectFromString(GetType(ContentConfig), SettingsSerializeAs.Binary, cfgString), ContentConfig)
                        Dim contentId = cfg.ContentId

                        ' A ContentId of 0 or less falls back to the id held in ContentInfo.
                        If contentId < 1 Then
                            contentId = cfg.ContentInfo.Id
                        End If

                        Dim modInfo = Management.Content.GetInfo(contentId)

                        If Not cfg?.ContentInfo Is Nothing AndAlso Not modInfo Is Nothing Then

                            If cfg?.ContentInfo?.ModuleId <> modInfo.ModuleId Then

                                Try

                                    result.Add(String.Format("Migrando módulo {0} para {1} na página {2}/{3}", cfg?.ContentInfo?.ModuleId, modInfo?.ModuleId, pubContent.PageId, pubContent.ContentArea))
                                    cfg.ContentInfo.ModuleId = modInfo.ModuleId
                                    cfgString = Library.Objects.ConvertObjectToString(cfg, SettingsSerializeAs.Binary)
                                    ' The count of 1 replaces only the first match. "$1" keeps the
                                    ' captured prefix, and the new serialized value is put back in
                                    ' quotes.
                                    pubContent.Content = New Regex(cfgMatch).Replace(pubContent.Content, $"$1""{cfgString}""", 1)
                                    Management.Content.Published.Update(pubContent)
                                    result.Add("Módulo migrado")

                                Catch ex As Exception
                                    result.Add("Erro na migração do módulo")
                                    Throw New Exception("Erro na migração do módulo", ex)
                                End Try

                            End If

                        End If

                    End If

                Catch ex As Exception
                End Try
            Next

        End If

        Return result

    End Function

    ''' <summary>
    ''' Handles every module record whose component file no longer exists, and every record that
    ''' already points at the Discontinued.ascx placeholder. A module still used by content is
    ''' repointed to the placeholder and renamed. A module with no uses is deleted. Each change adds
    ''' a result line and an Information event.
    ''' </summary>
    Private Function DiscontinueRemovedModules(ByVal result As ConfigurationResult) As ConfigurationResult

        result = If(result, New ConfigurationResult())

        Const replacementModule As String = "Discontinued.ascx"

        ' COUNT(CTT_N_ID) ignores the NULLs produced by the LEFT JOIN, so a module with no content
        ' rows gets USE_COUNT 0 instead of 1.
        Dim modulesInUse As String = "SELECT MOD_N_ID, MOD_C_GUID, MOD_C_NAME, MOD_C_COMPONENT, COUNT(CTT_N_ID) AS USE_COUNT
                            FROM WPMOD_MODULE 
                            LEFT OUTER JOIN WPCTT_CONTENT ON MOD_N_ID = CTT_N_MOD_N_ID
                            GROUP BY MOD_N_ID, MOD_C_GUID, MOD_C_NAME, MOD_C_COMPONENT"
        Dim command = New DACommand With {.CommandText = modulesInUse}
        Dim modulesDataTable = DAContext.ExecuteDataTable("ValdaRex", command, "")
        Dim modulesPhysical As String = Management.Settings.AppSettings.Paths.ModulesPhysical

        For Each Row As DataRow In modulesDataTable.Rows

            Dim fileName As String = TryCast(Row("MOD_C_COMPONENT"), String)

            ' Example: a record whose component "News\List.ascx" is missing on disk is processed.
            ' A record already on the placeholder is processed too, so it is deleted once nothing
            ' uses it.
            If Not File.Exists(Path.Combine(modulesPhysical, fileName)) OrElse fileName.Equals(replacementModule, StringComparison.InvariantCultureIgnoreCase) Then

                ' DirectCast requires the provider to return MOD_N_ID as Int32; COUNT comes back as
                ' a 64-bit number from some providers, so USE_COUNT is converted.
                Dim modUseCount As Integer = CInt(Row("USE_COUNT"))
                Dim modID As Integer = DirectCast(Row("MOD_N_ID"), Integer)
                Dim logMessage As String = String.Empty
                Dim resultMessage As String = String.Empty

                If modUseCount > 0 Then

                    ' A placeholder module that is still in use changes nothing. Its messages stay
                    ' empty, so no line or event is produced for it.
                    If Not fileName.Equals(replacementModule, StringComparison.InvariantCultureIgnoreCase) Then

                        Dim mod_info = Management.Modules.GetInfo(modID)
                        mod_info.Component = replacementModule
                        mod_info.Name = $"{mod_info.Name} (descontinuado)"
                        Management.Modules.Update(mod_info)

                        resultMessage = String.Format("DESCONTINUADO - O arquivo '{0}' não existe mais. Favor retirar das páginas onde ainda está em uso para poder remover definitivamente.", fileName)
                        logMessage = String.Format("O módulo '{0}'[{1}] foi definido como descontinuado pois o arquivo '{2}' foi apagado do diretório de módulos, mas ainda está em uso em alguma página, cabeçalho ou rodapé.", mod_info.Name, modID, fileName)

                    End If

                Else

                    Management.Modules.Delete(modID)
                    Dim descr = TryCast(Row("MOD_C_NAME"), String)

                    If fileName.Equals(replacementModule, StringComparison.InvariantCultureIgnoreCase) Then

                        resultMessage = String.Format("REMOVIDO - '{0}'[{1}]. Previamente marcado como descontinuado que não está mais em uso.", descr, modID)
                        logMessage = String.Format("O módulo '{0}'[{1}] foi removido pois não está mais em uso e já havia sido previamente alterado para '{2}'.", descr, modID, fileName)

                    Else

                        resultMessage = String.Format("REMOVIDO - '{0}' - {1}", descr, fileName)
                        logMessage = String.Format("O módulo '{0}'[{1}] foi removido pois não está em uso e o arquivo '{2}' foi apagado do diretório de módulos.", descr, modID, fileName)

                    End If

                End If

                ' Only rows where something was changed or deleted produce output.
                If Not String.IsNullOrWhiteSpace(resultMessage) Then

                    result.Add(resultMessage)
                    Events.Raise(EventTypes.Information, "Setup", logMessage, EventCodes.Sys_Default, Nothing)

                End If

            End If

        Next

        Return result

    End Function

    ''' <summary>
    ''' Setup runs its steps only when this key is true.
    ''' </summary>
    Public ReadOnly Property SetupMode() As Boolean
        Get
            Return Library.Settings.GetSetting(Of Boolean)("ValdaRex.SetupMode", False)
        End Get
    End Property

    ''' <summary>
    ''' Defaults to true when the key is absent, so the schema script may run unless DBCreation is
    ''' explicitly disabled.
    ''' </summary>
    Public ReadOnly Property CanCreateDatabase() As Boolean
        Get
            Return Library.Settings.GetSetting(Of Boolean)("ValdaRex.DBCreation", True)
        End Get
    End Property

    Public Function IsDatabaseInitialized() As Boolean
        ' Any exception returns False, so a missing table reads as not initialized.
        Try
            Dim command As New DACommand With {.CommandText = "SELECT POR_N_ID FROM WPPOR_PORTAL"}
            Dim table = DAContext.ExecuteDataTable("WFFramework", command, "")
            ' An existing but empty portal table also reads as not initialized, so Setup would run
            ' the schema script again.
            Return table IsNot Nothing AndAlso table.Rows.Count > 0
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the affected-row count from the data layer. It returns 0 for blank SQL or for any
    ''' exception, and a blank connection name falls back to WFFramework.
    ''' </summary>
    Public Function ExecuteNonQuery(ByVal sql As String, Optional ByVal connection As String = "WFFramework") As Integer

        Dim result As Integer = 0

        Try

            If Not String.IsNullOrWhiteSpace(sql) Then

                If String.IsNullOrWhiteSpace(connection) Then
                    connection = "WFFramework"
                End If

                Dim Command As New DACommand With {.CommandText = sql}
                result = DAContext.ExecuteNonQuery(connection, Command, "")

            End If

        Catch ex As Exception
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Runs a UTF-8 script batch by batch on the WFFramework connection. Batches are separated by
    ''' lines holding only GO or "/", in any letter case. A missing or blank file does nothing, and
    ''' execution errors are not caught here, so they reach the caller's Try.
    ''' </summary>
    Public Sub ExecuteSQLFile(ByVal file As String)

        If IO.File.Exists(file) Then

            Dim sql = IO.File.ReadAllText(file, System.Text.Encoding.UTF8)

            If Not String.IsNullOrWhiteSpace(sql) Then

                ' Regex.Split also returns the captured separator. Example: "CREATE TABLE
                ' A...\nGO\nINSERT..." splits into the CREATE text, "GO" and the INSERT text, and
                ' the check below skips the "GO" element.
                Dim cmds = Regex.Split(sql, "(?im)^\s*(GO|/)\s*$")

                For Each c In cmds

                    If Not String.IsNullOrWhiteSpace(c) AndAlso Not Regex.IsMatch(c, "(?im)^\s*(GO|/)\s*$") Then

                        Dim command As New DACommand With {.CommandText = c}
                        DAContext.ExecuteNonQuery("WFFramework", command, "")

                    End If

                Next

            End If

        End If

    End Sub

    ''' <summary>
    ''' Looks for the WFFramework connection first, then ConnectionString, then the first configured
    ''' entry, and returns its ProviderName. The result is empty when no connection strings exist,
    ''' which InitializeDatabase reports as an error.
    ''' </summary>
    Public Function GetProvider() As String

        Dim connectionName As String = String.Empty

        If ConfigurationManager.ConnectionStrings.Count > 0 Then

            Dim connection = ConfigurationManager.ConnectionStrings("WFFramework")

            If connection Is Nothing Then
                connection = ConfigurationManager.ConnectionStrings("ConnectionString")
            End If

            If connection Is Nothing Then
                connection = ConfigurationManager.ConnectionStrings(0)
            End If

            connectionName = connection.ProviderName

        End If

        Return connectionName

    End Function

    ''' <summary>
    ''' isUpdate changes only the message text. The same provider-specific schema script runs in
    ''' both cases, and CreateDemoContent runs it again with True after loading the demo data.
    ''' </summary>
    Public Sub InitializeDatabase(ByVal result As ConfigurationResult, ByVal isUpdate As Boolean)

        If result.Success Then

            Try

                If isUpdate Then
                    result.Add("Atualização do banco de dados:", False, True)
                Else
                    result.Add("Inicialização do banco de dados:", False, True)
                End If

                Dim connectionName = Configurator.GetProvider

                If Not String.IsNullOrWhiteSpace(connectionName) Then

                    ' The provider name picks the script. Example: "System.Data.SqlClient" maps to
                    ' ~/WFResources\Common\setup\System.Data.SqlClient.sql.
                    Dim schemaFile As String = HostingEnvironment.MapPath(String.Format("~/WFResources\Common\setup\{0}.sql", connectionName))

                    If File.Exists(schemaFile) Then

                        Configurator.ExecuteSQLFile(schemaFile)

                        If isUpdate Then
                            result.Add("Banco de dados atualizado com sucesso!")
                        Else
                            result.Add("Banco de dados inicializado com sucesso!")
                        End If

                    Else
                        result.Add(String.Format("Script de inicialização de banco de dados não encontrado para o provider {0}.", connectionName), True)
                    End If

                Else
                    result.Add("Não foi possível identificar o provider de banco de dados configurado. Verifique as strings de conexão.", True)
                End If

            Catch ex As Exception
                Events.Raise(EventTypes.SysError, "Setup", ex.ToString, EventCodes.SetupError, Nothing)
                result.Add("Erro na execução do script. Verificar o log!", True)
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Runs in order: the empty base with module import, containers with the default-container
    ''' update, then basic or demo content for setupType 2 or 3, and finally Portuguese (Brazil) as
    ''' the site language. Any other setupType, including 1, gets only the empty base and
    ''' containers.
    ''' </summary>
    Public Sub LoadContent(ByVal setupType As Integer, ByRef result As ConfigurationResult)

        If result.Success Then

            Try

                Configurator.CreateEmpty(result)
                Configurator.InstallContainers(result, True)

                If setupType = 2 Then 'BASIC
                    Configurator.CreateBasic(result)
                ElseIf setupType = 3 Then
                    Configurator.CreateDemoContent(result)
                End If

                ' ChangeLanguage has no declared return type, so its value comes back as Object
                ' and is cast back. Setup later calls UpdateLanguage with the current UI culture,
                ' which may run a second language script.
                Dim langResult = DirectCast(Configurator.ChangeLanguage("pt-BR"), ConfigurationResult)
                For Each m As ConfigurationResult.ConfigurationResultMessage In langResult.Messages
                    result.Add(m.Message, m.IsError, m.IsHeader)
                Next

            Catch ex As Exception
                Events.Raise(EventTypes.SysError, "Setup", ex.ToString, EventCodes.SetupError, Nothing)
                result.Add("Erro na execução da carga de dados. Verificar o log!", True)
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Runs emptycontent.sql and then imports modules. A missing script is reported as an error,
    ''' which stops every later step of Setup.
    ''' </summary>
    Private Sub CreateEmpty(ByRef result As ConfigurationResult)

        Try

            Dim scriptFile As String = HostingEnvironment.MapPath("~/WFResources\Common\setup\emptycontent.sql")

            If File.Exists(scriptFile) Then

                result.Add("Inclusão das configurações básicas:", False, True)
                Configurator.ExecuteSQLFile(scriptFile)
                result.Add("Configurações básicas importadas com sucesso!")

                result.Add("Importação dos módulos:", False, True)

                ' Modules is called without container installation and in silent mode, because
                ' LoadContent installs the containers itself. Its messages are merged with their
                ' flags, so any ERRO line fails the setup here.
                For Each m As ConfigurationResult.ConfigurationResultMessage In Modules(Nothing, False, True).Messages
                    result.Add(m.Message, m.IsError, m.IsHeader)
                Next

                result.Add("Módulos importados com sucesso!")

            Else
                result.Add("O script com as informações básicas não foi encontrado !", True)
            End If

        Catch ex As Exception
            Events.Raise(EventTypes.SysError, "SETUP", ex.ToString, EventCodes.SetupError, Nothing)
            result.Add("Erro na execução dos scripts de configurações básicas !", True)
        End Try

    End Sub

    ''' <summary>
    ''' Runs basiccontent.sql. A missing script counts as an error and stops the remaining steps.
    ''' </summary>
    Private Sub CreateBasic(ByRef result As ConfigurationResult)

        Try

            Dim scriptFile As String = HostingEnvironment.MapPath("~/WFResources\Common\setup\basiccontent.sql")

            If File.Exists(scriptFile) Then
                result.Add("Criação da estrutura básica:", False, True)
                Configurator.ExecuteSQLFile(scriptFile)
                result.Add("Estrutura básica criada com sucesso!")
            Else
                result.Add("O script com os dados básicos não foi encontrado !", True)
            End If

        Catch ex As Exception
            Events.Raise(EventTypes.SysError, "SETUP", ex.ToString, EventCodes.SetupError, Nothing)
            result.Add("Erro na execução dos scripts de páginas básicas !", True)
        End Try

    End Sub

    ''' <summary>
    ''' Looks up a portal configuration provider by identifier and runs its setup with "1". A
    ''' missing provider is an error. The returned messages are merged with their error and header
    ''' flags, and a Nothing return adds nothing.
    ''' </summary>
    Private Sub ExecProvider(identifier As String, ByRef result As ConfigurationResult)

        Dim provider = PortalConfigProviders.GetProvider(identifier)
        If (provider Is Nothing) Then
            result.Add("Erro na republicação !", True)
            Exit Sub
        End If

        Dim results = provider.ExecuteSetup("1")
        If (results IsNot Nothing) Then
            For Each r In results
                result.Add(r.ExecMessage, r.IsError, r.IsHeader)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Requires all three files; if any is missing, nothing runs and an error is added. The order
    ''' is table script, data script, extraction of the zip into WFContent, then the schema script
    ''' again in update mode, then the provider.
    ''' </summary>
    Private Sub CreateDemoContent(ByRef result As ConfigurationResult)

        Try

            Dim fileTables As String = HostingEnvironment.MapPath("~/WFResources\Common\setup\DemoTables.sql")
            Dim fileData As String = HostingEnvironment.MapPath("~/WFResources\Common\setup\DemoData.sql")
            Dim fileContent As String = HostingEnvironment.MapPath("~/WFResources\Common\setup\democontent.zip")

            If File.Exists(fileTables) AndAlso File.Exists(fileData) AndAlso File.Exists(fileContent) Then

                result.Add("Importação dos dados de exemplo:", False, True)

                Configurator.ExecuteSQLFile(fileTables)
                Configurator.ExecuteSQLFile(fileData)

                result.Add("Dados importados com sucesso!")

                result.Add("Importação dos conteúdos físicos:", False, True)

                Dim contentDir = HostingEnvironment.MapPath("~/WFContent\")

                Using zip = Ionic.Zip.ZipFile.Read(fileContent)
                    ' Files from the archive replace existing files of the same name under
                    ' WFContent without prompting.
                    zip.ExtractExistingFile = ExtractExistingFileAction.OverwriteSilently
                    zip.ExtractAll(contentDir)
                End Using

                result.Add("Arquivos importados com sucesso!")

                Configurator.InitializeDatabase(result, True)
                result.Add("Republicação dos formulários web:", False, True)
                Configurator.ExecProvider("C6E1729E-FFAF-4833-8A97-31ECB6670DEF", result)

                ' The closing message is added only when nothing has failed so far, including the
                ' provider step.
                If result.Success Then
                    result.Add("Importação dos dados de exemplo completada com sucesso!")
                End If

            Else
                result.Add("Dados de exemplo não encontrados para a criação !", True)
            End If

        Catch ex As Exception
            Events.Raise(EventTypes.SysError, "SETUP", ex.ToString, EventCodes.SetupError, Nothing)
            result.Add("Erro na execução dos scripts de dados de demonstração básicas !", True)
        End Try

    End Sub

    ''' <summary>
    ''' Overwrites eight application settings with fixed defaults and stores them through the
    ''' AppSettings property. Setup calls this before LoadContent, so InstallContainers can still
    ''' change DefaultContainer from 1 to 2 afterwards.
    ''' </summary>
    Public Sub LoadSettings(ByVal result As ConfigurationResult)

        Dim config As ValdaRex.ValueObjects.Settings = ValdaRex.Management.Settings.AppSettings

        config.DefaultContainer = 1
        config.DefaultTemplate = "ztemplate2022.aspx"
        config.EmailLogin = False
        config.EnablePageExport = True
        config.EnableSelfRegistering = False
        config.LoginText = String.Empty
        config.SiteTitle = "Lorvavex"
        config.ViewstateType = ValdaRex.ValueObjects.Settings.ViewStateTypes.LocalStorage

        ValdaRex.Management.Settings.AppSettings = config

        result.Add("Configurações padrão de funcionamento carregadas.")

    End Sub

    Public Sub InstallContainers(ByVal result As ConfigurationResult, ByVal updateConfig As Boolean)

        ' Only the top level of WFContent\Containers is searched. GetFiles throws when the folder
        ' is missing.
        Dim allContainers() As String = Directory.GetFiles(HostingEnvironment.MapPath("~/WFContent\Containers\"), "*.ascx", SearchOption.TopDirectoryOnly)
        Dim total As Integer = 0

        If result.Success AndAlso Not allContainers Is Nothing Then

            For Each f As String In allContainers

                Dim content = File.ReadAllText(f, System.Text.Encoding.Default)

                Dim filename = Path.GetFileName(f)
                Dim title = Path.GetFileNameWithoutExtension(filename)

                If Not String.IsNullOrWhiteSpace(content) Then

                    ' Reads a title marker from the file. Example: "<!-- wfcontainer ( Blue Box )
                    ' -->" gives "Blue Box " with the trailing space kept, because the greedy
                    ' group leaves \s* nothing to match. Without a marker, "Blue.ascx" gets the
                    ' title "Blue".
                    Dim m = Regex.Match(content, "(?i)\<!--\s*wfcontainer\s*\(\s*(?<title>.+)\s*\)\s*--\>")

                    If m.Success Then
                        title = If(m.Groups("title").Value, title)
                    End If

                End If

                Configurator.InstallContainer(filename, title, result)

                ' A file is counted before its success is checked, so a file that failed is still
                ' included in total when the loop exits.
                total += 1

                If Not result.Success Then
                    Exit For
                End If

            Next

        End If

        ' Example: three container files give DefaultContainer 2; a single file leaves the 1 set
        ' by LoadSettings.
        If updateConfig AndAlso total > 1 Then
            Dim setts = Management.Settings.AppSettings
            setts.DefaultContainer = 2
            Management.Settings.AppSettings = setts
        End If

    End Sub

    ''' <summary>
    ''' A file that does not exist is skipped silently. A Create return of zero or less is reported
    ''' as an insert error.
    ''' </summary>
    Public Sub InstallContainer(ByVal filename As String, ByVal title As String, ByVal result As ConfigurationResult)

        If result.Success AndAlso File.Exists(HostingEnvironment.MapPath("~/WFContent\Containers\" & filename)) Then

            Dim newContainer As New ValueObjects.Container() With {.Id = 0, .Filename = filename, .Title = title}

            If Management.Container.Create(newContainer) <= 0 Then
                result.Add(String.Format("Erro no insert do container {0}!", filename), True)
            End If

        End If

    End Sub

    ''' <summary>
    ''' {0} is the current id and {1} the new one. The method returns True whenever no exception
    ''' occurs, even if no row matched; any exception gives False.
    ''' </summary>
    Public Function UpdateRoleId(ByVal id As Integer, newid As Integer) As Boolean

        Try
            Dim command As New DACommand With {.CommandText = String.Format("UPDATE WFROL_ROLE SET ROL_N_ID = {1} WHERE ROL_N_ID = {0}", id, newid)}
            DAContext.ExecuteNonQuery("WFFramework", command, "")
        Catch ex As Exception
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Replaces the [APPPATH] placeholders and removes the SetupMode entry, then writes the file
    ''' only if its text changed. Example: a web.config at C:\site\web.config turns [APPPATH] into
    ''' "C:\site".
    ''' </summary>
    Public Sub UpdateConfigAfterSetup(ByVal result As ConfigurationResult)

        If result.Success Then

            Dim webconfig As String = HostingEnvironment.MapPath("~/web.config")
            result.Add("Atualização da configuração:", False, True)

            If File.Exists(webconfig) Then

                Dim content As String = File.ReadAllText(webconfig, System.Text.Encoding.UTF8)
                Dim originalContent As String = content

                content = Regex.Replace(content, "(?i)\[APPPATH\]", Path.GetDirectoryName(webconfig))
                ' Removes the whole <add .../> element that holds ValdaRex.SetupMode. SetupMode
                ' then reads its default false, so Setup will not run again.
                content = Regex.Replace(content, "(?im)\<add[^>]+?valdarex\.setupmode[^>]+?/\>", String.Empty)

                If Not originalContent.Equals(content, StringComparison.OrdinalIgnoreCase) Then
                    ' Without an encoding argument, File.WriteAllText writes UTF-8 without a
                    ' byte-order mark.
                    File.WriteAllText(webconfig, content)
                    result.Add("web.config atualizado com sucesso")
                End If

            Else
                result.Add("web.config não encontrado.", True)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Example: a UI culture of pt-BR gives "pt", which selects language-pt.sql.
    ''' </summary>
    Public Function UpdateLanguage() As ConfigurationResult
        Dim newLanguage = System.Globalization.CultureInfo.CurrentUICulture.TwoLetterISOLanguageName.ToLower()
        Return UpdateLanguage(newLanguage)
    End Function

    ''' <summary>
    ''' Maps the path through HttpContext.Current, so this needs an active request. A missing file
    ''' adds an error. The cache is cleared whether or not the script ran.
    ''' </summary>
    Private Function UpdateLanguage(ByVal newLanguage As String) As ConfigurationResult

        Dim file As String = HttpContext.Current.Server.MapPath(String.Format("~/WFResources/Common/Setup/language-{0}.sql", newLanguage))
        Dim result = New ConfigurationResult

        If Files.FileExists(file) Then

            Try

                Configurator.ExecuteSQLFile(file)
                result.Add(String.Format("Mensagens atualizadas com sucesso para '{0}'", newLanguage))

            Catch ex As Exception
                result.Add("Erro ao executar o arquivo de regionalização.", ex)
            End Try

        Else
            result.Add(String.Format("Arquivo {0} nao encontrado !", file), True)
        End If

        CacheManagement.ClearAllCache()
        Return result

    End Function

    ''' <summary>
    ''' Sets the culture and uiCulture of the globalization element in web.config when the current
    ''' culture differs, ignoring letter case, and then loads that language's messages. The
    ''' globalization element and both attributes must exist, because they are dereferenced
    ''' directly.
    ''' </summary>
    Public Function ChangeLanguage(ByVal newLanguage As String)

        Dim webConfig As New System.Xml.XmlDocument
        Dim webConfigVirtualPath As String = HttpContext.Current.Server.MapPath("~/web.config")
        webConfig.Load(webConfigVirtualPath)

        Dim objNode As System.Xml.XmlNode = webConfig.SelectNodes("configuration/system.web/globalization")(0)

        If objNode.Attributes("culture").Value.ToLower() <> newLanguage.ToLower() Then
            objNode.Attributes("culture").Value = newLanguage
            objNode.Attributes("uiCulture").Value = newLanguage
            ' Saving web.config makes ASP.NET restart the application.
            webConfig.Save(webConfigVirtualPath)
        End If

        ' Example: "pt-BR" becomes "pt", so the script language-pt.sql is loaded.
        If newLanguage.Contains("-") = True Then newLanguage = newLanguage.Split("-"c)(0)
        Return UpdateLanguage(newLanguage.ToLower())

    End Function

End Module
