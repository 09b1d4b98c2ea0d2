Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Constantes.Importacao
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.WFWorkflow.Objects.Execucao
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Services.Processo
Imports DrataVia.WFWorkflow.Objects.Events
Imports DrataVia.WFWorkflow.Services.Tools
Imports DrataVia.WFWorkflow.Services.ItemProcesso
Imports DrataVia.WFWorkflow.Services.ItemWorkflow
Imports DrataVia.WFWorkflow.Services.UI

''' <summary>
''' Holds the module's identity members; the remaining interface members of the three interfaces are
''' spread over the partial files of this class.
''' </summary>
Public Class AdicionaGrupo1
    Inherits LorvavexComponentFactory
    Implements IWFLModule, IWFLBlindExec, IWFLDueExec
    ''' <summary>
    ''' Always False, marking this module as one that runs without a user interaction step.
    ''' </summary>
    Public ReadOnly Property IsInteractive As Boolean Implements IWFLModule.IsInteractive
        Get
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Returns the same fixed GUID text on every call, so the value must stay stable for this
    ''' module to be recognised consistently.
    ''' </summary>
    Public ReadOnly Property ModuleGuid As String Implements IWFLModule.ModuleGuid
        Get
            Return "041BD21B-17A1-4DCF-B49B-A7DC392AA1C0"
        End Get
    End Property
End Class
