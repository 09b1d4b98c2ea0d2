' Describes one restore point file: its name, path, alias, process name and timestamp.
Namespace Execucao.Restore
<Serializable()> _
Public Class RestorePointInfo
	Public Property FileName As String
	Public Property ProcessName As String
	Public Property FileTimestamp As DateTime
	Public Property FilePath As String
	Public Property FileAlias As String
End Class
End Namespace
