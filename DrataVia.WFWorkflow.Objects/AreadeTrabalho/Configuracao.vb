' Holds a set of settings in public fields, with FilterProcessSteps modelling a process and step
' filter that round-trips through one delimited string. The Friend property FiltrarEtapas is the
' bridge: its getter serializes FilterProcessStep through ToString, and its setter parses a string
' through the FilterProcessSteps constructor. The format is FilterType, then one
' "processId|stepList" segment per process, each followed by þ, with step ids inside stepList
' separated by ;. AddStep and RemoveStep edit the parsed list in place, so the next ToString
' reflects them.
Imports System.Collections.Generic
Imports DrataVia.WFWorkflow.Objects.AreadeTrabalho

Namespace AreadeTrabalho

  <Serializable>
  Public Class Configuracao

    'Area de Trabalho
    Public ContentId As Integer

    'Lista
    Public PermitirExportacao As Boolean
    Public PermitirExportacaoHistorico As Boolean
    Public PermitirSelecao As Boolean
    Public PermitirTrocaPrioridadeInbox As Boolean
    Public PermitirTrocaPrioridadeObs As Boolean
    Public PermitirExclusao As Boolean
    Public PermitirImportant As Boolean
    Public MostrarVinculo As Boolean
    Public TamanhodaPagina As Integer
    Public IntervaloAtualizacao As Integer
    Public LarguraLista As Integer
    Public AlturaLista As Integer
    Public HabilitarLote As Boolean
    Public PermitirFinalizados As Boolean
    Public AgruparItens As Boolean
    Public PermitirViewer As Boolean
    Public PossiveisExecutores As Boolean

    'Colunas
    Public SortColumn As String
    Public MostrarCaixaEntrada As Boolean
    Public MostrarMeusItens As Boolean
    Public MostrarObservadores As Boolean

    'Ao entrar
    Public AcaoInicial As TipoAcaoInicial
    Public AgruparProcesso As Boolean
    Public AgruparSLAProcesso As Boolean
    Public AgruparSLAEtapa As Boolean
    Public AgruparCampo As String
    Public AgruparMarcador As String
    Public AgruparOrigem As Boolean
    Public FormaVisualizacao As String

    'Busca
    Public PermitirBuscaSimples As Boolean
    Public PermitirBuscaAvancada As Boolean

    Public FiltrarProcesso As Integer

    Public FilterProcessStep As FilterProcessSteps

    ''' <summary>
    ''' Returns an empty string when no filter is set, and ToString also returns empty for a filter
    ''' with no processes. Assigning any string, even an empty one, replaces FilterProcessStep with
    ''' a new, possibly empty, instance and never sets it to Nothing.
    ''' </summary>
    Friend Property FiltrarEtapas() As String
      Get
        If FilterProcessStep Is Nothing Then
          Return String.Empty
        Else
          Return FilterProcessStep.ToString()
        End If
      End Get
      Set(ByVal value As String)
        FilterProcessStep = New FilterProcessSteps(value)
      End Set
    End Property

    Public FiltrarCampo As String
    Public FiltrarMarcador As String

    Public PopUpTemplate As String


    Public Property Campos As IEnumerable(Of CampoListagem)

  End Class

  <Serializable>
  Public Class FilterProcessSteps

    Public Property FilterType As String
    Public Property ProcessSteps As List(Of ProcessStep)

    ''' <summary>
    ''' Joins every process's StepList with ;, drops the leading separator and collapses doubled
    ''' separators, so the entries (5,"1;2") and (7,"3") give "1;2;3".
    ''' </summary>
    Public ReadOnly Property StepsList As String
      Get
        Dim strList As String = String.Empty
        For Each step_ As ProcessStep In ProcessSteps
          strList &= ";" & step_.StepList
        Next

        If strList.StartsWith(";") Then strList = strList.Substring(1)

        strList = strList.Replace(";;", ";")

        Return strList
      End Get
    End Property


    Public Sub New(strConfig As String)
      ProcessSteps = New List(Of ProcessStep)

      ' Both delimiters must appear; otherwise ProcessSteps stays empty and FilterType stays
      ' Nothing.
      If Not String.IsNullOrWhiteSpace(strConfig) _
        AndAlso strConfig.Contains("|") _
        AndAlso strConfig.Contains("þ") Then
        Dim processList As String() = strConfig.Split("þ")
        Me.FilterType = processList(0)
        ' Element 0 is the filter type, and each later element is one process. Blank elements,
        ' such as the one after the trailing þ that ToString writes, are skipped. Parsing
        ' "Aþ5|1;2þ7|3þ" gives FilterType "A" with process 5 holding "1;2" and process 7 holding
        ' "3".
        For i As Integer = 1 To UBound(processList)
          Dim processId As Integer
          Dim stepList As String
          If Not String.IsNullOrWhiteSpace(processList(i)) _
            AndAlso processList(i).Contains("|") Then
            ' processId is assigned from text by implicit conversion, so a non-numeric id throws.
            ' Only the text between the first and second | becomes the step list.
            processId = processList(i).Split("|")(0)
            stepList = processList(i).Split("|")(1)
            ' A repeated process id keeps its first segment and ignores any later ones.
            If Not ProcessSteps.Where(Function(f) f.ProcessId = processId).Any Then
              ProcessSteps.Add(New ProcessStep(processId, stepList))
            End If
          End If
        Next
      End If

    End Sub

    Public Overrides Function ToString() As String
      If ProcessSteps.Count = 0 Then Return String.Empty

      Dim processList As String = String.Empty
      For Each process As ProcessStep In ProcessSteps
        ' Each segment ends with þ, so non-empty output always has a trailing separator, which the
        ' constructor skips when the text is parsed back.
        processList &= $"{process.ProcessId}|{process.StepList}þ"
      Next

      Return $"{FilterType}þ{processList}"
    End Function

    ''' <summary>
    ''' Creates the process entry if it is missing; otherwise it appends the step unless it is
    ''' already listed. AddStep(5, 3) on "1;2" gives "1;2;3", and a second identical call leaves it
    ''' unchanged.
    ''' </summary>
    Public Sub AddStep(processId As Integer, stepId As Integer)
      Dim item As ProcessStep = ProcessSteps.Where(Function(p) p.ProcessId = processId).FirstOrDefault
      If item Is Nothing Then
        ProcessSteps.Add(New ProcessStep(processId, stepId.ToString()))
      Else
        If Not item.StepList.Split(";").Contains(stepId.ToString()) Then
          item.StepList &= $";{stepId}"
        End If
      End If
    End Sub

    Public Sub RemoveStep(stepId As Integer)
      If ProcessSteps Is Nothing Then Exit Sub

      ' Only the first process whose list contains the step is changed, and a process left with no
      ' steps is dropped. Exit Sub right after the change stops the For Each from advancing over a
      ' list it has just modified, which would throw.
      For Each item As ProcessStep In ProcessSteps
        Dim ls As List(Of String) = item.StepList.Split(";").ToList
        If ls.Contains(stepId.ToString()) Then
          ls.Remove(stepId.ToString())
          If ls.Count = 0 Then ProcessSteps.Remove(item) Else item.StepList = String.Join(";", ls)
          Exit Sub
        End If
      Next
    End Sub

    <Serializable>
    Public Class ProcessStep

      Public ProcessId As Integer
      Public StepList As String

      Public Sub New(process As Integer, steps As String)
        Me.ProcessId = process
        Me.StepList = steps
      End Sub

    End Class

  End Class


End Namespace
