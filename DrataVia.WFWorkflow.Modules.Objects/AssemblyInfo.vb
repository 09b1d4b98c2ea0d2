' The step modules' domain part reads the Friend members of the service settings (error outputs, tested hashes).
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("DrataVia.WFWorkflow.Modules.Domain")>
