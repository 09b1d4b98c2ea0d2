Imports DrataVia.WFWorkflow.Objects

''' <summary>
''' Static service facade over the domain layer for process definitions. Configuration holds the
''' parts of a process (activities, steps, entry points, deadlines, diagram nodes) and Import the
''' process import and restore.
''' </summary>
Partial Public Class Processo

    Public Shared Function GetInfo(processoId As Integer) As Objects.Processo
        Return Domain.Processo.GetInfo(processoId)
    End Function

    Public Shared Function GetInfobyGuid(processoGuid As String) As Objects.Processo
        Return Domain.Processo.GetInfobyGuid(processoGuid)
    End Function

    Public Shared Function List(Optional areaId As Integer = 0, Optional somenteAtivos As Boolean = False) As IEnumerable(Of Objects.Processo)
        Return Domain.Processo.List(areaId, somenteAtivos)
    End Function

    ''' <summary>
    ''' The same with the area id as text, as a list's selected value gives it.
    ''' </summary>
    Public Shared Function List(areaId As String, somenteAtivos As Boolean) As IEnumerable(Of Objects.Processo)
        Return Domain.Processo.List(CInt(areaId), somenteAtivos)
    End Function

    ''' <summary>
    ''' Processes of one area whose name contains itemName, sorted by name.
    ''' </summary>
    Public Shared Function List(areaId As Integer, itemName As String) As IEnumerable(Of Objects.Processo)
        Return Domain.Processo.List(areaId, "Nome", True, 0, 0, itemName)
    End Function

    Public Shared Function ListProcessosUser(userId As Integer, Optional includeHidden As Boolean = False) As IEnumerable(Of Objects.Processo)
        Return Domain.Processo.ListProcessosUser(userId, includeHidden)
    End Function

    Public Shared Function ListProcessosGerenciados(userId As Integer, somenteAtivos As Boolean, incluirEtapas As Boolean) As IEnumerable(Of Objects.Processo)
        Return Domain.Processo.ListProcessosGerenciados(userId, somenteAtivos, incluirEtapas)
    End Function

    ''' <summary>
    ''' True when the user may start an item of the process.
    ''' </summary>
    Public Shared Function PodeIniciar(userId As Integer, processoId As Integer) As Boolean
        Return Domain.Engine.ControleItem.PodeGerar(userId, processoId)
    End Function

    Public Shared Function Create(ByRef processoInfo As Objects.Processo, Optional isActiveButtonClick As Boolean = False) As Integer
        Return Domain.Processo.Create(processoInfo, isActiveButtonClick)
    End Function

    Public Shared Sub Update(ByRef processoInfo As Objects.Processo, Optional isActiveButtonClick As Boolean = False)
        Domain.Processo.Update(processoInfo, isActiveButtonClick)
    End Sub

    Public Shared Sub Delete(processoId As Integer)
        Domain.Processo.Delete(processoId)
    End Sub

    Public Shared Sub FixProcessData(processoId As Integer)
        Domain.Export.FixProcessData(processoId)
    End Sub

    ''' <summary>
    ''' Folder of the process's own files (templates, uploads, restore files) beside its items:
    ''' "&lt;area data path&gt;Workflow/&lt;Alias&gt;_&lt;Id:000&gt;/Admin". With fisico the
    ''' physical path is returned, otherwise the site path, which starts with "/" and has no
    ''' trailing slash.
    ''' </summary>
    Public Shared Function GetAdminPath(processoInfo As Objects.Processo, fisico As Boolean) As String
        Dim processFolder As String = String.Format("{0}_{1}", processoInfo.Alias, processoInfo.Id.ToString("000"))
        If fisico Then
            Return System.IO.Path.Combine(Domain.Export.GetExportPath(processoInfo), processFolder, "Admin")
        Else
            Return String.Format("{0}{1}/Admin", Domain.Export.GetRelativeExportPath(processoInfo), processFolder).Replace("\", "/").Replace("//", "/")
        End If
    End Function

End Class
