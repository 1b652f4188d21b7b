' Copies SOURCE folders into DESTINATION with clsXcopy:
'   dotnet run --project example -- SOURCE [SOURCE ...] DESTINATION
Module Program
    ''' <summary>
    ''' WithEvents lets the Handles clauses below receive clsXcopy's events. Main reads cXcopy's
    ''' counts again after the wait.
    ''' </summary>
    Private WithEvents cXcopy As New clsXcopy
    ''' <summary>
    ''' Starts unset. Main blocks on it until the FinishedCopy handler sets it, so the counts are
    ''' printed only after the copy has finished.
    ''' </summary>
    Private evtFinished As New Threading.ManualResetEvent(False)

    Sub Main(ByVal args As String())
        If args.Length < 2 Then
            Console.WriteLine("usage: dotnet run --project example -- SOURCE [SOURCE ...] DESTINATION")
            Return
        End If
        Dim cJob As New clsJob
        ' Every argument but the last becomes one source, joined with line feeds, the separator
        ' clsJob splits on. For example, "a b dest" gives Sources "a" & vbLf & "b" and Destination
        ' "dest".
        cJob.Sources = String.Join(vbLf, args, 0, args.Length - 1)
        cJob.Destination = args(args.Length - 1)
        cXcopy.StartCopy(cJob)
        ' Blocks until cXcopy_FinishedCopy calls Set.
        evtFinished.WaitOne()
        Console.WriteLine("CopyCount " & cXcopy.CopyCount & ", FileCount " & cXcopy.FileCount & ", FolderCount " & cXcopy.FolderCount)
    End Sub

    Private Sub cXcopy_DoingFolder(ByVal Foldername As String) Handles cXcopy.DoingFolder
        Console.WriteLine("Folder: " & Foldername)
    End Sub

    Private Sub cXcopy_Progress(ByVal ProgressString As String) Handles cXcopy.Progress
        Console.WriteLine(ProgressString)
    End Sub

    Private Sub cXcopy_ErrorRpt(ByVal ErrorDetails As String, ByVal Ex As Exception) Handles cXcopy.ErrorRpt
        Console.WriteLine("ERROR: " & ErrorDetails & " (" & Ex.Message & ")")
    End Sub

    Private Sub cXcopy_FinishedCopy() Handles cXcopy.FinishedCopy
        evtFinished.Set()
    End Sub
End Module
