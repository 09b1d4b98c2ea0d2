' The engine builds the generated form code from the fields' Friend code generators, and the
' Lorvavex integration names uploaded files as the attachment field does.
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("SELVILOR.Alvitix.Engine")>
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("SELVILOR.Alvitix.Lorvavex")>
