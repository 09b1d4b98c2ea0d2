' Adds form fields to a workflow item as a module with no configuration of its own. It can run
' three ways: Initialize, the blind ExecMethod, or deferred execution, where PrepareExec turns the
' parameters into JSON and the five-argument ExecMethod reads them back. Each way builds
' FormExecParams through Tools.GetExecParams and passes them to Tools.AttachFormFields with the
' glossary text "attform" and ModuleGuid. The documentation members look up text and dependencies
' in Tools under the key "attachform".
Imports DrataVia.WFWorkflow.Objects
Imports IWFLModule = DrataVia.WFWorkflow.Objects.Interfaces.IWFLModule
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.WFWorkflow.Objects.Execucao
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.WFWorkflow.Library
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.SelbeRa.Management
Imports DrataVia.SelbeRa.Engine
Imports DrataVia.SelbeRa.Structs
Imports Newtonsoft.Json


Public Class AttachForm
    Inherits System.Web.UI.UserControl
    Implements IWFLModule
    Implements DrataVia.WFWorkflow.Objects.Interfaces.IWFLDocumentation
    Implements DrataVia.WFWorkflow.Objects.Interfaces.IWFLDueExec
    Implements DrataVia.WFWorkflow.Objects.Interfaces.IWFLBlindExec

    ''' <summary>
    ''' Initialize below raises ReturnItem by itself as soon as the attach finishes, so it needs no
    ''' user input.
    ''' </summary>
    Public ReadOnly Property IsInteractive As Boolean Implements IWFLModule.IsInteractive
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Every AttachFormFields call receives this value as the module identifier, so it has to stay
    ''' the same.
    ''' </summary>
    Public ReadOnly Property ModuleGuid As String Implements IWFLModule.ModuleGuid
        Get
            Return "3CB57AE4-1FF2-458C-BE50-D53F720FB9D3"
        End Get
    End Property

    Public Event ReturnItem(ResultCode As RetornoAtividade, NextActivities As List(Of Integer)) Implements IWFLModule.ReturnItem

    ''' <summary>
    ''' Left empty because the module keeps no configuration, which is why RecuperaConfig returns an
    ''' empty string.
    ''' </summary>
    Public Sub GravaConfig(importIdentifier As String, processoId As Integer, atividadeId As Integer, configuracao As String, updateValue As Boolean) Implements IWFLModule.GravaConfig

    End Sub

    Public Function RecuperaConfig(atividadeId As Integer) As String Implements IWFLModule.RecuperaConfig
        'não existe configuracao a retornar
        Return String.Empty
    End Function

    ''' <summary>
    ''' Callers get Nothing here, not an empty sequence, so they have to handle null.
    ''' </summary>
    Public Function RelatedItems(atividadeId As Integer) As IEnumerable(Of RelatedItemsInfo) Implements IWFLModule.RelatedItems
        Return Nothing
    End Function

    ''' <summary>
    ''' Reports success because the module stores nothing for an activity.
    ''' </summary>
    Public Function DeleteItem(AtividadeId As Integer) As Boolean Implements IWFLModule.DeleteItem
        Return True
    End Function

    ''' <summary>
    ''' Returns True without attaching anything; the blind attach is done by ExecMethod.
    ''' </summary>
    Function BlindExecute(AtividadeId As Integer) As Boolean Implements IWFLBlindExec.BlindExecute
        Return True
    End Function

    ''' <summary>
    ''' The documentation lookups use the key "attachform", which differs from the glossary key
    ''' "attform" used for the attach.
    ''' </summary>
    Public Function GetDescription(itemId As Integer) As String Implements IWFLDocumentation.GetDescription
        Return Tools.GetDescription(itemId, "attachform")
    End Function

    Public Function GetExternalDependencies(itemId As Integer) As List(Of String) Implements IWFLDocumentation.GetExternalDependencies
        Return Tools.GetExternalDependencies(itemId, "attachform")
    End Function

    Public Function GetComments(itemId As Integer) As String Implements IWFLDocumentation.GetComments
        Return Tools.GetComments(itemId, "attachform")
    End Function

    Public Function GetInternalDependencies(itemId As Integer) As List(Of String) Implements IWFLDocumentation.GetInternalDependencies
        Return Tools.GetInternalDependencies(itemId, "attachform")
    End Function

    ''' <summary>
    ''' First step of deferred execution: the parameters are resolved now, and the JSON string is
    ''' what the five-argument ExecMethod later deserializes.
    ''' </summary>
    Public Function PrepareExec(ByRef itemParams As ItemParametro) As String Implements IWFLDueExec.PrepareExec
        Dim attExecParams As FormExecParams = Tools.GetExecParams(Me, itemParams, False)

        Return JsonConvert.SerializeObject(attExecParams)
    End Function

    Public Sub Initialize(Item As ItemParametro, ParamId As Integer) Implements IWFLModule.Initialize
        Dim attExecParams As FormExecParams = Tools.GetExecParams(Me, Item, False)
        Tools.AttachFormFields(attExecParams, MngGlossary.GetText("attform"), ModuleGuid, False, False)

        ' Passes an empty list, not Nothing, so handlers receive no next activities; ParamId plays
        ' no part.
        RaiseEvent ReturnItem(RetornoAtividade.Sucesso, New List(Of Integer))
    End Sub

    Public Function ExecMethod(ByRef ExecParams As ExecParametros) As RetornoAtividade Implements IWFLBlindExec.ExecMethod
        Try
            Dim attExecParams As FormExecParams = Tools.GetExecParams(Me, ExecParams.ItemInfo, False)
            Tools.AttachFormFields(attExecParams, MngGlossary.GetText("attform"), ModuleGuid, False, False)

            Return RetornoAtividade.Sucesso
        Catch ex As Exception
            ' Failures are logged under the name "FormFiller Exec" and returned as Erro instead of
            ' being thrown.
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "FormFiller Exec", ex.ToString)
            Return RetornoAtividade.Erro
        End Try
    End Function

    ''' <summary>
    ''' There is no Try here, so deserialization or attach errors reach the caller. Only
    ''' executeParams is read; the id arguments are ignored.
    ''' </summary>
    Public Sub ExecMethod(atividadeId As Integer, etapaItemId As Integer, itemProcessoId As Integer, userId As Integer, executeParams As String) Implements IWFLDueExec.ExecMethod
        Dim cParams As FormExecParams = JsonConvert.DeserializeObject(Of FormExecParams)(executeParams)
        Tools.AttachFormFields(cParams, MngGlossary.GetText("attform"), ModuleGuid, False, False)
    End Sub
End Class
