' Serializable page configuration for an item, identified by id and alias, covering tabs,
' sections, SLA and priority display, and attachment display and ordering; ExistingAlias adds
' nothing to Exception.
Namespace AreadeTrabalho
<Serializable()> _
Public Class ItemPageConfig

	Public ConfigId As Integer
	Public ConfigAlias As String
	Public UtilizarTabs As Boolean
	Public SecoesItem As String
	Public IsDefault As Boolean
	Public ShowDataAttachments As Boolean
	Public IsolateAttachments As Boolean
	Public AttachmentHistory As Boolean
	Public AttachmentGroupByType As Boolean
	Public AttachmentOrderField As String
	Public AttachmentOrderAscending As Boolean
	Public ShowStepSLA As Boolean
	Public ShowPriority As Boolean
End Class
Public Class ExistingAlias
	Inherits Exception

End Class
End Namespace
