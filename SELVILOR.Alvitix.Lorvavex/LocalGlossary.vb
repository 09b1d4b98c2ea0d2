' Glossary type for this project, read through Management.MngGlossary.
Imports Microsoft.VisualBasic
Imports DrataVia.Globalization
Imports Newtonsoft.Json.Linq

Public Class LocalGlossary
	Inherits GlossaryFactory

End Class
