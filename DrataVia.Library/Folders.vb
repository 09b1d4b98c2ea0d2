' Shared helpers that turn web-relative folder names into physical paths and create, delete, move,
' copy and list folders. Create, Delete, Move and Copy share one pattern. They start an
' impersonation session from the credentials setting, do the file-system work, then end the
' session in Finally only if a non-blank context id came back. When no session opens, the work
' still runs under the current identity. Copy hands the tree walk to RecursiveCopy, and List
' returns its matches as a one-column DataView.
Imports System.Data
Imports System.IO
Imports System.Web
Imports System.Security.Permissions

Public Class Folders
    ''' <summary>
    ''' Outside an HTTP request the name is returned as given, and created if asked, so absolute
    ''' paths work in non-web hosts. Inside a request, a blank name or one equal to Settings.AppPath
    ''' returns the application root at once, skipping the CreateFolder step.
    ''' </summary>
    Public Shared Function GetPhysicalPath(ByVal FolderName As String, Optional ByVal CreateFolder As Boolean = False) As String
        If HttpContext.Current IsNot Nothing Then
            If String.IsNullOrWhiteSpace(FolderName) OrElse FolderName = Settings.AppPath Then
                Return HttpContext.Current.Request.PhysicalApplicationPath
            Else

                ' Names not already under the application's virtual root get it prepended; with an
                ' application path of "/app", the name "/data" becomes "/app/data".
                If Not FolderName.StartsWith(HttpContext.Current.Request.ApplicationPath) Then
                    FolderName = HttpContext.Current.Request.ApplicationPath & FolderName
                End If

                ' The first two characters are kept as they are and only the rest has "//"
                ' collapsed; "/app//img" keeps "/a" and turns "pp//img" into "pp/img", giving
                ' "/app/img".
                FolderName = FolderName.Substring(0, 2) & FolderName.Substring(2).Replace("//", "/")

                FolderName = HttpContext.Current.Server.MapPath(FolderName)

            End If


        End If

        ' Creation runs on the final physical path, or on the unchanged name outside a request;
        ' the Boolean it returns is not used here.
        If CreateFolder Then
            Create(FolderName)
        End If

        Return FolderName

    End Function
    ''' <summary>
    ''' Returns True whether the folder was made now or already existed; any exception raised inside
    ''' the Try, including from reading the setting or starting impersonation, gives False.
    ''' </summary>
    Public Shared Function Create(ByVal FolderName As String, Optional ByVal ErrInfo As String = Nothing) As Boolean
        Dim _UserCtx As String = String.Empty
        Try
            ' The setting defaults to an empty string, for which StartImpersonation returns an
            ' empty id, so the work then runs as the current identity.
            _UserCtx = Impersonation.StartImpersonation(Settings.GetSetting(Of String)("WFFramework.Security.Credentials", String.Empty))

            If Not System.IO.Directory.Exists(FolderName) Then

                System.IO.Directory.CreateDirectory(FolderName)

            End If
            'Folder created successfully
            ErrInfo = String.Empty
        Catch ex As Exception
            ErrInfo = ex.Message
            Return False

        Finally
            ' StartImpersonation returns an empty string whenever no session was opened, so only a
            ' real context id is handed back for ending.
            If Not String.IsNullOrWhiteSpace(_UserCtx) Then Impersonation.EndImpersonation(_UserCtx)
        End Try
        Return True

    End Function
    Public Shared Function Exists(ByVal FolderName As String) As Boolean
        Return System.IO.Directory.Exists(FolderName)

    End Function
    ''' <summary>
    ''' Directory.Delete with True removes every file and subfolder as well; a folder that does not
    ''' exist counts as success.
    ''' </summary>
    Public Shared Function Delete(ByVal FolderName As String, Optional ByVal ErrInfo As String = Nothing) As Boolean
        Dim _UserCtx As String = String.Empty
        Try
            _UserCtx = Impersonation.StartImpersonation(Settings.GetSetting(Of String)("WFFramework.Security.Credentials", String.Empty))

            If System.IO.Directory.Exists(FolderName) Then

                System.IO.Directory.Delete(FolderName, True)

            End If

            'Folder deleted successfully
            ErrInfo = String.Empty
        Catch ex As Exception
            ErrInfo = ex.Message
            Return False

        Finally
            If Not String.IsNullOrWhiteSpace(_UserCtx) Then Impersonation.EndImpersonation(_UserCtx)
        End Try
        Return True

    End Function
    ''' <summary>
    ''' A missing origin is treated as success without doing anything; Directory.Move throws when
    ''' the destination already exists, which lands in the Catch and returns False.
    ''' </summary>
    Public Shared Function Move(ByVal OriginPath As String, ByVal DestinationPath As String, Optional ByVal ErrInfo As String = Nothing) As Boolean
        Dim _UserCtx As String = String.Empty
        Try
            _UserCtx = Impersonation.StartImpersonation(Settings.GetSetting(Of String)("WFFramework.Security.Credentials", String.Empty))

            If System.IO.Directory.Exists(OriginPath) Then

                System.IO.Directory.Move(OriginPath, DestinationPath)

            End If

            'Folder moved successfully
            ErrInfo = String.Empty
        Catch ex As Exception
            ErrInfo = ex.Message
            Return False

        Finally
            If Not String.IsNullOrWhiteSpace(_UserCtx) Then Impersonation.EndImpersonation(_UserCtx)
        End Try
        Return True

    End Function
    ''' <summary>
    ''' RecursiveCopy catches failures on single files itself, so True can come back with files
    ''' skipped; failures listing or creating folders propagate here and give False.
    ''' </summary>
    Public Shared Function Copy(ByVal OriginPath As String, ByVal DestinationPath As String, Optional ByVal Recursive As Boolean = False, Optional ByVal ErrInfo As String = Nothing) As Boolean
        Dim _UserCtx As String = String.Empty
        Try
            _UserCtx = Impersonation.StartImpersonation(Settings.GetSetting(Of String)("WFFramework.Security.Credentials", String.Empty))

            RecursiveCopy(OriginPath, DestinationPath, Recursive, ErrInfo)

            'Folder copied successfully
            ErrInfo = String.Empty
        Catch ex As Exception
            ErrInfo = ex.Message
            Return False

        Finally
            If Not String.IsNullOrWhiteSpace(_UserCtx) Then Impersonation.EndImpersonation(_UserCtx)
        End Try
        Return True

    End Function
    ''' <summary>
    ''' Both paths get a trailing separator so names can be appended by plain concatenation. With
    ''' Recursive set, each subfolder is recreated in the destination and copied first, with the
    ''' flag passed down, then the current folder's own files are copied.
    ''' </summary>
    Private Shared Function RecursiveCopy(ByVal OriginPath As String, ByVal DestinationPath As String, Optional ByVal Recursive As Boolean = False, Optional ByVal ErrInfo As String = Nothing) As Boolean
        Dim TWSlash As Integer
        Dim TreeBranch As String
        Dim FileBit As String
        Dim _Files() As String
        Dim _TreeBranches() As String

        If Not OriginPath.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            OriginPath = OriginPath & Path.DirectorySeparatorChar
        End If
        If Not DestinationPath.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            DestinationPath = DestinationPath & System.IO.Path.DirectorySeparatorChar
        End If
        System.IO.Directory.CreateDirectory(DestinationPath)

        'If call is recursive, loop through each possible directory
        If Recursive Then
            _TreeBranches = System.IO.Directory.GetDirectories(OriginPath)

            For X = 0 To _TreeBranches.GetUpperBound(0)

                ' The leaf name is whatever follows the last backslash, so for "C:\src\img" the
                ' branch is "img".
                TWSlash = _TreeBranches(X).LastIndexOf("\")

                TreeBranch = _TreeBranches(X).Substring(TWSlash + 1, _TreeBranches(X).Length - (TWSlash + 1))
                System.IO.Directory.CreateDirectory(DestinationPath & TreeBranch)

                RecursiveCopy(_TreeBranches(X), DestinationPath & TreeBranch, Recursive)

            Next

        End If
        ErrInfo = String.Empty
        _Files = System.IO.Directory.GetFiles(OriginPath)

        For Y = 0 To _Files.GetUpperBound(0)

            TWSlash = _Files(Y).LastIndexOf("\")

            FileBit = _Files(Y).Substring(TWSlash + 1, _Files(Y).Length - (TWSlash + 1))

            Try
                ' File.Copy is called without overwrite, so a target that already exists throws;
                ' that file is skipped and the loop goes on to the next.
                System.IO.File.Copy(_Files(Y), DestinationPath & FileBit)
            Catch ex As Exception
                ErrInfo = "Skipped file :" & FileBit & ";"

            End Try

        Next

    End Function
    ''' <summary>
    ''' FileTypes is a semicolon-separated list of Dir patterns such as "*.jpg;*.png", scanned one
    ''' after another. A name matching two patterns is added twice. Any exception while scanning
    ''' returns Nothing instead of a view.
    ''' </summary>
    Public Shared Function List(ByVal FolderPath As String, ByVal FileTypes As String) As DataView
        Dim x As Integer
        Dim dt As DataTable
        Dim dr As DataRow
        Dim _File As String
        ' The array starts with one empty slot; an empty first slot is how the loop and the final
        ' check tell that nothing has been added yet.
        Dim _Files(0) As String
        Dim FileTypesArray() As String

        Try

            FileTypesArray = Split(FileTypes, ";")
            For Each _Fltr In FileTypesArray
                ' Adding vbDirectory to the attribute mask makes Dir return folders as well as
                ' normal files; each later parameterless Dir() call continues this same search.
                _File = Dir(FolderPath & "\" & _Fltr, vbNormal + vbDirectory)

                While Not String.IsNullOrWhiteSpace(_File)
                    ' The array grows by one only once slot 0 holds a name, so the first match
                    ' fills slot 0 and each later match is written to a newly appended slot.
                    If Not String.IsNullOrWhiteSpace(_Files(0)) Then ReDim Preserve _Files(_Files.Length)
                    If ((GetAttr(FolderPath & "\" & _File) And vbDirectory) = vbDirectory) Then

                        ' Folders are stored with a leading backslash so callers can tell them
                        ' apart from files in the single column.
                        _Files(_Files.GetUpperBound(0)) = "\" + _File
                    Else

                        _Files(_Files.GetUpperBound(0)) = _File
                    End If
                    _File = Dir()

                End While

            Next

        Catch ex As Exception
            'Folder does not exist
            Return Nothing

        End Try

        ' Sorting happens once after all patterns have been scanned, so the matches of different
        ' patterns are merged into one ordered list.
        System.Array.Sort(_Files)
        dt = New DataTable
        dt.Columns.Add(New DataColumn("FILENAME", GetType(System.String)))

        ' When nothing matched, the view still has the FILENAME column but no rows.
        If Not String.IsNullOrWhiteSpace(_Files(0)) Then

            For x = 0 To _Files.GetUpperBound(0)
                dr = dt.NewRow
                dr("FILENAME") = _Files(x)
                dt.Rows.Add(dr)

            Next

        End If

        Return New DataView(dt)

    End Function
End Class
