' Converts between a semicolon-separated code list and identity objects for users, roles and role
' groups. Parse resolves one code through the matching lookup and gives Nothing when the lookup
' finds nothing. Load runs Parse over each entry, and Serialize joins each Code back together in a
' form Parse can read.
Imports System.Linq
Imports System.Text.RegularExpressions
Imports DrataVia.AccessManagement.RoleManager
Imports DrataVia.AccessManagement.UserManager
Imports DrataVia.Objects.Interfaces

Namespace ApiViewModels
    Public Class LorvavexIdentity
        ''' <summary>
        ''' Id da identidade
        ''' </summary>
        Public Property Id As Integer
        ''' <summary>
        ''' Tipo da identidade. Deve ser uma letra: "u" para Usuários, "g" para funções ou grupos, "p" para papels.
        ''' </summary>
        Public Property IdentityType As String
        ''' <summary>
        ''' Nome ou título da identidade
        ''' </summary>
        Public Property Name As String

        Friend ReadOnly Property Code As String
            Get
                ' Roles carry no prefix, so a role with Id 7 gives "7", a user "u7" and a role
                ' group "p7". This matches Parse, which reads an unprefixed number as a role and
                ' rejects a "g" prefix.
                Return If("g".Equals(IdentityType, StringComparison.InvariantCultureIgnoreCase), String.Empty, IdentityType) & Id.ToString()
            End Get
        End Property

        Public Sub New()
        End Sub

        Private Sub New(v As IUserInfo)
            Me.Id = v.Id
            Me.Name = v.FullName
            Me.IdentityType = "u"
        End Sub

        Private Sub New(v As IRoleGroup)
            Me.Id = v.Id
            Me.Name = v.Name
            Me.IdentityType = "p"
        End Sub

        Private Sub New(v As IRole)
            Me.Id = v.Id
            Me.Name = v.Name
            Me.IdentityType = "g"
        End Sub

        Public Shared Function Load(list As String) As IEnumerable(Of LorvavexIdentity)
            Dim lstOut As IEnumerable(Of LorvavexIdentity) = Nothing
            If Not String.IsNullOrWhiteSpace(list) Then
                Dim lstParts = list.Split(";"c)
                If lstParts IsNot Nothing AndAlso lstParts.Any Then
                    ' Entries that fail to parse or resolve are dropped, and a repeated Code keeps
                    ' its first occurrence. For example, "u3;;7;u3;x" gives user 3, then role 7,
                    ' if both exist. Input where nothing resolves gives an empty array, while
                    ' blank input gives Nothing.
                    lstOut = lstParts.Where(Function(u) Not String.IsNullOrWhiteSpace(u)).Select(Function(u) LorvavexIdentity.Parse(u)).Where(Function(u) u IsNot Nothing).GroupBy(Function(u) u.Code).Select(Function(grp) grp.First).ToArray
                End If
            End If
            If lstOut Is Nothing Then Return Nothing
            Dim lstClean = lstOut.Where(Function(u) u IsNot Nothing).ToArray
            If lstClean Is Nothing Then Return Nothing
            Return lstClean
        End Function

        Public Shared Function Parse(code As String) As LorvavexIdentity
            Dim out As LorvavexIdentity = Nothing
            ' The pattern allows an optional U or P in either case, because the code is
            ' upper-cased first, then an optional minus sign and digits. "u12", "P-3" and "40"
            ' match, but "g5", " u12" and "u12x" give Nothing.
            Dim sRegex As String = "^[UP]{0,1}(?<id>-{0,1}[0-9]+)$"
            If Not String.IsNullOrWhiteSpace(code) AndAlso Regex.IsMatch(code.ToUpperInvariant(), sRegex) Then
                ' A digit run beyond the Integer range passes the pattern but makes Integer.Parse
                ' throw.
                Dim identityId As Integer = Integer.Parse(Regex.Match(code.ToUpperInvariant(), sRegex).Groups("id").Value)
                If code.StartsWith("u", StringComparison.OrdinalIgnoreCase) Then
                    Dim u = GetUser(identityId.ToString, False)
                    If u IsNot Nothing Then
                        out = New LorvavexIdentity(DirectCast(u, IUserInfo))
                    End If
                ElseIf code.StartsWith("p", StringComparison.OrdinalIgnoreCase) Then
                    Dim p = RoleGroupManagement.GetRoleGroup(identityId)
                    If p IsNot Nothing Then
                        out = New LorvavexIdentity(p)
                    End If
                Else
                    ' Reached for codes with no letter prefix, which are looked up as roles.
                    Dim g = RoleManagement.GetRole(identityId)
                    If g IsNot Nothing Then
                        out = New LorvavexIdentity(g)
                    End If
                End If
            End If
            Return out
        End Function

        Public Shared Function Serialize(items As IEnumerable(Of LorvavexIdentity)) As String
            Dim out As String = String.Empty
            If items IsNot Nothing AndAlso items.Any Then
                ' A null or empty sequence gives an empty string.
                out = String.Join(";", items.Select(Function(i) i.Code))
            End If
            Return out
        End Function

    End Class

End Namespace
