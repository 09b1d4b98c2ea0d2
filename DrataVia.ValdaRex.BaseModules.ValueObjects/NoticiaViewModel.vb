Imports DrataVia.DataMapper.DMPAttributes

'''<summary>
'''A news item as the portal lists show it, read from the view WCNOT_NOTICIA_VIEW. Editorias holds
'''the ids of its sections wrapped in commas (",3,15,"); Inicio and Final are Date.MinValue when
'''the item has no publication limit.
'''</summary>
<Serializable(), DMPTableClass("ValdaRex", "WCNOT_NOTICIA_VIEW")> _
Public Class NoticiaViewModel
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
    <DMPProperty("NOT_C_IMGOLHO", 250, Nothing, False, False)> _
    Public Overridable Property ImgOlho As String
    <DMPProperty("NOT_C_IMGBANNER", 250, Nothing, False, False)> _
    Public Overridable Property ImgBanner As String
    <DMPProperty("NOT_D_CRIACAO", 0, Nothing, False, False)> _
    Public Overridable Property Criacao As Date
    <DMPProperty("NOT_N_CRIADOR", 0, Nothing, False, False)> _
    Public Overridable Property Criador As Int32
    <DMPProperty("NOT_D_INICIO", 0, Nothing, False, False)> _
    Public Overridable Property Inicio As Date
    <DMPProperty("NOT_D_FINAL", 0, Nothing, False, False)> _
    Public Overridable Property Final As Date
    <DMPProperty("NOT_N_DESTAQUE", 0, Nothing, False, False)> _
    Public Overridable Property Destaque As Boolean
    <DMPProperty("NOT_N_PAG_N_ID", 0, Nothing, False, False)> _
    Public Overridable Property PageId As Int32
    <DMPProperty("NOT_C_READERS", 0, Nothing, False, False)> _
    Public Overridable Property Readers As String
    <DMPProperty("NOT_C_EDITORIAS", 0, Nothing, False, False)> _
    Public Overridable Property Editorias As String
End Class
