Imports DrataVia.Globalization

''' <summary>
'''  Provides Translation Resources methods
''' </summary>
Public Class LocalGlossary
	Inherits GlossaryFactory
End Class
