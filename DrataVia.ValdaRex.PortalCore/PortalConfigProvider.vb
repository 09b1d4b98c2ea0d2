Imports System.ComponentModel.Composition
Imports System.ComponentModel.Composition.Hosting
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports DrataVia
Imports DrataVia.Library
Imports DrataVia.Logs
Imports DrataVia.Monitoring
Imports DrataVia.Objects
Imports DrataVia.Objects.ValueObjects
Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.ValueObjects

''' <summary>
''' Classe de controles de configuração do Portal
''' </summary>
''' <remarks></remarks>
<Serializable>
<InheritedExport>
Public MustInherit Class PortalConfigProvider

    ''' <summary>
    ''' Determina o código identificador do controle de configuração, permitindo que outros controles reescrevam 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public MustOverride ReadOnly Property ControlIdentifier As String

    ''' <summary>
    ''' Determina a ordem de renderização dentro da lista de itens.  Em caso de empates, será considerada a ordem do provider 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable ReadOnly Property ControlPriority As Integer
        Get
            ' The default priority is 1. Ties keep the order in which MEF discovered the
            ' providers.
            Return 1
        End Get
    End Property

    ''' <summary>
    ''' Texto default do botão de Setup
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable ReadOnly Property SetupButtonText As String
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Determina se o controle está ativado 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable ReadOnly Property Enabled As Boolean
        Get
            ' The default is False, so a subclass must override this to appear in
            ' GetProviderList.
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Executa as tarefas de configuração da ferramenta
    ''' </summary>
    ''' <remarks></remarks>
    Public MustOverride Function ExecuteSetup(ByVal execParam As String) As List(Of ExecResult)


    ''' <summary>
    ''' Prepara a migração e gera o string XML apropriado
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public MustOverride Function PrepareMigration(ByVal execParam As String) As List(Of String)


    ''' <summary>
    ''' Processa a migração a partir do XML de controle 
    ''' </summary>
    ''' <param name="execParam">Conteúdo XML de controle</param>
    ''' <remarks></remarks>
    Public MustOverride Function ExecuteMigration(ByVal execParam As String) As List(Of ExecResult)


    ''' <summary>
    ''' Estrutura de resultado de execução
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable>
    Public Structure ExecResult
        Public IsError As Boolean
        ''' <summary>
        ''' IsHeader marks a section title line rather than a result.
        ''' </summary>
        Public IsHeader As Boolean
        Public ExecMessage As String
    End Structure

End Class


''' <summary>
''' Static entry point for the setup tools found by MEF.
''' </summary>
Public NotInheritable Class PortalConfigProviders

    ''' <summary>
    ''' Composition runs once, the first time this class is touched. An exception from the
    ''' constructor surfaces as TypeInitializationException, and every later access fails the
    ''' same way.
    ''' </summary>
    Private Shared configProviders As ConfigProviderItems = New ConfigProviderItems

    Public Shared Function GetProviderList() As IEnumerable(Of PortalConfigProvider)

        ' Disabled providers and providers with a blank identifier are hidden here. Lower
        ' ControlPriority values come first.
        Return (From p In configProviders.Providers
                Where p.Enabled AndAlso Not String.IsNullOrWhiteSpace(p.ControlIdentifier)
                Order By p.ControlPriority).ToList()

    End Function

    Public Shared Function GetProvider(ByVal identifier As String) As PortalConfigProvider
        ' Enabled is not checked here. When several providers share an identifier, the one
        ' with the highest priority wins, which is how one tool overrides another. A provider
        ' with a Nothing identifier makes this throw.
        Return (From p In configProviders.Providers
                Where p.ControlIdentifier.Equals(identifier, StringComparison.InvariantCultureIgnoreCase)
                Order By p.ControlPriority Descending).FirstOrDefault()
    End Function

    ''' <summary>
    ''' Instância de Composite que irá buscar os itens dinamicamente
    ''' </summary>
    ''' <remarks></remarks>
    Public NotInheritable Class ConfigProviderItems

        Public Sub New()
            Try
                Using catalog = New AggregateCatalog()
                    ' Adds all the parts found in the directory of this assembly
                    Dim dllPath As String = Path.GetDirectoryName(New Uri(GetType(ConfigProviderItems).Assembly.EscapedCodeBase).LocalPath)
                    ' InheritedExport means every subclass in that folder is picked up without
                    ' its own Export attribute.
                    catalog.Catalogs.Add(DrataVia.Library.MEFHelper.BinCatalog(dllPath))

                    ' Create the CompositionContainer with the parts in the catalog
                    Dim container = New CompositionContainer(catalog)

                    ' Fill the imports of this object
                    container.ComposeParts(Me)
                End Using
            Catch ex As ReflectionTypeLoadException
                Dim sbEx = New StringBuilder()
                sbEx.AppendLine()
                sbEx.AppendLine("Error searching libraries for providers !")
                sbEx.AppendLine("Error caught when loading the library information.")
                sbEx.AppendLine("Error details --->")
                For Each item In ex.Types.Where(Function(itm) itm IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(itm.ToString()))
                    sbEx.AppendLine($"Type Info : {item.ToString()}")
                Next
                ' Loader messages are folded into the message text because the rethrown
                ' Exception does not keep the original as InnerException.
                For Each item In ex.LoaderExceptions.Where(Function(itm) itm IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(itm.Message))
                    sbEx.AppendLine($"Exception message : {item.Message}")
                    sbEx.AppendLine($"Exception details : {item.ToString()}")
                Next
                sbEx.AppendLine("--- End of  details ---")
                Throw New Exception(sbEx.ToString())
            End Try
        End Sub

        <ImportMany()>
        Public Property Providers() As PortalConfigProvider()

    End Class

End Class
