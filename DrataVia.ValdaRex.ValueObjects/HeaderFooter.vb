' Holds a header or footer record keyed by Id, with an owner number, alias, editors string and
' page id, named against WPHFT_HEADERFOOTER by DataMapper attributes.
Imports DrataVia.DataMapper.DMPAttributes

<Serializable()> <DMPTableClass("ValdaRex", "WPHFT_HEADERFOOTER")> _
Public Class HeaderFooter
    <DMPIdProperty("HFT_N_ID", 0, False)> _
    Public Overridable Property Id As Integer
    <DMPProperty("HFT_N_OWNER")> _
    Public Overridable Property Owner As Integer
    Private _alias As String
    <DMPProperty("HFT_C_ALIAS")> _
    Public Overridable Property [Alias] As String
        Get
            ' Appending String.Empty turns a Nothing field into "", so neither Alias nor Editors
            ' ever returns Nothing.
            Return Me._alias & String.Empty
        End Get

        Set(ByVal value As String)
            Me._alias = value
        End Set
    End Property
    Private _editors As String
    <DMPProperty("HFT_C_EDITORS")> _
    Public Overridable Property Editors As String
        Get
            Return Me._editors & String.Empty
        End Get

        Set(ByVal value As String)
            Me._editors = value
        End Set
    End Property

    <DMPProperty("HFT_N_PAG_N_ID")> _
   Public Overridable Property PageId As Integer

    ''' <summary>
    ''' Equal only when the argument is exactly a HeaderFooter with the same Id; GetHashCode returns
    ''' that Id, so equal records hash alike.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If obj Is Nothing OrElse obj.GetType IsNot GetType(HeaderFooter) Then Return False
        If Me.Id = DirectCast(obj, HeaderFooter).Id Then Return True _
                                    Else Return False
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return Me.Id
    End Function
End Class
