Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.Objects.Interfaces

''' <summary>
''' This code built from a generated POCO class. (You can regenerate the class from the database by running the DMP Tool and selecting the regeneration option.)
''' </summary>
<Serializable()> _
   <DMPTableClass("WFFramework", "WFUSR_USER")> _
   Public Class UserInfo
       Inherits BaseUser
       Implements IUserInfo

       ''' <summary>
       ''' Each new user gets a fresh GUID string; Guid and Id are inherited members.
       ''' </summary>
       Public Sub New()
           Me.Guid = System.Guid.NewGuid.ToString()
       End Sub
       ''' <summary>
       ''' Equality and hash use Id alone; the argument is cast to UserInfo, so it must be one.
       ''' </summary>
       Public Overrides Function Equals(ByVal obj As Object) As Boolean Implements IUserInfo.Equals
           Return (Me.Id = CType(obj, DrataVia.Objects.UserInfo).Id)
       End Function
       Public Overrides Function GetHashCode() As Integer
           Return Me.Id
       End Function
   End Class
