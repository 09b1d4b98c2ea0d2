''' <summary>
''' Subclasses GlossaryFactory with an empty public parameterless constructor and adds no members.
''' </summary>
Public Class LocalGlossary
    Inherits DrataVia.Globalization.GlossaryFactory

    Public Sub New()

    End Sub
End Class
