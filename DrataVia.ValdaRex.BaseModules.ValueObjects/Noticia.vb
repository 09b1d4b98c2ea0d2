Imports DrataVia.DataMapper.DMPAttributes

'''<summary>
'''Represents a news item (Noticia) of the news centre. A news item with a PageId is shown by
'''that portal page; otherwise its Conteudo is shown by the news reader. Editorias links it to its
'''sections through WCNED_NOTICIA_EDITORIA.
'''</summary>
<Serializable(), DMPTableClass("ValdaRex", "WCNOT_NOTICIA")> _
Public Class Noticia
    '''<summary>
    '''Gets or sets the Id.
    '''</summary>
    <DMPIdProperty("NOT_N_ID", 0, False)> _
    Public Overridable Property Id As Int32
    <DMPProperty("NOT_C_TITULO", 250, Nothing, False, False)> _
    Public Overridable Property Titulo As String
    <DMPProperty("NOT_C_SUBTITULO", 250, Nothing, False, False)> _
    Public Overridable Property Subtitulo As String
    <DMPProperty("NOT_C_OLHO", 0, Nothing, False, False)> _
    Public Overridable Property OlhoNoticia As String
    <DMPProperty("NOT_C_FONTE", 250, Nothing, False, False)> _
    Public Overridable Property Fonte As String
    <DMPProperty("NOT_C_CONTEUDO", 0, Nothing, False, False)> _
    Public Overridable Property Conteudo As String
    <DMPProperty("NOT_C_IMGOLHO", 250, Nothing, False, False)> _
    Public Overridable Property ImgOlho As String
    <DMPProperty("NOT_C_IMGBANNER", 250, Nothing, False, False)> _
    Public Overridable Property ImgBanner As String
    <DMPProperty("NOT_D_CRIACAO", 0, Nothing, False, False)> _
    Public Overridable Property Criacao As Date
    '''<summary>
    '''Id of the user who created the item.
    '''</summary>
    <DMPProperty("NOT_N_CRIADOR", 0, Nothing, False, False)> _
    Public Overridable Property Criador As Int32
    '''<summary>
    '''Start and end of publication; Nothing means no limit.
    '''</summary>
    <DMPProperty("NOT_D_INICIO", 0, Nothing, False, False)> _
    Public Overridable Property Inicio As Nullable(Of Date)
    <DMPProperty("NOT_D_FINAL", 0, Nothing, False, False)> _
    Public Overridable Property Final As Nullable(Of Date)
    <DMPProperty("NOT_N_DESTAQUE", 0, Nothing, False, False)> _
    Public Overridable Property Destaque As Boolean
    <DMPProperty("NOT_N_PAG_N_ID", 0, Nothing, False, False)> _
    Public Overridable Property PageId As Int32
    <DMPProperty("NOT_C_READERS", 0, Nothing, False, False)> _
    Public Overridable Property Readers As String
    '''<summary>
    '''Sections of the item.
    '''</summary>
    <DMPManyToMany(GetType(Editoria), "NED_N_NOT_N_ID", "NED_N_EDT_N_ID", "WCNED_NOTICIA_EDITORIA", DMPCascade.None, False, False)> _
    Public Overridable Property Editorias As IList(Of Editoria) = New List(Of Editoria)
End Class
