' The base modules' screens (DrataVia.ValdaRex.BaseModules.UI) use the contact book's Friend members (UserBookCustom, the
' settings' InConfigMode and DisplayPhoto).
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("DrataVia.ValdaRex.BaseModules.UI")>
