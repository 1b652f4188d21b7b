''' <summary>
''' Runs one clsXcopy as a caller does and records its events in order.
''' </summary>
Public Class clsCopyRun
    ''' <summary>
    ''' The tests reuse one clsXcopy across runs and read its counts after Run, expecting them to
    ''' describe the latest run.
    ''' </summary>
    Public WithEvents cXcopy As New clsXcopy
    ''' <summary>
    ''' The handlers may run on a thread other than the test's, so the queue must accept concurrent
    ''' writes and reads.
    ''' </summary>
    Public colEvents As New Concurrent.ConcurrentQueue(Of String)
    ''' <summary>
    ''' An AutoResetEvent clears itself after each WaitOne, so each Run waits for its own
    ''' FinishedCopy.
    ''' </summary>
    Public evtFinished As New Threading.AutoResetEvent(False)

    Public Sub Run(ByVal cJob As clsJob)
        Threading.SynchronizationContext.SetSynchronizationContext(Nothing)
        cXcopy.StartCopy(cJob)
        ' The 60-second limit makes a copy that hangs fail the test rather than block it.
        Assert.True(evtFinished.WaitOne(60000), "FinishedCopy not raised")
    End Sub

    Public Function Has(ByVal strStart As String) As Boolean
        ' Matches on the prefix, so tests can ignore trailing paths or detail such as " -
        ' EXCLUDED".
        Return colEvents.Any(Function(s) s.StartsWith(strStart))
    End Function

    Private Sub cXcopy_DoingFolder(ByVal Foldername As String) Handles cXcopy.DoingFolder
        colEvents.Enqueue("DoingFolder " & Foldername)
    End Sub
    Private Sub cXcopy_Progress(ByVal ProgressString As String) Handles cXcopy.Progress
        colEvents.Enqueue("Progress " & ProgressString)
    End Sub
    Private Sub cXcopy_ErrorRpt(ByVal ErrorDetails As String, ByVal Ex As Exception) Handles cXcopy.ErrorRpt
        colEvents.Enqueue("ErrorRpt " & ErrorDetails)
    End Sub
    Private Sub cXcopy_CopyProgress(ByVal AmountCopied As Long, ByVal FileSize As Long) Handles cXcopy.CopyProgress
        colEvents.Enqueue("CopyProgress " & AmountCopied & "/" & FileSize)
    End Sub
    Private Sub cXcopy_CopyStopped() Handles cXcopy.CopyStopped
        colEvents.Enqueue("CopyStopped")
    End Sub
    Private Sub cXcopy_FinishedCopy() Handles cXcopy.FinishedCopy
        colEvents.Enqueue("FinishedCopy")
        ' Set after Enqueue, so FinishedCopy is already in colEvents when Run returns.
        evtFinished.Set()
    End Sub
End Class
