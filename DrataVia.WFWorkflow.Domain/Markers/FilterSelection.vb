' Int16-backed enum, visible only within its assembly, offering three fixed choices.
Imports DrataVia.WFWorkflow.Domain
Namespace Global.DrataVia.WFWorkflow.Domain.Markers

    Friend Enum FilterSelection As Int16
        Main = 0

        Other = 1

        All = 2
    End Enum


End Namespace
