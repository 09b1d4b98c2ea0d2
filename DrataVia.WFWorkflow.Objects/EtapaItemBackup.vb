''' <summary>
''' Holds a backup timestamp, a step item and its action items together.
''' </summary>
Public Class EtapaItemBackup

#Region "Propriedades"

#Region "Public"
    Public Property BackupTime As DateTime
    Public Property EtapaItemInfo As EtapaItem
    Public Property AcoesItem As List(Of AcaoItem)

#End Region

#End Region

End Class
