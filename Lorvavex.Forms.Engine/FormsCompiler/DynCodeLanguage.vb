Namespace FormsCompiler


    '''<summary>Linguagem usada de acordo com o provedor escolhido</summary>
    Public Enum DynCodeLanguage
        ''' <summary>
        ''' Values follow declaration order: CSharp is 0 and VBNet is 1.
        ''' </summary>
        CSharp
        VBNet
    End Enum


End Namespace
