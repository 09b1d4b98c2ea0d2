' Converts workflow deadline activities (Prazo) and node dependencies between domain objects and
' the API models that the Lorvavex process editor uses. The narrowing operators build outgoing
' models: numeric ids are encrypted, and a configuration-page URL and popup size are attached. The
' widening operator turns an incoming activity back into a Prazo by loading the stored record, or
' a blank one if none exists, and then overlaying fields from the model.
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.Library
Imports System.Web
Imports System.Web.Hosting

Namespace ApiViewModels
    Public Class ConfigurationPage
        Public Property Url As String

        Public Property Width As Integer

        Public Property Height As Integer

    End Class

    Public Class MarkerConfiguration
        Inherits ConfigurationPage

        Public Property HasMarkers As Boolean
    End Class

    Public Class LorvavexNodeActivity

        Public Property Id As String

        Public Property Title As String


        Public Property Identifier As String

        Public Property [Module] As String

        Public Property Configured As Boolean

        Public Property Configuration As ConfigurationPage

        ''' <summary>
        ''' Needs a live HttpContext, because the URL's scheme and host come from the current
        ''' request. Every id in Id and in the query string is encrypted with EncNumber. The popup
        ''' Width and Height are taken from the activity's module.
        ''' </summary>
        Public Shared Narrowing Operator CType(a As Prazo) As LorvavexNodeActivity
            Dim fullUrl As New Uri(HttpContext.Current.Request.Url, HostingEnvironment.ApplicationVirtualPath & "WFAdmin/WFWorkflow/Components/PrazoConfig.aspx")
            Dim _Modulo As Objects.Modulo = DrataVia.WFWorkflow.Domain.Modulo.GetInfo(a.ModuloId)

            Dim encActivityId = Encryption.EncNumber(a.Id)
            Dim encProcessId = Encryption.EncNumber(a.Etapa.ProcessoId)
            Dim encOperationId = Encryption.EncNumber(a.Etapa.Id)
            Dim encModuleId = Encryption.EncNumber(a.ModuloId)

            Return New LorvavexNodeActivity With {.Id = encActivityId, .Title = a.Nome, .Identifier = a.Identifier, .[Module] = _Modulo.Guid, .Configured = a.IsConfigured, .Configuration = New ConfigurationPage With {.Url = $"{fullUrl.ToString}?PRAZOID={encActivityId}&PROCID={encProcessId}&ETAPAID={encOperationId}&MODULOID={encModuleId}", .Width = _Modulo.PopAdmWidth, .Height = _Modulo.PopAdmHeight}}

        End Operator

        Public Shared Widening Operator CType(a As LorvavexNodeActivity) As Prazo
            Dim prazoInfo As Prazo = Nothing

            If a IsNot Nothing Then
                ' TryDecodeId reverses the encrypted Id. If no stored Prazo is found, a default is
                ' used with empty strings and TipoAcao.Nenhuma.
                prazoInfo = DrataVia.WFWorkflow.Domain.Prazo.GetInfo(LorvavexProcessController.TryDecodeId(a.Id))

                prazoInfo = If(prazoInfo, New Prazo With {.Valor = String.Empty, .ParamAcao = String.Empty, .Acao = Constantes.TipoAcao.Nenhuma, .Cor = String.Empty, .Nome = String.Empty})

                ' The precedence differs per field: a non-Nothing Title replaces the stored name,
                ' but a stored Identifier is kept and the incoming one is used only when the
                ' stored value is Nothing.
                prazoInfo.Nome = If(a.Title, prazoInfo.Nome)
                prazoInfo.Identifier = If(prazoInfo.Identifier, a.Identifier)

                ' An unknown module Guid leaves ModuloId as loaded or defaulted.
                Dim _Modulo As Objects.Modulo = DrataVia.WFWorkflow.Domain.Modulo.GetInfobyGuid(a.Module)
                If _Modulo IsNot Nothing Then
                    prazoInfo.ModuloId = _Modulo.Id
                End If
            End If

            ' Returns Nothing when the input model is Nothing.
            Return prazoInfo
        End Operator
    End Class


    Public Class LorvavexNodeDependency
        ''' <summary>
        ''' The Node Dependency Id
        ''' </summary>
        Public Property Id As String

        ''' <summary>
        ''' The Node Activity to which depends on
        ''' </summary>
        Public Property Dependency As String

        ''' <summary>
        ''' The node activity position in which depends from dependency activity
        ''' </summary>
        Public Property Position As Integer


        Public Property DependencyPosition As Integer

        Public Property Color As String

        Public Shared Narrowing Operator CType(d As NodeDependency) As LorvavexNodeDependency

            ' If the depended-on node is not found, the ?. operators leave Dependency and Color as
            ' Nothing. Position takes the dependency's DependentPosition.
            Dim _Node As Objects.Node = DrataVia.WFWorkflow.Domain.Node.GetInfo(d.DependencyNodeId)


            Return New LorvavexNodeDependency With {.Id = d.Id.ToString(), .Dependency = _Node?.Identifier, .Color = _Node?.NodeColor, .DependencyPosition = d.DependencyPosition, .Position = d.DependentPosition}

        End Operator


    End Class

End Namespace
