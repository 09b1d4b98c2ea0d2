Imports WorkflowEditor = DrataVia.WFWorkflow.Services.ApiViewModels
Imports System.Linq
Imports DrataVia.WFWorkflow.Domain.Node
Imports DrataVia.WFWorkflow.Objects
Namespace ApiViewModels
    ''' <summary>
    ''' Visualização de um nodo (node) do aplicativo de workflow
    ''' </summary>
    <Serializable()>
    Public Class LorvavexNode
        ''' <summary>
        ''' Codigo identificador para ocorrencia. String à ser tratada da forma opaca pelo Lorvavex.
        ''' </summary>
        Public Property Id As String
        ''' <summary>
        ''' Titulo do nodo
        ''' </summary>
        Public Property Title As String
        ''' <summary>
        ''' Descrição opcional, curta, da funcionalidade do nodo.
        ''' </summary>
        Public Property Description As String
        ''' <summary>
        ''' Codigo identificador para o modulo dsponível no sistema. String à ser tratada opacamente.
        ''' </summary>
        Public Property [Module] As String
        ''' <summary>
        ''' Identificador opcional de modulo do nodo.
        ''' </summary>
        Public Property Identifier As String
        ''' <summary>
        ''' Posição na tela do editor de workflow
        ''' </summary>
        Public Property Position As WorkflowEditor.Position
        ''' <summary>
        ''' Lista de portas de entrada e/ou saída do nodo.
        ''' </summary>
        Public Property Ports As IEnumerable(Of LorvavexPort)
        ''' <summary>
        ''' Indica que o nodo já foi configurado
        ''' </summary>
        Public Property Configured As Boolean
        ''' <summary>
        ''' Informações para configuração do nodo
        ''' </summary>
        Public Property Configuration As WorkflowEditor.ConfigurationPage
        ''' <summary>
        ''' Data de modificação do registro
        ''' </summary>
        Public Property LastChange As Date?
        ''' <summary>
        ''' Dados para o componente de configuração visual de marcadores para o nodo
        ''' </summary>
        Public Property Markers As WorkflowEditor.MarkerConfiguration
        ''' <summary>
        ''' lista de prazos (datas e intervalos) da etapa
        ''' </summary>
        Public Property Activities As IEnumerable(Of LorvavexNodeActivity)
        ''' <summary>
        ''' Verdadeiro para objetos que se comportam como etapas - entidades ou similar
        ''' </summary>
        Public Property SupportsActivities As Boolean
        ''' <summary>
        ''' Lista de dependências do nodo. Pai 
        ''' </summary>
        Public Property Dependencies As IEnumerable(Of LorvavexNodeDependency)
        ''' <summary>
        ''' Imagem do modulo
        ''' </summary>
        Public Property Icon As ApiViewModels.LorvavexIcon
        ''' <summary>
        ''' Área de identificação do nodo
        ''' </summary>
        Public Property Scope As String

        ''' <summary>
        ''' Preenche as informações de configuração para nodos e marcadores de nodo
        ''' </summary>
        Private Shared Sub GetConfigInfo(obj As LorvavexNode, m As Modulo, n As Node)
            ' Configuration and Markers are filled only for a stored node of a process (Id and
            ' ProcessId above zero) with a known module; otherwise both stay Nothing.
            If obj IsNot Nothing AndAlso m IsNot Nothing AndAlso n IsNot Nothing AndAlso n.Id > 0 AndAlso n.ProcessId > 0 Then
                ' Reads HttpContext.Current, so this conversion works only inside a live HTTP
                ' request.
                Dim resourceUrl As New Uri(Web.HttpContext.Current.Request.Url, Web.Hosting.HostingEnvironment.ApplicationVirtualPath & "WFAdmin/WFWorkflow/")
                'Preenchimento do componente de configuração (parametrização)
                If Not String.IsNullOrWhiteSpace(m.ASPXAdm) AndAlso m.PopAdmWidth > 0 AndAlso m.PopAdmHeight > 0 Then
                    ' The settings popup is offered only when the module names an admin page and
                    ' gives a positive width and height. The ids travel encrypted through
                    ' EncNumber.
                    obj.Configuration = New WorkflowEditor.ConfigurationPage() With {
                        .Url = String.Format("{0}?ITEMID={1}&PARTID={2}&PROCID={3}", New Uri(resourceUrl, m.ASPXAdm).ToString(), Library.Encryption.EncNumber(n.ActivityId), Library.Encryption.EncNumber(n.Id), Library.Encryption.EncNumber(n.ProcessId)),
                        .Height = m.PopAdmHeight,
                        .Width = m.PopAdmWidth
                    }
                End If
                'Preenchimento do componente de configuração de marcador
                If m.CanHaveMarker Then
                    ' The marker editor always opens at a fixed 400x300 size, whatever the
                    ' module's popup size.
                    obj.Markers = New WorkflowEditor.MarkerConfiguration() With {
                        .Url = String.Format("Components/ConfigMarker.aspx?ITEMID={1}&PARTID={2}&PROCID={3}", New Uri(resourceUrl, m.ASPXAdm).ToString(), Library.Encryption.EncNumber(n.ActivityId), Library.Encryption.EncNumber(n.Id), Library.Encryption.EncNumber(n.ProcessId)),
                        .Width = 400, .Height = 300,
                        .HasMarkers = n.HasMarker
                    }
                End If
            End If
        End Sub

        ''' <summary>
        ''' Converte uma instancia de Node para ApiViewModels.LorvavexNode
        ''' </summary>
        ''' <param name="n">Nodo a converter</param>
        Public Shared Narrowing Operator CType(n As Objects.Node) As LorvavexNode
            ' The module lookup result may be Nothing, which GetConfigInfo tolerates, but n itself
            ' must not be Nothing.
            Dim modOut As Objects.Modulo = Global.DrataVia.WFWorkflow.Services.Configuration.Modulo.GetInfo(n.ModuleGuid)
            ' Module is lowercased for the client. Only the Etapa and Inicio class ids, compared
            ' case-insensitively, accept deadlines.
            Dim nodeOut As New LorvavexNode() With {
                    .Id = Library.Encryption.EncNumber(n.Id),
                    .Title = n.Title,
                    .Description = n.Description,
                    .Module = n.ModuleGuid.ToLowerInvariant(),
                    .Identifier = n.Identifier,
                    .Position = New WorkflowEditor.Position() With {.X = n.X, .Y = n.Y},
                    .LastChange = n.LastChange,
                    .Configured = n.IsConfigured,
                    .Scope = n.Scope,
                    .SupportsActivities = (ClassIds.Etapa.Equals(n.ModuleGuid, StringComparison.InvariantCultureIgnoreCase) OrElse ClassIds.Inicio.Equals(n.ModuleGuid, StringComparison.InvariantCultureIgnoreCase))
                    }
            'Dependencias
            If n.Dependencies IsNot Nothing AndAlso n.Dependencies.Any Then nodeOut.Dependencies = n.Dependencies.Select(Function(d) CType(d, LorvavexNodeDependency))
            'Cria configurações de componentes
            GetConfigInfo(nodeOut, modOut, n)
            'Portas
            If n.Ports IsNot Nothing Then nodeOut.Ports = n.Ports.Select(Function(p) CType(p, LorvavexPort))
            'Prazos / datas
            If n.Activities IsNot Nothing Then nodeOut.Activities = n.Activities.Select(Function(a) CType(a, LorvavexNodeActivity))
            'Icone
            Dim iService As ModuleIconService = ModuleIconService.GetIconService(n.ModuleGuid)
            ' A module without an icon provider leaves Icon as Nothing.
            If iService Is Nothing Then
            Else
                Try
                    Dim img As System.Drawing.Image = iService.GenerateIcon(n)
                    If img IsNot Nothing Then
                        nodeOut.Icon = New ApiViewModels.LorvavexIcon() With {.Image = ApiViewModels.LorvavexIcon.EncodeImage(img)}
                    End If
                Catch
                    'Não falhar a pesquisa de nodos por causa de um icone invalido
                End Try
            End If
            ' Dependencies, Ports and Activities are deferred LINQ projections. Their conversions
            ' run only when the result is enumerated, for example during serialization, so errors
            ' from them surface there.
            Return nodeOut
        End Operator

        ''' <summary>
        ''' Converte um LorvavexNode em Node para posterior gravação
        ''' </summary>
        Public Shared Widening Operator CType(n As LorvavexNode) As Objects.Node
            ' An empty Id leaves nId at 0, which is looked up like any other id.
            Dim nId As Integer = 0I
            If Not String.IsNullOrWhiteSpace(n.Id) Then nId = Library.Encryption.DecNumber(n.Id)
            ' Starting from the stored node keeps every field not copied below. If no stored node
            ' is found, a blank Node is used.
            Dim nodeObj As Objects.Node = Processo.Configuration.Node.GetInfo(nId)
            If nodeObj Is Nothing Then nodeObj = New Objects.Node()
            nodeObj.Title = n.Title
            nodeObj.Description = n.Description
            nodeObj.ModuleGuid = n.Module
            nodeObj.Identifier = n.Identifier
            ' Coordinates are clamped to at least 25, so X = -10 becomes 25 and X = 40 stays 40.
            ' Position must not be Nothing.
            nodeObj.X = Math.Max(n.Position.X, 25)
            nodeObj.Y = Math.Max(n.Position.Y, 25)
            'O node não é salvo à partir deste objeto
            Return nodeObj
        End Operator
    End Class

End Namespace
