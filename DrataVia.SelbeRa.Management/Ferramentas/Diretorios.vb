Imports System.IO
Imports DrataVia.SelbeRa.Structs.ValueObjects
Imports DrataVia.Monitoring
Namespace Ferramentas
''' <summary>
''' Builds form file paths under an area's data folder and lists the files of portal or area
''' folders.
''' </summary>
Public Class Diretorios


    Public Enum TipoArquivo
        HTML = 0
        ASCX = 1
        XMLLayout = 2
        XMLConfig = 3
        XMLDataSources = 4

        ' The names the callers use for the same files: the form's HTML pages, its structure and
        ' control configuration (Objetos), and its data sources (DATASOURCE).
        ModelHTML = HTML
        ASCXVB = XMLConfig
        Config = XMLConfig
        Configs = XMLConfig
        Configuracao = XMLConfig
        ConfFormUI = XMLConfig
        Estrutura = XMLConfig
        xmlEstrutura = XMLConfig
        Form = XMLConfig
        FormData = XMLConfig
        Objetos = XMLConfig
        Parameter = XMLConfig
        WFReport = XMLConfig
        XML = XMLConfig
        XMLFORM = XMLConfig
        XmlFca = XMLConfig
        xml_formularios = XMLConfig
        ControleConnect = XMLDataSources
        DatasourceXML = XMLDataSources
        FormuDS = XMLDataSources
        SCT = XMLDataSources
        tpDatasources = XMLDataSources
    End Enum


    ''' <summary>
    ''' Retorna o path de um formulário sem ser &quot;static&quot; - existe versão mais simples abaixo
    ''' </summary>
    Public Shared Function GetPathName(ByVal formid As Integer, Optional ByVal fisico As Boolean = False) As String
        ' Returns empty when the form is not found. The path uses the form's own portal and area.
        Dim result As String = String.Empty

        Dim formInfo As Formulario = ORMForm.GetInfo(formid)
        If Not formInfo Is Nothing Then
            result = GetPathName(formInfo.PortalId, formInfo.AreaId, formid, DataTools.CurrentUserId(), fisico)
        End If

        Return result
    End Function

    ''' <summary>
    ''' PathName- &quot;static&quot;, necessário para a inserção via componente de upload
    ''' </summary>
    ''' <param name="portalID">PortalID</param>
    ''' <param name="areaID">AreaID</param>
    ''' <param name="formID">Formulário ID</param>
    ''' <param name="UserID">UserID</param>
    ''' <param name="Fisico">Se físico, devolve o caminho físico no servidor</param>
    Public Shared Function GetPathName(ByVal portalID As Integer, ByVal areaID As Integer, ByVal formID As Integer, ByVal UserID As Integer, Optional ByVal Fisico As Boolean = False) As String
        Dim PathName As String
        Try
            If Fisico = True Then
                PathName = DrataVia.ValdaRex.Management.Area.GetDataPhysicalPath(areaID) & "Formulario\" & formID & "\"
                ' The first two characters are kept so a UNC prefix survives, e.g.
                ' "\\srv\dados\\Formulario\7\" becomes "\\srv\dados\Formulario\7\".
                PathName = PathName.Substring(0, 2) + PathName.Substring(2).Replace("\\", "\")
            Else
                PathName = DrataVia.ValdaRex.Management.Area.GetDataPath(areaID) & "Formulario/" & formID & "/"
                PathName = PathName.Replace("//", "/")
            End If
            Return PathName
        Catch ex As Exception
            Events.Raise(EventTypes.ErrorMedium, "SelbeRa.GetPathName", String.Format("FormId: {0} - {1}", formID, ex.ToString), 105000)
        End Try
        Return ""
    End Function


    ''' <summary>
    ''' Always builds a physical path, and doubled backslashes are not collapsed. An enum value
    ''' without a case returns just the folder.
    ''' </summary>
    Public Shared Function GetPathName(ByVal portalID As Integer, ByVal areaID As Integer, ByVal formID As Integer, ByVal UserID As Integer, ByVal TipoArquivo As TipoArquivo) As String
        Dim PathName As String = ""
        Dim ArqName As String = ""
        Try
            PathName = DrataVia.ValdaRex.Management.Area.GetDataPhysicalPath(areaID) & "Formulario\" & formID & "\"
            Select Case TipoArquivo
                Case TipoArquivo.HTML
                    ' The editor's pages are the layout that the generator, the export and the import read.
                    ArqName = "XMLLayout.xml"
                Case TipoArquivo.ASCX
                    ' Includes formID, e.g. formID 7 gives "formulario_ascx7.ascx".
                    ArqName = "formulario_ascx" & formID & ".ascx"
                Case TipoArquivo.XMLLayout
                    ArqName = "XMLLayout.xml"
                Case TipoArquivo.XMLConfig
                    ArqName = "XMLConfig.xml"
                Case TipoArquivo.XMLDataSources
                    ArqName = "XMLDatasources.xml"
            End Select
        Catch ex As Exception
            Events.Raise(EventTypes.ErrorMedium, "SelbeRa.GetPathName - Enum", String.Format("FormId: {0} - {1}", formID, ex.ToString), 105000)
        End Try
        Return PathName & ArqName
    End Function


    ''' <summary>
    ''' Lista os arquivos do diretório do portal ou da área
    ''' </summary>
    ''' <param name="PortalID">ID do Portal</param>
    ''' <param name="Path">Caso seja subportal, passar nome (ou path) no parametro</param>
    Public Shared Function Listar(ByVal portalId As Integer, Optional ByVal areaId As Integer = -9999, Optional ByVal tipos As String = "*.*", Optional ByVal path As String = "", Optional ByVal subdir As Boolean = False) As DataView
        Dim DirArray(0) As String
        Try
            Dim diretorio As String
            If areaId <> -9999 Then
                diretorio = DrataVia.ValdaRex.Management.Area.GetPath(areaId) & path
            Else
                diretorio = DrataVia.ValdaRex.Management.Portal.GetPath(portalId) & path
            End If
            ' This throws if the path is shorter than two characters, and the Catch then yields an
            ' empty table.
            diretorio = diretorio.Substring(0, 2) + diretorio.Substring(2).Replace("\\", "\")
            Dim Temp As String = ""

            ' Each pattern is scanned separately, so a file matching two patterns is listed twice.
            For Each stipos As String In Split(tipos, ";")

                ' Folders are returned along with files. They are kept, with a leading backslash,
                ' only when subdir is True.
                Temp = Dir(diretorio & "\" & stipos, FileAttribute.Directory)
                Do While Temp <> ""
                    ' Slot 0 starts empty, so the first match fills it. Later matches that are
                    ' kept grow the array by one.
                    If DirArray(0) <> "" AndAlso (subdir OrElse (GetAttr(diretorio & "\" & Temp) And FileAttribute.Directory) <> FileAttribute.Directory) Then ReDim Preserve DirArray(DirArray.Length)
                    If (GetAttr(diretorio & "\" & Temp) And FileAttribute.Directory) = FileAttribute.Directory Then
                        If subdir Then DirArray(DirArray.GetUpperBound(0)) = "\" + Temp
                    Else
                        DirArray(DirArray.GetUpperBound(0)) = Temp
                    End If
                    ' This continues the search started above, so another Dir call inside this
                    ' loop would reset it.
                    Temp = Dir()
                Loop
            Next
        Catch ex As Exception
            Events.Raise(EventTypes.ErrorMedium, "SubPortal list files (Forms)", ex.ToString, 105000)
        End Try

        Array.Sort(DirArray)
        Dim DirTable As New DataTable
        DirTable.Columns.Add(New DataColumn("ARQUIVO", GetType(String)))
        DirTable.Columns.Add(New DataColumn("PORTAL", GetType(String)))
        If DirArray(0) <> "" Then
            Dim i As Int16
            ' CShort throws OverflowException above 32767 entries, outside the Try.
            For i = 0 To CShort(DirArray.GetUpperBound(0))
                Dim rowDir As DataRow
                rowDir = DirTable.NewRow
                rowDir.Item("ARQUIVO") = DirArray(i)
                rowDir.Item("PORTAL") = portalId
                DirTable.Rows.Add(rowDir)
            Next
        End If

        Return New DataView(DirTable)
    End Function

End Class
End Namespace
