''' <summary>
''' Event codes of the dynamic reports, each one the base code of the area it is raised under.
''' </summary>
Public Enum MngEventCodes
    UINewReport = DrataVia.Monitoring.EventCodes.SeldaNia
End Enum
