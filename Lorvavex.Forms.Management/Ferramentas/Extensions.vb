Option Strict On

Namespace Ferramentas
Public Module Extensions

    ''' <summary>
    ''' Retorna o caminho físico onde a publicação do formulário foi feita
    ''' </summary>
    ''' <param name="finfo">FormInfo que chamou</param>
    ''' <returns>Retorna o caminho físico onde a publicação do formulário foi feita</returns>
    <Runtime.CompilerServices.Extension()>
    Public Function PhysicalPath(ByVal finfo As Objects.Formulario) As String
        ' Physical and relative paths differ only in the Boolean passed to GetFormPath (False
        ' here, True in RelativePath). A null finfo throws NullReferenceException.
        Return FormManagement.GetFormPath(finfo.Id, False)
    End Function

    ''' <summary>
    ''' Retorna o caminho físico onde a publicação do formulário foi feita
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function PhysicalPath(ByVal finfo As Objects.PublishedForm) As String
        Return FormManagement.GetFormPath(finfo.FormId, False)
    End Function

    ''' <summary>
    ''' Retorna o caminho virtual/relativo onde a publicação do formulário foi feita
    ''' </summary>
    ''' <param name="finfo">FormInfo que chamou</param>
    ''' <returns>Retorna o caminho virtual/relativo onde a publicação do formulário foi feita</returns>
    <Runtime.CompilerServices.Extension()>
    Public Function RelativePath(ByVal finfo As Objects.Formulario) As String
        Return FormManagement.GetFormPath(finfo.Id, True)
    End Function

End Module
End Namespace
