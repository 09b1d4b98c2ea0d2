' Maps one inbox row from the WFWorkflow data source onto a WorkAreaListFactory entry, holding the
' step item key and the process item number through overridden properties. Identity rests on
' EtapaItemId alone, so two entries with the same step item but different ItemProcessoId count as
' equal and hash alike.
Imports DrataVia.DataMapper

Namespace Listagem

<Serializable()> _
<DMPAttributes.DMPTableClass("WFWorkflow", "CaixaEntrada")> _
Public Class CaixadeEntrada
    Inherits WorkAreaListFactory

    Public Sub New()
        MyBase.New()
    End Sub

#Region "   DMPProperty     "

    Private _EtapaItemId As String
    Private _ItemProcessoId As Integer

    <DMPAttributes.DMPIdProperty("ETIID")> _
    Overrides Property EtapaItemId() As String
        Get
            Return Me._EtapaItemId
        End Get
        Set(ByVal Value As String)
            Me._EtapaItemId = Value
        End Set
    End Property

    <DMPAttributes.DMPProperty("ITEMPROCESSOID")> _
    Overrides Property ItemProcessoId() As Integer
        Get
            Return Me._ItemProcessoId
        End Get
        Set(ByVal Value As Integer)
            Me._ItemProcessoId = Value
        End Set
    End Property

#End Region

#Region "   Overrides       "

    ''' <summary>
    ''' Accepts any WorkAreaListFactory, not only CaixadeEntrada, and VB's = operator treats Nothing
    ''' and an empty string as equal keys.
    ''' </summary>
    Overloads Overrides Function Equals(ByVal obj As Object) As Boolean

        If Not TypeOf obj Is WorkAreaListFactory Then Return False

        If Me.EtapaItemId = CType(obj, WorkAreaListFactory).EtapaItemId Then
            Return True
        Else
            Return False
        End If

    End Function

    Overloads Overrides Function GetHashCode() As Integer
        Return EtapaItemId.GetHashCode()
    End Function

#End Region

End Class
End Namespace
