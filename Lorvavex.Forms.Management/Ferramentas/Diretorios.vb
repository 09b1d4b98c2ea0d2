' Builds the locations of a form's published files and lists the files of a portal or area folder.
' The GetPathName overloads resolve a form to its area data folder. That folder comes either as a
' physical path with backslashes or as a virtual path with slashes, or, when a TipoArquivo is
' given, as the physical path of one named file in it. Listar walks a folder with the VB Dir
' search, once per pattern, and returns the names sorted in a DataView. Failures are logged
' through Monitoring Events and turned into empty or partial results instead of being thrown.
Imports System.IO
Imports System.Data
Imports DrataVia.Monitoring

Namespace Ferramentas
Public Class Diretorios

    ''' <summary>
    ''' HTML through XMLDataSources take the values 0 to 4, and the aliases below share those
    ''' values, so the Select Case in the file-name overload handles them with no extra cases.
    ''' </summary>
    Public Enum TipoArquivo
        HTML
        ASCX
        XMLLayout
        XMLConfig
        XMLDataSources
        ' Names the engine's migration uses: CONFIG is the file holding the pages (XMLLayout.xml),
        ' LAYOUT, Campos and Configuracoes the one holding the fields (XMLConfig.xml), DATA the
        ' data sources.
        CONFIG = XMLLayout
        LAYOUT = XMLConfig
        Campos = XMLConfig
        Configuracoes = XMLConfig
        DATA = XMLDataSources
    End Enum

    ''' <summary>
    ''' Looks the form up first: an unknown formid gives an empty string, otherwise the stored
    ''' form's portal and area choose the folder.
    ''' </summary>
    Public Shared Function GetPathName(ByVal formid As Integer, Optional ByVal fisico As Boolean = False) As String

        Dim _Formulario As String = String.Empty
        Dim finfo As Objects.Formulario = Lorvavex.Forms.Management.FormManagement.GetInfo(formid)

        If finfo IsNot Nothing Then
            _Formulario = Forms.Management.Ferramentas.Diretorios.GetPathName(finfo.PortalId, finfo.AreaId, formid, fisico)
        End If

        Return _Formulario

    End Function

    Public Shared Function GetPathName(ByVal portalID As Integer, ByVal areaID As Integer, ByVal formID As Integer, Optional ByVal Fisico As Boolean = False _
                                      ) As String
        Try
            Dim _Formulario As String
            If Fisico Then
                'Configuração do AppPath - Formatos disponíveis:
                '- C:\\URL_Fisica\Formularios\12\ (P)
                '- C:\\URL_Fisica\Formularios\ (P)
                '- /Formularios/12/ (V)
                '- /Formularios/
                _Formulario = DrataVia.ValdaRex.Management.Area.GetDataPhysicalPath(areaID) + "Formulario\" & formID & "\"
                ' Collapses doubled backslashes but keeps the first two characters untouched, so a
                ' leading "\\" survives; e.g. data path "C:\Dados\\" with form 12 becomes
                ' "C:\Dados\Formulario\12\".
                _Formulario = _Formulario.Substring(0, 2) + _Formulario.Substring(2).Replace("\\", "\")
            Else
                _Formulario = DrataVia.ValdaRex.Management.Area.GetDataPath(areaID) + "Formulario/" & formID & "/"
                ' The virtual form gets the same cleanup for slashes, with no leading part kept
                ' aside.
                _Formulario = _Formulario.Replace("//", "/")
            End If

            Return _Formulario
        Catch ex As Exception
            Events.Raise(EventTypes.Error, "SelbeRa.GetPathName", _
                      String.Format("FormId: {0} - {1}", formID, ex.ToString), EventCodes.gnGeneralError, Nothing)
        End Try

        ' Reached only after a logged failure.
        Return ""

    End Function

    Public Shared Function GetPathName(ByVal portalID As Integer, ByVal areaID As Integer, ByVal formID As Integer, ByVal TipoArquivo As TipoArquivo) As String
        ' Delegates to the area-based overload, so the result depends only on areaID, formID and
        ' the file type.
        Return GetPathName(areaID, formID, TipoArquivo)
    End Function

    Public Shared Function GetPathName(ByVal areaID As Integer, ByVal formID As Integer, ByVal tipoArquivo As Forms.Management.Ferramentas.Diretorios.TipoArquivo) As String
        Dim _Formulario As String = ""
        Dim _Arquivo As String = ""

        Try
            ' Always the physical folder, without the backslash cleanup done above; e.g. data path
            ' "C:\Dados\", form 12 and XMLConfig give "C:\Dados\Formulario\12\XMLConfig.xml".
            _Formulario = DrataVia.ValdaRex.Management.Area.GetDataPhysicalPath(areaID) + "Formulario\" & formID & "\"
            'Configuração do AppPath - Formatos disponíveis:
            '- C:\\URL_Fisica\Formularios\12\ (P)
            '- C:\\URL_Fisica\Formularios\ (P)
            '- /Formularios/12/ (V)
            '- /Formularios/

            Select Case tipoArquivo
                Case Diretorios.TipoArquivo.HTML
                    _Arquivo = "HTML.htm"
                Case Diretorios.TipoArquivo.ASCX
                    _Arquivo = "formulario_ascx" & formID & ".ascx"
                Case Diretorios.TipoArquivo.XMLLayout
                    _Arquivo = "XMLLayout.xml"
                Case Diretorios.TipoArquivo.XMLConfig
                    _Arquivo = "XMLConfig.xml"
                Case Diretorios.TipoArquivo.XMLDataSources
                    _Arquivo = "XMLDatasources.xml"
            End Select
        Catch ex As Exception
            Events.Raise(EventTypes.Error, "SelbeRa.GetPathName - Enum", _
                      String.Format("FormId: {0} - {1}", formID, ex.ToString), EventCodes.gnGeneralError, Nothing)
        End Try

        ' After a failure, whatever was built is still returned, so an error in the area lookup
        ' yields an empty string.
        Return _Formulario + _Arquivo

    End Function

    Public Shared Function Listar(ByVal portalId As Integer, Optional ByVal areaId As Integer = -9999, Optional ByVal tipos As String = "*.*", Optional ByVal path As String = "", _
                                  Optional ByVal subdir As Boolean = False) As Data.DataView
        Dim _ArquivosLista(0) As String
        Dim _ArquivosDT As DataTable
        Dim _Arquivo As String
        Dim _Tipo As String
        Dim _DR As DataRow
        Dim _Caminho As String

        Try
            ' -9999 stands for "no area", and the listing then starts from the portal folder
            ' instead.
            If areaId <> -9999 Then
                _Caminho = DrataVia.ValdaRex.Management.Area.GetPath(areaId) + path
            Else
                _Caminho = DrataVia.ValdaRex.Management.Portal.GetPath(portalId) + path
            End If

            'Configuração do AppPath - Formatos disponíveis:
            '- C:\\URL_Fisica\Portais\12\ (P)
            '- C:\\URL_Fisica\Portais\ (P)
            '- /Portais/12/ (V)
            '- /Portais/

            _Caminho = _Caminho.Substring(0, 2) + _Caminho.Substring(2).Replace("\\", "\")

            'Os tipos devem ser passados separados por ';' caso mais de um - e.g. "*.gif;*.jpg"
            For Each _Tipo In Split(tipos, ";")
                ' With vbDirectory, Dir returns folders as well as files that match the pattern;
                ' the later argument-less Dir() calls continue this same search until it returns
                ' an empty string.
                _Arquivo = Dir(_Caminho & "\" & _Tipo, vbDirectory)

                Do While _Arquivo <> ""
                    ' Slot 0 is filled first and the array grows by one only once it holds a name,
                    ' so a folder skipped while subdir is False leaves an empty slot that the
                    ' table loop drops.
                    If _ArquivosLista(0) <> "" Then
                        ReDim Preserve _ArquivosLista(_ArquivosLista.Length)
                    End If

                    If (GetAttr(_Caminho & "\" & _Arquivo) And vbDirectory) = vbDirectory Then
                        If subdir Then
                            ' The leading backslash tells folders apart from files in the result.
                            _ArquivosLista(_ArquivosLista.GetUpperBound(0)) = "\" & _Arquivo
                        End If
                    Else
                        _ArquivosLista(_ArquivosLista.GetUpperBound(0)) = _Arquivo
                    End If

                    'Proximo
                    _Arquivo = Dir()
                Loop
            Next _Tipo
        Catch ex As Exception
            ' The names collected before the failure are kept and still returned.
            Events.Raise(EventTypes.Error, _
                      "SubPortal list files (Forms)", _
                     ex.ToString, _
                      EventCodes.gnGeneralError, _
                      Nothing)
        End Try

        ' Empty slots sort to the front, and a file matching two of the patterns stays listed
        ' twice.
        _ArquivosLista = (From p In _ArquivosLista Select p Order By p).ToArray

        _ArquivosDT = New DataTable()

        With _ArquivosDT
            .Columns.Add(New DataColumn("ARQUIVO", GetType(String)))
            ' PORTAL is a string column, so portalId is stored as its text.
            .Columns.Add(New DataColumn("PORTAL", GetType(String)))
            For Each _Arquivo In _ArquivosLista
                If Not String.IsNullOrWhiteSpace(_Arquivo) Then
                    _DR = .NewRow
                    _DR("ARQUIVO") = _Arquivo
                    _DR("PORTAL") = portalId
                    .Rows.Add(_DR)
                End If
            Next _Arquivo
        End With

        Return New DataView(_ArquivosDT)

    End Function

End Class
End Namespace
