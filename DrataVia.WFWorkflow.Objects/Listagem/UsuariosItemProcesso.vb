' Maps user rows with a name and email. ItemProcessId has no mapping attribute, so callers must
' set it.
Imports DrataVia.DataMapper.DMPAttributes

Namespace Listagem
<Serializable()>
<DMPTableClass("WFWorkflow", "WFUSR_USER")>
Public Class UsuariosItemProcesso

    Public Property ItemProcessId As Integer


    <DMPIdProperty("USR_N_ID")>
    Public Property UserId As Integer

    <DMPProperty("USR_C_FULLNAME")>
    Public Property UserFullName As String

    <DMPProperty("USR_C_EMAIL")>
    Public Property UserMail As String


    Public ReadOnly Property FirstName As String
        Get
            ' Cuts the full name to its first 15 characters instead of splitting at a space. A
            ' 20-character name returns its first 15.
            Return If(UserFullName.Length > 15, UserFullName.Substring(0, 15), UserFullName)
        End Get
    End Property

    Public ReadOnly Property ShortEmail As String
        Get
            Return If(UserMail.Length > 15, UserMail.Substring(0, 15), UserMail)
        End Get
    End Property
End Class
End Namespace
