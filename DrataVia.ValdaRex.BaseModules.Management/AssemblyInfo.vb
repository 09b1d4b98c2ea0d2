' The base modules' screens (062) use the contact book's Friend members (UserBookCustom, the
' settings' InConfigMode and DisplayPhoto).
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("DrataVia.ValdaRex.BaseModules.UI")>
