' The workflow services facade (DrataVia.WFWorkflow.Services) forwards to the domain's Friend modules and members (Markers.Configuration,
' ItemReaders, Engine.GPS, Engine.SLAExec, Context.AttachmentData, Pendencies, Social, ...).
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("DrataVia.WFWorkflow.Services")>
