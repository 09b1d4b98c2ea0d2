' Evicts every cached copy of one user so later reads go back to the data source. UserBase,
' UserInfo and User entries are each cleared under the user's id together with the Login key, and
' again with the WinLogon key. The two user providers call this after UpdateItem, and before
' DeleteItem once the user is found.
Imports System.Runtime.CompilerServices
Imports DrataVia.Library
Imports DrataVia.DataMapper
Public Module UserCache
    ''' <summary>
    ''' Only to be used by the Base Provider Classes
    ''' </summary>
    ''' <param name="userId"></param>
    ''' <param name="userLogin"></param>
    ''' <param name="userWinLogon"></param>
    ''' <remarks></remarks>
    Friend Sub ClearUserCache(userId As Integer, userLogin As String, userWinLogon As String)
        DBContext.ClearItemCache(GetType(DrataVia.Objects.UserBase), userId.ToString(), "Login", userLogin)
        DBContext.ClearItemCache(GetType(DrataVia.Objects.UserBase), userId.ToString(), "WinLogon", userWinLogon)
        DBContext.ClearItemCache(GetType(DrataVia.Objects.UserInfo), userId.ToString(), "Login", userLogin)
        DBContext.ClearItemCache(GetType(DrataVia.Objects.UserInfo), userId.ToString(), "WinLogon", userWinLogon)
        DBContext.ClearItemCache(GetType(DrataVia.Objects.User), userId.ToString(), "Login", userLogin)
        DBContext.ClearItemCache(GetType(DrataVia.Objects.User), userId.ToString(), "WinLogon", userWinLogon)
        ' Device info has no login keys here, so it is cleared by id alone.
        DBContext.ClearItemCache(GetType(DrataVia.Objects.UserDeviceInfo), userId.ToString(), Nothing, Nothing)
    End Sub
End Module
