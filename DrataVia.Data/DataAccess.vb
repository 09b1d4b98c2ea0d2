''' <summary>
''' The old data layer's data access object, as its callers name it (New, StartSession, the
''' Execute methods, Close, Dispose): the session-based proxy of DAEngine under that name.
''' </summary>
Public Class DataAccess
    Inherits DAEngine.DataAccessProxy
End Class
