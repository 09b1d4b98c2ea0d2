' The step modules' pages (DrataVia) use the Friend helpers and settings readers (ComputeHash, UserCodePython.ReadConfig, ...).
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("DrataVia")>
