' Serializable settings for opening an item: content, area, process list, title, popup config and
' display flags, all off by default.
Namespace AreadeTrabalho
<Serializable()> _
Public Class ItemOpenConfig
	Public ContentId As Integer
	Public Processos As String
	Public AreaId As Integer = 0
	Public MostrarDescricao As Boolean = False
	Public IncluirEscondidos As Boolean = False
	Public HighlightMode As Boolean = False
	Public Titulo As String
	Public PopUpConfigId As Integer
End Class
End Namespace
