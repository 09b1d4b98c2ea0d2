' Declares an empty class that other files in the program import by name.
Imports DrataVia.DataMapper.DMPAttributes

Public Class Exceptions

End Class
