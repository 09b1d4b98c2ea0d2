' Decides whether a user may access an item, given a semicolon list of access codes and role ids,
' and wraps the portal's admin page check.
Imports DrataVia.AccessManagement
Imports DrataVia.ValdaRex.PortalCore

Namespace Tools
    Public Module Acesso

        ''' <summary>
        ''' An empty list grants access. For -2, a positive UserId returns True at once and any
        ''' other UserId skips the entry; -6 is dropped. Every other entry is collected and passed
        ''' to IsUserInRoles, so "-6;5;7" checks roles "5;7;".
        ''' </summary>
        Public Function TestaAcesso(ByVal UserId As Integer, ByVal ListaAcesso As String) As Boolean

            '-2 = TODOS
            '-6 = DESENVOLVEDORES
            If String.IsNullOrWhiteSpace(ListaAcesso) Then
                Return True
            End If

            Dim lstAcesso As String()
            Dim xAcesso As String

            lstAcesso = ListaAcesso.Split(";"c)

            xAcesso = String.Empty

            For intCont = 0 To UBound(lstAcesso)
                If Not String.IsNullOrWhiteSpace(lstAcesso(intCont)) Then
                    If IsNumeric(lstAcesso(intCont)) AndAlso CInt(lstAcesso(intCont)) = -2 Then
                        'TODOS
                        If UserId > 0 Then
                            Return True
                        Else
                            Continue For
                        End If
                    ElseIf IsNumeric(lstAcesso(intCont)) AndAlso CInt(lstAcesso(intCont)) = -6 Then
                        'DESENVOLVEDORES
                    Else
                        xAcesso &= lstAcesso(intCont) & ";"
                    End If
                End If
            Next

            Return AccessManagement.Security.IsUserInRoles(UserId.ToString(), xAcesso)

        End Function

        ''' <summary>
        ''' Delegates the admin check to the portal, keyed by the path of the process admin page.
        ''' </summary>
        Public Sub CheckAdminAccess()
            ValdaRex.PortalCore.Security.User.CheckAdminItemAccess("/WFAdmin/WFWorkflow/Processos.aspx")
        End Sub

    End Module
End Namespace
