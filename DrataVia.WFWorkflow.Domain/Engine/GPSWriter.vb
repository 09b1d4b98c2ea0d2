' Generates GPS images for process items, either directly on the caller's thread or through
' background worker threads that drain a shared queue. The queue is a module-level list of
' ItemInfo records, and every access locks on that list, so a direct generation and the workers
' taking items never overlap. Workers sit in a slot array sized from a setting, and Run fills one
' empty or dead slot per call. The content root comes from web settings, a service setting, or a
' folder derived from the assembly location.
Imports System.Configuration
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.ValdaRex.Management
Imports System.ComponentModel
Imports DrataVia.DataMapper.Criteria
Imports DrataVia.Objects
Imports DrataVia.DataAccess
Imports DrataVia.Library
Imports DrataVia.Monitoring
Imports DrataVia.Monitoring.Domain.Model
Imports System.IO
Imports DrataVia.WFWorkflow.Objects
Imports System.Threading
Imports System.Web

Namespace Engine

Public Module GPSWriter

    ''' <summary>
    ''' Queue entry whose equality and hash use only Id, so two entries for the same item with
    ''' different file names count as duplicates for Contains and Remove.
    ''' </summary>
    Private Class ItemInfo

        Public Property Id As Integer
        Public Property Filename As String

        Public Overrides Function GetHashCode() As Integer
            Return Me.Id.GetHashCode()
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Return obj IsNot Nothing AndAlso TypeOf obj Is ItemInfo AndAlso DirectCast(obj, ItemInfo).Id = Me.Id
        End Function

    End Class

    Private _initLock As New List(Of Integer)
    ''' <summary>
    ''' Shared work queue, consumed oldest first by PopItem; the list object itself is the lock for
    ''' all queue access.
    ''' </summary>
    Private Ids As New List(Of ItemInfo)

    Private Class ThreadController

        Public ContentPath As String

        Private Sub Generate()
            Try
                Dim i As Integer = CInt(Threading.Thread.CurrentThread.Name.Replace("GenerateGpsImage_", String.Empty))
                Dim imageId As ItemInfo = Nothing
                imageId = PopItem()
                While (imageId IsNot Nothing)
                    If (imageId IsNot Nothing) Then
                        Try
                            ' The queued file name has forward slashes turned into backslashes and
                            ' is joined to the content root; this background call passes True
                            ' where the direct call passes False.
                            DrataVia.WFWorkflow.Domain.Engine.GPS.Generate(imageId.Id, ContentPath, Path.Combine(ContentPath, imageId.Filename.Replace("/", "\")), True)
                        Catch ex As Exception
                            System.Diagnostics.Trace.TraceError(ex.ToString())
                        End Try
                    End If
                    imageId = PopItem()

                    ' When the queue is empty the worker waits 30 seconds and then ends, because
                    ' the loop condition still sees no item. An exception outside the generation
                    ' of a single item ends this worker without being reported.
                    If (imageId Is Nothing) Then
                        Threading.Thread.Sleep(30000)
                    End If
                End While

            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Takes and removes the oldest entry under the queue lock, returning Nothing when the
        ''' queue is empty so the worker loop can end.
        ''' </summary>
        Private Function PopItem() As ItemInfo
            Dim imageId As ItemInfo = Nothing
            SyncLock Ids
                If (Ids.Any()) Then
                    imageId = Ids.FirstOrDefault()
                    Ids.RemoveAt(0)
                End If
                Return imageId
            End SyncLock
        End Function

        ''' <summary>
        ''' Starts at most one worker per call: a dead thread is cleared from its slot, and the
        ''' first empty slot gets a new STA thread whose name carries the slot index that Generate
        ''' parses back.
        ''' </summary>
        Public Sub Run()


            For i As Integer = 0 To GenerateGpsImageThreads - 1
                If (Not ExecThreads(i) Is Nothing AndAlso Not ExecThreads(i).IsAlive) Then
                    ExecThreads(i).Abort()
                    ExecThreads(i) = Nothing
                End If
                If (ExecThreads(i) Is Nothing) Then
                    Dim thread As New Thread(AddressOf Generate)
                    thread.SetApartmentState(ApartmentState.STA)
                    thread.Name = String.Format("GenerateGpsImage_{0}", i)
                    ExecThreads(i) = thread
                    thread.Start()
                    Exit For
                End If
            Next
        End Sub

    End Class

    Private _threadControl As ThreadController
    Private ExecThreads As Thread()

    Private ReadOnly Property GenerateGpsImageThreads As Integer
        Get
            ' Clamped to 0..8 with a default of 2, so a setting of 12 gives 8 workers and -3 gives
            ' 0, which leaves an empty slot array and Run starts nothing.
            Return Math.Min(8, Math.Max(0, Library.Settings.GetSetting(Of Integer)("WFWorkflow.GenerateGPSImageThreads", 2)))
        End Get
    End Property

    ''' <summary>
    ''' Sizes the slot array only once, so later changes to the setting do not resize it.
    ''' </summary>
    Private Sub InitializeThreads()
        If (ExecThreads Is Nothing) Then
            ReDim ExecThreads(GenerateGpsImageThreads - 1)
        End If
    End Sub

    ''' <summary>
    ''' Lazily builds the slot array and a single controller whose content root is captured at first
    ''' use.
    ''' </summary>
    Private ReadOnly Property ThreadControl As ThreadController
        Get
            InitializeThreads()
            If (_threadControl Is Nothing) Then
                _threadControl = New ThreadController() With {.ContentPath = GetRootPath()}
            End If
            Return _threadControl
        End Get
    End Property

    Public Sub GeneratePackageGpsImage(ByVal itemProcessoId As Integer, ByVal imagePath As String)
        Dim contentPath As String = GetRootPath()

        Dim id = New ItemInfo() With {.Id = itemProcessoId, .Filename = imagePath}
        ' While holding the lock, drops the first pending queued entry with this Id and keeps
        ' workers from popping items during the direct generation. Here imagePath is passed
        ' unchanged rather than joined to the root.
        SyncLock Ids
            If (Ids.Contains(id)) Then
                Ids.Remove(id)
            End If
            GPS.Generate(itemProcessoId, contentPath, id.Filename, False)
        End SyncLock
    End Sub

    Friend Function GetRootPath() As String
        Dim contentPath As String
        If (HttpContext.Current IsNot Nothing) Then
            contentPath = ValdaRex.Management.Settings.AppSettings.Paths.RootContentPhysical
        Else
            contentPath = Library.Settings.GetSetting(Of String)("ValdaRex.WFContentPath", String.Empty)
        End If

        If (String.IsNullOrWhiteSpace(contentPath)) Then
            contentPath = GetType(ThreadController).Assembly.CodeBase.Substring(8).Replace("/", "\")
            contentPath = contentPath.Substring(0, contentPath.LastIndexOf("\")).Replace("bin", "WFContent")
            If (Not contentPath.Contains("WFContent") OrElse Not Library.Folders.Exists(contentPath)) Then
                Throw New Exception("Content path missing ! Use ValdaRex.WFContentPath setting on service config!")
            End If
        End If

        ' Adds a trailing backslash so callers can append file names directly.
        If (Not contentPath.EndsWith("\")) Then
            contentPath &= "\"
        End If
        Return contentPath
    End Function

End Module

End Namespace
