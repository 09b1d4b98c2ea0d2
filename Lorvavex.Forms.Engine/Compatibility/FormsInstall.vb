' Offers a one-time setup action that installs the forms feature in the portal. Enabled is true
' only when the settings flag is on and the two GUID-identified records are not both found.
' ExecuteSetup runs the SQL setup script first, imports the form and report page modules only if
' the script step produced no error, and then clears all cache. Every step appends messages and
' error flags to one shared ExecResult list, and later steps inspect that list to decide whether
' to continue.
Imports System.Web
Imports Lorvavex.Forms.Management
Imports DrataVia.ValdaRex.PortalCore
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.ValdaRex.Management
Imports DrataVia.Library

Namespace Compatibility
''' <summary>
''' Abilita o Lorvavex.Forms
''' </summary>
Public Class FormsInstall
    Inherits PortalConfigProvider

    Public Overrides ReadOnly Property ControlIdentifier() As String
        Get
            Return "ZURIFORMSINSTALL"
        End Get
    End Property

    Public Overrides Function PrepareMigration(execParam As String) As List(Of String)
        Return Nothing
    End Function

    Public Overrides Function ExecuteMigration(execParam As String) As List(Of ExecResult)
        Return Nothing
    End Function

    Public Overrides ReadOnly Property SetupButtonText() As String
        Get
            Return "Instalar novo forms"
        End Get
    End Property

    ''' <summary>
    ''' The setup button is offered only while the flag is on and installation is not detected; once
    ''' both lookups in IsFormsInstalled succeed, it is hidden.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return IsFormsEnabled() AndAlso Not IsFormsInstalled()
        End Get
    End Property

    Friend Shared Function IsFormsEnabled() As Boolean
        ' Reads a boolean setting, passing False as the fallback value.
        Return DrataVia.Library.Settings.GetSetting(Of Boolean)("Lorvavex.Forms.UseLorvavexForms", False)
    End Function

    Friend Shared Function IsFormsInstalled() As Boolean
        ' Installation counts as present only when both the page module and the workflow module
        ' record are found with an Id of at least 1; a missing record or an Id below 1 in either
        ' returns False.
        Dim xMod = DrataVia.ValdaRex.Management.Modules.GetByGuid("351A6EC9-1362-456B-B827-7406D72D0CE8")
        If xMod Is Nothing OrElse xMod.Id < 1 Then Return False

        Dim scr = DrataVia.WFWorkflow.Services.Configuration.Modulo.GetInfo("08C0F195-D685-49D3-94BA-0FFAB06E2C1A")
        If scr Is Nothing OrElse scr.Id < 1 Then Return False

        'yes, it's installed!
        Return True
    End Function

    Public Overrides ReadOnly Property ControlPriority() As Integer
        Get
            Return 61
        End Get
    End Property

    Public Overrides Function ExecuteSetup(execParam As String) As List(Of ExecResult)
        Dim retList As New List(Of ExecResult)
        'header
        Dim res1 As New ExecResult With {.ExecMessage = "Instalação do Forms 2024-Q2", .IsHeader = True}
        retList.Add(res1)

        ExecuteScript(retList)

        'só executa instalação de módulos se não tiver erro
        If retList.Where(Function(r) r.IsError = True).Select(Function(r) r).Any Then Return retList

        InstallModules(retList)

        ' The reload prompt is added only when neither the script step nor any module import
        ' flagged an error.
        If Not retList.Where(Function(r) r.IsError = True).Select(Function(r) r).Any Then
            retList.Add(New ExecResult With {.ExecMessage = "== RECARREGUE A PÁGINA PARA CONTINUAR A INSTALAÇÃO =="})
        End If

        ' Runs after module import whatever its outcome, including when an import failed.
        CacheManagement.ClearAllCache()

        Return retList
    End Function

    Private Sub ExecuteScript(ByRef retList As List(Of ExecResult))
        ' The path is resolved through the current HTTP context, so this must run inside a web
        ' request.
        Dim sqlpath As String = HttpContext.Current.Server.MapPath("/WFResources/Common/Setup/LorvavexForms.Setup.sql")
        If IO.File.Exists(sqlpath) Then
            Try
                DataTools.ExecuteSQLFile(sqlpath, "WFFramework")
                retList.Add(New ExecResult With {.ExecMessage = "Script executado com sucesso!"})
            Catch ex As Exception
                ' The full exception text goes to the monitoring event log, while the result list
                ' only gets a generic message.
                DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "LorvavexForms.Setup", ex.ToString, DrataVia.Monitoring.EventCodes.Internal_Error_Fatal, Nothing)
                retList.Add(New ExecResult With {.ExecMessage = "Erro na execução do script!", .IsError = True})
            End Try
        Else
            retList.Add(New ExecResult With {.ExecMessage = "Script não encontrado!", .IsError = True})
        End If
    End Sub

    Private Sub InstallModules(ByRef retList As List(Of ExecResult))
        Dim res As DrataVia.ValdaRex.ValueObjects.Constants.ModuleImportResult

        Dim xModule = DrataVia.ValdaRex.Management.Modules.GetByGuid("351A6EC9-1362-456B-B827-7406D72D0CE8")
        ' A module is imported only when the lookup by GUID returns Nothing or Id 0; a module that
        ' is already present adds no message.
        If xModule Is Nothing OrElse xModule.Id = 0 Then
            'se o módulo não existe, instala   
            DrataVia.ValdaRex.Management.Modules.ImportModule("LorvavexForms/LorvavexForm.ascx", res)
            If res = DrataVia.ValdaRex.ValueObjects.Constants.ModuleImportResult.Success Then
                retList.Add(New ExecResult With {.ExecMessage = "Instalação do módulo de formulário na página executado com sucesso!"})
            Else
                retList.Add(New ExecResult With {.ExecMessage = "Erro na instalação do módulo de formulário na página!", .IsError = True})
            End If
        End If

        ' The same res variable is reused; ImportModule sets it again before this second check
        ' reads it.
        xModule = DrataVia.ValdaRex.Management.Modules.GetByGuid("6573ED14-FBF3-4270-AE4F-61FC7212ACF5")
        If xModule Is Nothing OrElse xModule.Id = 0 Then
            'se o módulo não existe, instala   
            DrataVia.ValdaRex.Management.Modules.ImportModule("LorvavexForms/LorvavexReport.ascx", res)
            If res = DrataVia.ValdaRex.ValueObjects.Constants.ModuleImportResult.Success Then
                retList.Add(New ExecResult With {.ExecMessage = "Instalação do módulo de relatórios na página executado com sucesso!"})
            Else
                retList.Add(New ExecResult With {.ExecMessage = "Erro na instalação do módulo de relatórios na página!", .IsError = True})
            End If
        End If
    End Sub
End Class
End Namespace
