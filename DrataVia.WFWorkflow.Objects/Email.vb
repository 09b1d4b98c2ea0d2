''' <summary>
''' Maps one e-mail record to the WEML_EMAIL table of WFWorkflow, keyed by PrazoId, with a title, a
''' body, a plain-text flag and three recipient strings. The three recipient properties start as
''' String.Empty and their setters ignore Nothing, so they never return Nothing, while Titulo and
''' Texto start as Nothing. Equals and GetHashCode both use PrazoId alone, so two instances with the
''' same PrazoId count as the same e-mail whatever their other fields hold.
''' </summary>
<Serializable()> _
<DataMapper.DMPAttributes.DMPTableClassAttribute("WFWorkflow", "WEML_EMAIL")> _
Public Class Email

    Private _PrazoId As Integer
    <DataMapper.DMPAttributes.DMPIdProperty("EML_N_PRZ_N_CODIGO", 0, True)> _
    Public Property PrazoId() As Integer
        Get
            Return _PrazoId
        End Get
        Set(ByVal value As Integer)
            _PrazoId = value
        End Set
    End Property

    Private _Titulo As String
    <DataMapper.DMPAttributes.DMPProperty("EML_C_TITULO", 500, Nothing, False, False)> _
    Public Property Titulo() As String
        Get
            Return _Titulo
        End Get
        Set(ByVal value As String)
            _Titulo = value
        End Set
    End Property

    Private _Destinatarios As String = String.Empty
    <DataMapper.DMPAttributes.DMPProperty("EML_C_DESTINATARIOS", 300, Nothing, False, False)> _
    Public Property Destinatarios() As String
        Get
            Return _Destinatarios
        End Get
        Set(ByVal value As String)
            ' Assigning Nothing is ignored and keeps the previous value; for example, setting "a"
            ' and then Nothing leaves "a", so to clear the field assign String.Empty instead.
            If value IsNot Nothing Then
                _Destinatarios = value
            End If
        End Set
    End Property

    Private _DestinatariosCopia As String = String.Empty
    <DataMapper.DMPAttributes.DMPProperty("EML_C_DESTINATARIOSCOPIA", 300, Nothing, False, False)> _
    Public Property DestinatariosCopia() As String
        Get
            Return _DestinatariosCopia
        End Get
        Set(ByVal value As String)
            ' Same Nothing guard as Destinatarios: a Nothing value leaves the current copy list
            ' unchanged rather than clearing it.
            If value IsNot Nothing Then
                _DestinatariosCopia = value
            End If
        End Set
    End Property

    Private _DestinatariosCopiaOculta As String = String.Empty
    <DataMapper.DMPAttributes.DMPProperty("EML_C_DESTINATARIOSCOPIAOCULTA", 300, Nothing, False, False)> _
    Public Property DestinatariosCopiaOculta() As String
        Get
            Return _DestinatariosCopiaOculta
        End Get
        Set(ByVal value As String)
            ' The same guard again, so this field too can only be emptied by assigning
            ' String.Empty.
            If value IsNot Nothing Then
                _DestinatariosCopiaOculta = value
            End If
        End Set
    End Property

    Private _Texto As String
    <DataMapper.DMPAttributes.DMPProperty("EML_C_TEXTO", 0, Nothing, False, False)> _
    Public Property Texto() As String
        Get
            Return _Texto
        End Get
        Set(ByVal value As String)
            _Texto = value
        End Set
    End Property

    Private _PlainText As Boolean
    <DataMapper.DMPAttributes.DMPProperty("EML_N_PLAINTEXT", 0, Nothing, False, False)>
    Public Property PlainText As Boolean
        Get
            Return _PlainText
        End Get
        Set(value As Boolean)
            _PlainText = value
        End Set
    End Property

    Public Overrides Function Equals(obj As Object) As Boolean
        Dim other As Email = TryCast(obj, Email)
        ' Only PrazoId is compared; an Email with PrazoId 5 equals any other Email with PrazoId 5
        ' even if Titulo or Texto differ, and a non-Email argument or Nothing gives False.
        If other IsNot Nothing AndAlso PrazoId = other.PrazoId Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Returns PrazoId itself, matching Equals so that equal instances share a hash code.
        Return PrazoId
    End Function

End Class
