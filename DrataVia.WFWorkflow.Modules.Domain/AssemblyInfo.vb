' The step modules' pages (043) use the Friend helpers and settings readers (ComputeHash, UserCodePython.ReadConfig, ...).
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("DrataVia")>
