' Turns a semicolon-separated access list into readable names joined by "; ". Each entry is
' classified by its first letter and looked up as a user, role group or role. Entries that are
' empty, not found, or have Id 0 are dropped without notice.
Imports System.Text
Imports DrataVia.AccessManagement
Imports DrataVia.Objects.Interfaces
Public Class PublicMethods
    Public Shared Function GetAccessNames(AcessList As String) As String
        Dim Result = New StringBuilder
        ' AcessList must not be Nothing. Example: "u5;p2;7;" gives user 5's full name, group 2's
        ' name and role 7's name in that order, and the trailing empty entry is skipped.
        Dim AccessArray = AcessList.Split(";")
        For i = 0 To UBound(AccessArray)
            If AccessArray(i) <> "" Then

                If AccessArray(i).StartsWith("u") Then
                    ' Replace removes every "u" in the entry, not only the prefix.
                    Dim User As IUserInfo = AdvancedManagement.UserInfoManager.GetUser(AccessArray(i).Replace("u", String.Empty))
                    If Not User Is Nothing AndAlso User.Id <> 0 Then
                        ' The separator is added only after something is written, so the result
                        ' never begins with "; ".
                        If Result.ToString <> String.Empty Then
                            Result.Append("; ")
                        End If
                        Result.Append(User.FullName)
                    End If
                ElseIf AccessArray(i).StartsWith("p") Then
                    Dim Group = RoleManager.RoleGroupManagement.GetRoleGroup(AccessArray(i).Replace("p", String.Empty))
                    If Not Group Is Nothing AndAlso Group.Id <> 0 Then
                        If Result.ToString <> String.Empty Then
                            Result.Append("; ")
                        End If
                        Result.Append(Group.Name)
                    End If
                Else
                    Dim Role = RoleManager.RoleManagement.GetRole(AccessArray(i))
                    If Not Role Is Nothing AndAlso Role.Id <> 0 Then
                        If Result.ToString <> String.Empty Then
                            Result.Append("; ")
                        End If
                        Result.Append(Role.Name)
                    End If
                End If
            End If
        Next

        Return Result.ToString
    End Function
End Class
