Imports DrataVia.DataMapper.DMPAttributes

'''<summary>
'''Represents a news section (Editoria) of the news centre. Readers and Editors are role lists:
'''Readers may read the section's news, Editors may edit them.
'''</summary>
<Serializable(), DMPTableClass("ValdaRex", "WCEDT_EDITORIA")> _
Public Class Editoria
    '''<summary>
    '''Gets or sets the Id.
    '''</summary>
    <DMPIdProperty("EDT_N_ID", 0, False)> _
    Public Overridable Property Id As Int32
    '''<summary>
    '''Gets or sets the Nome.
    '''</summary>
    <DMPProperty("EDT_C_NOME", 100, Nothing, False, False)> _
    Public Overridable Property Nome As String
    '''<summary>
    '''Gets or sets the Readers.
    '''</summary>
    <DMPProperty("EDT_C_READERS", 0, Nothing, False, False)> _
    Public Overridable Property Readers As String
    '''<summary>
    '''Gets or sets the Editors.
    '''</summary>
    <DMPProperty("EDT_C_EDITORS", 0, Nothing, False, False)> _
    Public Overridable Property Editors As String
End Class
