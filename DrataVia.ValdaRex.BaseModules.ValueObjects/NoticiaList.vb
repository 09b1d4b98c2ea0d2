' Maps WCNOT_NOTICIA rows with Noticia's table and id column, but only four of its columns plus
' the same section link.
Imports DrataVia.DataMapper.DMPAttributes

'''<summary>
'''A news item as the admin list shows it: title, creation, creator and sections.
'''</summary>
<Serializable(), DMPTableClass("ValdaRex", "WCNOT_NOTICIA")> _
Public Class NoticiaList
    <DMPIdProperty("NOT_N_ID", 0, False)> _
    Public Overridable Property Id As Int32
    <DMPProperty("NOT_C_TITULO", 250, Nothing, False, False)> _
    Public Overridable Property Titulo As String
    <DMPProperty("NOT_D_CRIACAO", 0, Nothing, False, False)> _
    Public Overridable Property Criacao As Date
    <DMPProperty("NOT_N_CRIADOR", 0, Nothing, False, False)> _
    Public Overridable Property Criador As Int32
    ''' <summary>
    ''' Same join table and key columns as Noticia.Editorias, with no cascade; the list starts
    ''' empty, never Nothing.
    ''' </summary>
    <DMPManyToMany(GetType(Editoria), "NED_N_NOT_N_ID", "NED_N_EDT_N_ID", "WCNED_NOTICIA_EDITORIA", DMPCascade.None, False, False)> _
    Public Overridable Property Editorias As IList(Of Editoria) = New List(Of Editoria)
End Class
