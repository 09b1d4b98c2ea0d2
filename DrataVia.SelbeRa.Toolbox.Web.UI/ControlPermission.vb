' Reads permission attributes from a control's Attributes collection and turns them into Boolean
' answers for disabling, deleting, editing and showing it. Each role attribute holds an encrypted
' role list, which is decrypted with Encryption.DecQueryStr and tested against the current user
' via Security.User.IsInRoles. A missing or blank attribute means permitted, except for
' DisableAfterEdit, which then yields False. Controls are passed as Object, so every attribute
' access is late-bound. Private helpers walk a control's Parent chain by type name to find an
' enclosing form base and its form control.
Imports DrataVia.Library
Imports DrataVia.ValdaRex.PortalCore

Public Class ControlPermission
    ''' <summary>
    ''' check if the control must be disabled.
    ''' </summary>
    Public Shared Function DisableAfterEdit(ByVal Control As Object) As Boolean
        Dim result As Boolean = False
        If Control.Attributes.Item("DisableAfterEdit") IsNot Nothing Then
            If Control.Attributes.Item("DisableAfterEdit").ToString.Trim <> "" Then
                ' The attribute text is converted to Boolean implicitly, so "True" or "false"
                ' work, but any other non-blank text throws InvalidCastException.
                result = Control.Attributes.Item("DisableAfterEdit")
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' check if the control allows deletion.
    ''' </summary>
    Public Shared Function DeleteVerify(ByVal Control As Object) As Boolean
        ' Deletion is allowed by default; only a non-blank ListaExclusao attribute restricts it to
        ' the decrypted role list.
        Dim result As Boolean = True
        If Control.Attributes.Item("ListaExclusao") IsNot Nothing Then
            If Control.Attributes.Item("ListaExclusao").ToString.Trim <> "" Then
                result = DrataVia.ValdaRex.PortalCore.Security.User.IsInRoles(Encryption.DecQueryStr(Control.Attributes.Item("ListaExclusao")))
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Check if the control can be edited.
    ''' </summary>
    ''' <param name="control">the control to be checked</param>
    Public Shared Function EnableVerify(control As Object) As Boolean
        Return CheckAccess(control.Attributes.Item("ListaEdicao"), control)
    End Function

    ''' <summary>
    ''' Check if the control must be visible or not.
    ''' </summary>
    ''' <param name="control">The control to be verified</param>
    Public Shared Function AccessVerify(control As Object) As Boolean
        Return CheckAccess(control.Attributes.Item("ListaAcesso"), control)
    End Function
    ''' <summary>
    ''' Executes the check logic.
    ''' </summary>
    Private Shared Function CheckAccess(accessDefinition As String, control As Object) As Boolean

        ' A blank or missing definition grants access, so an unrestricted control needs no
        ' attribute at all.
        If String.IsNullOrWhiteSpace(accessDefinition) Then
            Return True
        End If

        Return DrataVia.ValdaRex.PortalCore.Security.User.IsInRoles(Encryption.DecQueryStr(accessDefinition))
    End Function

    ''' <summary>
    ''' Get the form control instance that contains the requested control instance
    ''' </summary>
    Private Shared Function GetFormsControl(control As Object) As FormsControl
        Dim formBase As Object = GetParentControl(control, "DrataVia.SelbeRa.UI.FormsBase")

        If formBase IsNot Nothing Then
            ' Only direct children of the form base are scanned, and only the exact FormsControl
            ' type matches, not a subclass.
            For Each item In CType(formBase, System.Web.UI.UserControl).Controls
                If item.GetType Is GetType(FormsControl) Then
                    Return CType(item, FormsControl)
                End If
            Next
        End If

        Return Nothing
    End Function
    Private Shared Function GetParentControl(ByVal baseObject As Object, ByVal typeName As String) As Object

        Dim result As Object = Nothing
        Dim parentObject As Object = baseObject
        While parentObject IsNot Nothing AndAlso result Is Nothing
            ' Matches the full type name or the immediate base type's name, case-insensitively.
            ' The walk starts at the object itself and follows Parent until it finds a match or
            ' runs out of parents.
            If parentObject.GetType.FullName.Equals(typeName, StringComparison.InvariantCultureIgnoreCase) OrElse parentObject.GetType.BaseType.FullName.Equals(typeName, StringComparison.InvariantCultureIgnoreCase) Then
                result = parentObject
            End If
            parentObject = parentObject.parent
        End While
        Return result

    End Function

    Private Shared Function GetChildControl(ByVal baseObject As Object, ByVal typeName As String) As Object

        Dim result As Object = Nothing
        baseObject.controls()
        Dim parentObject As Object = baseObject
        While parentObject IsNot Nothing AndAlso result Is Nothing
            If parentObject.GetType.FullName.Equals(typeName, StringComparison.InvariantCultureIgnoreCase) OrElse parentObject.GetType.BaseType.FullName.Equals(typeName, StringComparison.InvariantCultureIgnoreCase) Then
                result = parentObject
            End If
            parentObject = parentObject.parent
        End While
        Return result

    End Function

End Class
