' Copies source folder trees to their destinations with two background workers: the reader walks
' each tree, decides per file whether a copy is needed, copies large files directly and loads
' small ones into an in-memory cache, and the writer drains that cache to disk. StartCopy resets
' counters and limits and starts the reader, which starts the writer as the cache fills and
' flushes the rest itself after each tree. The cache and its counters are shared between the
' threads under a lock on colCache. Differential mode skips files matching a primary copy and
' leaves a zipped restore note per tree.
Imports System.ComponentModel
Imports Lorbeto, SJVars

Public Class clsXcopy
    Public Event Progress(ByVal ProgressString As String)
    Public Event DoingFolder(ByVal Foldername As String)
    Public Event ErrorRpt(ByVal ErrorDetails As String, ByVal Ex As Exception)
    ''' <summary>
    ''' Forwarded from the file helper's own Progress event as its count and total.
    ''' </summary>
    Public Event CopyProgress(ByVal AmountCopied As Long, ByVal FileSize As Long)
    Public Event CopyStopped()
    Public Event FinishedCopy()
    ''' <summary>
    ''' Source root of the tree now being read; XCopy uses it to look up the job's destination and
    ''' primary roots when building differential paths.
    ''' </summary>
    Dim CurrentSourceFolder As String = ""
    Private WithEvents BGRead As New BackgroundWorker
    Private WithEvents BGWrite As New BackgroundWorker
    ''' <summary>
    ''' Set by WriteBuffer while it drains the cache so at most one drain runs at a time; the reader
    ''' polls it before its final flush.
    ''' </summary>
    Private WritingBuffer As Boolean = False
    Private cJob As clsJob
    ''' <summary>
    ''' Set by StopCopy and polled by both workers between files; it is only cleared again by the
    ''' next StartCopy.
    ''' </summary>
    Private mvarStopCopy As Boolean
    Private mvarFilesProcessed As Integer
    Private mvarFoldersProcessed As Integer
    ''' <summary>
    ''' Primary-folder file paths that differential mode skipped or deleted from the destination;
    ''' written into the restore note after each source tree.
    ''' </summary>
    Private colRecovery As New Collection
    ''' <summary>
    ''' Restore note path for the current tree, placed in that tree's destination root.
    ''' </summary>
    Private RecoveryFile As String

    Public Sub StartCopy(ByVal JobClass As clsJob)
        ' Any setup error is logged and execution resumes at the following statement, so a bad
        ' setting does not keep the reader from starting.
        On Error GoTo ErrHandler
        mvarPaused = False
        mvarStopCopy = False
        cJob = JobClass
        colRecovery.Clear()
        colCache.Clear()
        mvarFilesProcessed = 0
        mvarFoldersProcessed = 0
        mVarCopyCount = 0

        ' calculate cache limits
        CacheCount = clsShared.cSettings.sGet("CacheCount", DEFAULT_CACHE_COUNT)
        MaxCacheFileSize = (clsShared.cSettings.sGet("MaxCacheFileSize", DEFAULT_MAX_FILE_SIZE_KB) * 1000)
        CacheMem = (clsShared.cSettings.sGet("CacheMem", DEFAULT_CACHE_SIZE_MB) * 1000000)
        ' Low water is 15% of the cache, 2,400,000 bytes by default; the reader stalls while less
        ' than this is free.
        CacheMemLowWater = CacheMem * 0.15
        ' With 250 files the 237.5 is rounded on conversion to Long, giving 238; the reader stalls
        ' while more files than that are queued.
        CacheFilesHighWater = CacheCount * 0.95
        LoadedCount = 0
        CurrentCacheUse = 0
        RemainingCache = CacheMem

        With BGRead
            .WorkerSupportsCancellation = True
            .WorkerReportsProgress = True
            ' The writer is never started here; only XCopy starts it, once the cache passes its
            ' thresholds.
            .RunWorkerAsync()
        End With
        With BGWrite
            .WorkerSupportsCancellation = True
            .WorkerReportsProgress = True
        End With
        Exit Sub
ErrHandler:
        clsShared.cLog.AddAction(Err, System.Reflection.MethodBase.GetCurrentMethod)
        Resume Next
    End Sub

    Private mvarPaused As Boolean
    ''' <summary>
    ''' Toggled by PauseUnpause; XCopy waits before acting on each file while it is True, unless a
    ''' stop is requested.
    ''' </summary>
    Public ReadOnly Property Paused As Boolean
        Get
            Return mvarPaused
        End Get
    End Property

    Public Sub PauseUnpause()
        mvarPaused = Not mvarPaused
    End Sub


    ''' <summary>
    ''' Runs on the reader thread and takes the parsed sources in order; each tree starts with an
    ''' empty cache because the previous one was flushed synchronously before the loop moves on.
    ''' </summary>
    Private Sub BGRead_DoWork(sender As Object, e As DoWorkEventArgs) Handles BGRead.DoWork
        For Each strSource As String In cJob.ParsedSources
            LoadedCount = 0
            CurrentCacheUse = 0
            RemainingCache = CacheMem
            colRecovery.Clear()
            CurrentSourceFolder = strSource
            ' begin copying files in this foldertree
            RecoveryFile = IO.Path.Combine(cJob.Dest(strSource), "HowToRestore.txt")
            ' A restore note or zip left from an earlier run is removed first; a new one is
            ' written only in differential mode.
            cFile.EraseFile(RecoveryFile)
            cFile.EraseFile(cFile.FileWithoutExt(RecoveryFile) & ".zip")
            ' Both sides of Or are evaluated, so the tree is always walked; the flush and restore
            ' step run when the walk succeeded or no stop was requested, and are skipped only for
            ' a stopped walk that returned False.
            If CopyFolderRecursed(strSource, cJob.Dest(strSource)) = True Or mvarStopCopy = False Then
                ' everything is cached and ready to write to the destination files
                RaiseEvent Progress("Reading thread finished for " & strSource)
                ' WriteBuffer returns at once while the writer holds WritingBuffer, so wait for the
                ' writer to finish before flushing what is left. Only this thread starts it.
                Do While WritingBuffer = True Or BGWrite.IsBusy
                    ' just wait until we are done
                    clsShared.cDelay.DoEvents()
                Loop
                ' The final flush runs on the reader thread itself, so the next source tree does
                ' not begin until this one is written.
                If colCache.Count > 0 Then
                    ' need to write all remaining files - but don't blank memory as other threads may still be caching
                    WriteBuffer()
                End If
                RaiseEvent Progress("Writing thread finished for " & strSource)
                ' do diff database
                If cJob.Differential = True Then
                    ' produce instructions to delete unwanted files in primary
                    Dim sbBuilder As New System.Text.StringBuilder
                    Try
                        sbBuilder.AppendLine("Recovery Instructions:")
                        sbBuilder.AppendLine("Copy the files listed here to the source folder")
                        sbBuilder.AppendLine("Then copy the diff folder over the top")
                        For Each strDelFile As String In colRecovery
                            sbBuilder.AppendLine(strDelFile)
                        Next
                        cFile.WriteFileSysEncoded(RecoveryFile, sbBuilder.ToString)
                        ' zip the file (this makes it easier to restore)
                        Dim cZip As New SJZip.clsZip
                        cZip.RootDirectory = cJob.Dest(strSource)
                        ' On a successful zip only the archive is kept; on failure the plain text
                        ' note stays and the failure is logged.
                        If cZip.Zip(cFile.FileWithoutExt(RecoveryFile) & ".zip", RecoveryFile) = True Then
                            cFile.EraseFile(RecoveryFile)
                        Else
                            clsShared.cLog.AddAction("Unable to zip recovery file")
                        End If
                    Catch Ex As Exception
                        clsShared.cLog.AddAction(Ex, System.Reflection.MethodInfo.GetCurrentMethod)
                    End Try
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Drains the cache once; if a drain is already running, including the reader's final flush, it
    ''' ends at once.
    ''' </summary>
    Private Sub BGWrite_DoWork(sender As Object, e As DoWorkEventArgs) Handles BGWrite.DoWork
        If WritingBuffer Then Exit Sub
        WriteBuffer()
    End Sub

    Private Sub BGRead_Done(sender As Object, e As RunWorkerCompletedEventArgs) Handles BGRead.RunWorkerCompleted
        ' Runs when the reader's DoWork returns, finished or stopped; FinishedCopy is raised
        ' either way, after CopyStopped when a stop was requested.
        If mvarStopCopy = True Then
            RaiseEvent CopyStopped()
        End If
        ' clear the backup files array
        colRecovery.Clear()
        ' raise final event
        RaiseEvent FinishedCopy()
    End Sub

    Private Sub BGWrite_Done(sender As Object, e As RunWorkerCompletedEventArgs) Handles BGWrite.RunWorkerCompleted
    End Sub

    Public Sub StopCopy()
        ' Only sets the flag and asks the file helper to stop; the workers notice the flag at
        ' their next check, so a cached file already being written is finished first.
        mvarStopCopy = True
        cFile.StopCopy()
    End Sub

    Public Function ReadTotalFilesCopied() As Integer
        ' Counts files actually copied or written, not those judged up to date; same value as
        ' CopyCount.
        Return mVarCopyCount
    End Function


    ' cache stuff
    Private mVarCopyCount As Integer
    ''' <summary>
    ''' Limits are set in StartCopy from settings; the trailing comments show the values the
    ''' defaults produce.
    ''' </summary>
    Private CacheCount As Integer '250
    Private MaxCacheFileSize As Long ' 65000
    Private CacheMem As Long '16000000
    ''' <summary>
    ''' CacheMem minus CurrentCacheUse, recomputed under the colCache lock whenever a file enters or
    ''' leaves the cache.
    ''' </summary>
    Private RemainingCache As Long
    Private CacheMemLowWater As Long
    Private CacheFilesHighWater As Long
    ''' <summary>
    ''' FIFO queue of clsFileDetails: the reader adds at the end and WriteBuffer removes item 1, as
    ''' Collection is 1-based.
    ''' </summary>
    Private colCache As New Collection
    Private CurrentCacheUse As Long
    Private LoadedCount As Integer

    ''' <summary>
    ''' Pairs a loaded file with the folder it must be written to; the file name comes from the
    ''' source at write time.
    ''' </summary>
    Private Class clsFileDetails
        Public Sub New(ByRef SourceFileClass As clsFileType, ByVal strDestFolder As String)
            SourceFile = SourceFileClass
            Destfolder = strDestFolder
        End Sub
        Public SourceFile As clsFileType
        Public Destfolder As String
    End Class

    ''' <summary>
    ''' Snapshots for progress display, read without taking the colCache lock.
    ''' </summary>
    Public Function ReadCacheUse() As Long
        Return CurrentCacheUse
    End Function
    Public Function ReadMaxCache() As Long
        Return CacheMem
    End Function
    Public Function ReadLoadedCount() As Integer
        Return LoadedCount
    End Function
    Public Function ReadMaxCount() As Integer
        Return CacheCount
    End Function

    Public ReadOnly Property CopyCount As Integer
        Get
            Return mVarCopyCount
        End Get
    End Property
    ''' <summary>
    ''' FileCount also includes skipped files, while FolderCount counts subfolders entered, not the
    ''' source roots.
    ''' </summary>
    Public ReadOnly Property FileCount As Integer
        Get
            Return mvarFilesProcessed
        End Get
    End Property
    Public ReadOnly Property FolderCount As Integer
        Get
            Return mvarFoldersProcessed
        End Get
    End Property

    ''' <summary>
    ''' Returns True on success and for excluded or NoBackup.ycp folders. It returns False when
    ''' stopped on entry, on an exception, or when a subfolder fails. When stopped the caller skips
    ''' the final flush and the differential step.
    ''' </summary>
    Private Function CopyFolderRecursed(ByVal SourceFolder As String, ByVal DestFolder As String) As Boolean
        Try
            ' Stopping on entry returns False as the function's default value and also asks the
            ' writer to cancel.
            If mvarStopCopy = True Then
                BGWrite.CancelAsync()
                Exit Function
            End If
            ' Excluded folders count as success so the parent carries on with its other
            ' subfolders.
            If cJob.ExcludeThisFolder(SourceFolder) = True Then
                CopyFolderRecursed = True
                RaiseEvent DoingFolder(SourceFolder & " - EXCLUDED")
                Return True
            End If
            RaiseEvent DoingFolder(SourceFolder)
            ' A NoBackup.ycp marker skips the folder and everything below it unless the job
            ' ignores markers.
            If cJob.IgnoreNoBackupYCP = False Then           ' Disables this if main window option checked
                If cFile.FileExists(IO.Path.Combine(SourceFolder, "NoBackup.ycp")) = True Then
                    RaiseEvent Progress("NoBackup.ycp found ... skipping " & SourceFolder)
                    CopyFolderRecursed = True
                    Exit Function
                End If
            End If

            ' The destination folder is created before listing, so source folders with no files
            ' are mirrored too.
            cFile.MkMissingDir(DestFolder)
            Dim colFiles As New Collection
            Dim strInclude As String
            ' The include pattern defaults to all files; the date filter, when on, lists only
            ' files after AfterDate, and excluded extensions are removed afterwards.
            If cJob.FilterIncludeExt Then
                strInclude = cJob.IncludeExt
            Else
                strInclude = "*.*"
            End If
            If cJob.FilterDate = False Then
                cFile.FillFiles(SourceFolder, strInclude, colFiles)
            Else
                cFile.FillFilesAfterDate(SourceFolder, strInclude, colFiles, cJob.AfterDate)
            End If
            If cJob.FilterExcludeExt Then
                cFile.RemoveFilesMatchingExt(colFiles, cJob.ExcludeExt)
            End If
            If cJob.OnlyCopyNewer = True Then
                RaiseEvent Progress("Checking " & colFiles.Count & " files in " & SourceFolder)
            Else
                RaiseEvent Progress("Copying " & colFiles.Count & " files in " & SourceFolder)
            End If
            clsShared.cDelay.DoEvents()

            ' File failures here are reported but do not fail the folder; the walk still descends
            ' into subfolders.
            If XCopy(colFiles, SourceFolder, DestFolder) = False Then
                If mvarStopCopy = False Then
                    RaiseEvent ErrorRpt("Error copying one or more files in " & SourceFolder, New Exception("Error copying files"))
                End If
            End If
            colFiles.Clear()
            If mvarStopCopy Then
                StopAll()
                Exit Function
            End If

            ' now copy all of the sub-folders
            Dim colFolders As New Collection
            cFile.FillFolders(SourceFolder, colFolders)
            If colFolders.Count > 0 Then
                For Each strFolderName As String In colFolders
                    ' Paths are joined by plain concatenation, so the names from FillFolders and
                    ' the folder strings must already carry the separator between them. A failing
                    ' subfolder ends the walk: the error is reported, both workers are asked to
                    ' cancel, and False goes up the chain.
                    If CopyFolderRecursed(SourceFolder & strFolderName, DestFolder & strFolderName) = False Then
                        CopyFolderRecursed = False
                        If mvarStopCopy = False Then
                            RaiseEvent ErrorRpt("Error copying " & strFolderName, New Exception("Error copying files"))
                        End If
                        StopAll()
                        Exit Function
                    End If
                    ' Counted only after the subfolder succeeds, so FolderCount excludes the roots
                    ' and any failed folder.
                    mvarFoldersProcessed = mvarFoldersProcessed + 1
                    If mvarStopCopy Then
                        StopAll()
                        Exit Function
                    End If
                Next
                colFolders.Clear()
            End If

            CopyFolderRecursed = True

        Catch Ex As Exception
            ' Exceptions are logged and the function returns False, which the parent treats as a
            ' failed subfolder.
            clsShared.cLog.AddAction(Ex, System.Reflection.MethodInfo.GetCurrentMethod)
        End Try
    End Function

    ''' <summary>
    ''' CancelAsync only sets each worker's cancellation request; the copy loops themselves end by
    ''' polling mvarStopCopy.
    ''' </summary>
    Private Sub StopAll()
        BGRead.CancelAsync()
        BGWrite.CancelAsync()
    End Sub

    ''' <summary>
    ''' Handles one folder's file list on the reader thread: decides per file whether to copy,
    ''' copies files of MaxCacheFileSize or more at once and queues smaller ones in the cache,
    ''' starting the writer as it fills. Returns False if a direct copy or a content load failed.
    ''' </summary>
    Private Function XCopy(ByRef AllFiles As Collection, ByVal SourceFolder As String, ByVal DestFolder As String) As Boolean
        Dim AllFilesOK As Boolean = True
        Dim UpToDate As Integer = 0
        Dim Deleted As Integer = 0
        Dim objFileDetails As clsFileDetails
        For Each strFile As String In AllFiles
            Dim DestFilename As String = IO.Path.Combine(DestFolder, strFile)
            Dim blnCopy As Boolean = False
            Dim SourceFile As New clsFileType
            Try
                SourceFile.ReadFileDetails(IO.Path.Combine(SourceFolder, strFile))
                clsShared.cDelay.RegularDoEvents()
                blnCopy = IsCopyRequired(SourceFile, DestFilename)
                ' Differential cases: destination needs update and primary differs, copy;
                ' destination needs update but primary matches, skip, list the primary file and
                ' delete any destination copy; destination current and primary matches, delete it
                ' and list the primary; destination current and primary differs, leave it. With
                ' OnlyCopyNewer off, IsCopyRequired is True for any existing file, so the primary
                ' never matches and every file is copied.
                If cJob.Differential = True Then
                    ' need to check the "Primary" folder for an identical file
                    Dim PrimarySourceFolder As String = IO.Path.Combine(cJob.ParsedDifferentialPrimary(CurrentSourceFolder), Replace(DestFolder, cJob.Dest(CurrentSourceFolder), ""))
                    Dim PrimaryFilename As String = IO.Path.Combine(PrimarySourceFolder, strFile)
                    Dim PrimaryFileMatches As Boolean
                    If IsCopyRequired(SourceFile, PrimaryFilename) Then
                        PrimaryFileMatches = False
                    Else
                        PrimaryFileMatches = True
                    End If
                    ' determine our course of actions
                    If blnCopy = True Then
                        If PrimaryFileMatches = False Then
                            ' don't subtract 1 from copy count, because we do want to copy this file
                            blnCopy = True
                        Else
                            blnCopy = False
                            colRecovery.Add(PrimaryFilename)
                            UpToDate += 1
                            If cFile.FileExists(DestFilename) Then
                                ' remove unneeded files in Differential folder
                                Deleted += 1
                                cFile.EraseFile(DestFilename)
                            End If
                        End If
                    Else
                        ' we know that a copy will not be required, because the last one was
                        If PrimaryFileMatches Then
                            ' the original file was different and updated
                            Deleted += 1
                            cFile.EraseFile(DestFilename)
                            colRecovery.Add(PrimaryFilename)
                        End If
                    End If
                End If
            Catch ex As Exception
                RaiseEvent Progress("COPY FAILED")
                RaiseEvent ErrorRpt("Error copying " & DestFilename, ex)
                blnCopy = False
            End Try

            ' Pause is honoured after the decision and before any copy or load; a stop ends the
            ' wait.
            Do While mvarPaused = True And mvarStopCopy = False
                ' do nothing if copying is paused
                clsShared.cDelay.DoEvents()
            Loop

            ' Skipped files count toward FileCount but not CopyCount.
            If blnCopy = False Then
                ' just log copy count - no more to do
                Threading.Interlocked.Increment(mvarFilesProcessed)
                Continue For
            End If
            Dim FileSize As Long = SourceFile.lFileSize

            ' With defaults, a 70,000 byte file is at or over 65,000 and copies directly, while a
            ' 40,000 byte file goes into the cache.
            If FileSize >= MaxCacheFileSize Then
                ' file is too big for buffer, so just copy the conventional way
                RaiseEvent Progress("Copying " & strFile)
                Try
                    If cFile.CopyFile(SourceFile.strFileWithPath, DestFilename) = False Then
                        AllFilesOK = False
                        If mvarStopCopy = False Then
                            RaiseEvent Progress("COPY FAILED")
                            RaiseEvent ErrorRpt("Error copying to " & DestFilename, New Exception("Error copying"))
                        End If
                    End If
                    ' Both counters are incremented even when CopyFile returned False.
                    Threading.Interlocked.Increment(mvarFilesProcessed)
                    Threading.Interlocked.Increment(mVarCopyCount)
                Catch ex As Exception
                    RaiseEvent Progress("COPY FAILED")
                    RaiseEvent ErrorRpt("Error copying " & DestFilename, ex)
                    blnCopy = False
                End Try
            Else
                ' The writer starts once a third of the file slots are used, 84 of 250 by default
                ' since 84 is at least 83.33, or once the file exceeds a third of free cache; with
                ' default sizes the second fires only below 195,000 free bytes, as no cached file
                ' reaches 65,000.
                If (LoadedCount >= (CacheCount / 3)) Or (FileSize > (RemainingCache / 3)) Then
                    ' disk cache is getting full, so start writing!
                    If BGWrite.IsBusy = False Then BGWrite.RunWorkerAsync()
                    If RemainingCache < CacheMemLowWater Then
                        RaiseEvent Progress("Waiting for writes to catch up")
                    End If
                    ' The reader blocks here until the writer frees memory and file slots, or until the
                    ' copy stops.
                    Do While RemainingCache < CacheMemLowWater And mvarStopCopy = False
                        clsShared.cDelay.DoEvents()
                        ' The writer may have ended its run after the check above, so start it again.
                        If BGWrite.IsBusy = False Then BGWrite.RunWorkerAsync()
                    Loop
                    If LoadedCount > CacheFilesHighWater Then
                        RaiseEvent Progress("Waiting for writes to catch up")
                    End If
                    ' Second stall: waits while more than CacheFilesHighWater files are queued,
                    ' restarting the writer the same way.
                    Do While LoadedCount > CacheFilesHighWater And mvarStopCopy = False
                        clsShared.cDelay.DoEvents()
                        If BGWrite.IsBusy = False Then BGWrite.RunWorkerAsync()
                    Loop
                End If
                ' After a stop the current file is still loaded and queued below; the loop exits
                ' at the check at the end of this iteration.
                If mvarStopCopy = True Then
                    StopAll()
                End If
                Try
                    ' Counters are updated under the same lock WriteBuffer uses, so the reader's
                    ' threshold checks see the writer's releases.
                    If SourceFile.LoadContent Then
                        objFileDetails = New clsFileDetails(SourceFile, DestFolder)
                        SyncLock colCache
                            colCache.Add(objFileDetails)
                            CurrentCacheUse += SourceFile.lFileSize
                            RemainingCache = CacheMem - CurrentCacheUse
                            LoadedCount += 1
                        End SyncLock
                        RaiseEvent Progress("Read " & SourceFile.strFilenameOnly)
                        clsShared.cDelay.RegularDoEvents()
                    Else
                        AllFilesOK = False
                        RaiseEvent Progress("Reading " & strFile & " ... FAILED")
                        RaiseEvent ErrorRpt("Error copying " & SourceFile.strFilenameOnly, New Exception("Error copying files"))
                    End If
                Catch ex As Exception
                    AllFilesOK = False
                    RaiseEvent Progress("Reading " & strFile & " ... FAILED")
                    RaiseEvent ErrorRpt("Error copying " & SourceFile.strFilenameOnly, ex)
                End Try
            End If
            If mvarStopCopy Then
                StopAll()
                Exit For
            End If
        Next
        ' raise any notifications
        If UpToDate > 0 Or Deleted > 0 Then
            RaiseEvent Progress("Found " & UpToDate & " up-to-date files in Primary. Deleted " & Deleted & " files from dest.")
        End If
        clsShared.cDelay.RegularDoEvents()
        Return AllFilesOK
    End Function

    ''' <summary>
    ''' True when the target is missing, when OnlyCopyNewer is off, when the source is newer, or
    ''' when both share a modification date but differ in size; otherwise the target is current.
    ''' Used for both the destination and the differential primary copy.
    ''' </summary>
    Private Function IsCopyRequired(ByVal SourceFile As clsFileType, ByVal DestFilename As String) As Boolean
        IsCopyRequired = False
        If cFile.FileExists(DestFilename) = False Then
            IsCopyRequired = True
        Else
            Dim DestFile As New clsFileType
            DestFile.ReadFileDetails(DestFilename)
            If cJob.OnlyCopyNewer = False Then
                IsCopyRequired = True
            Else
                If cFile.FirstFileNewer(SourceFile.strFileWithPath, DestFile.strFileWithPath) Then
                    IsCopyRequired = True
                Else
                    ' Equal dates with different sizes still count as changed, so a file altered
                    ' without a newer timestamp is copied.
                    If SourceFile.dFileModDate = DestFile.dFileModDate And SourceFile.lFileSize <> DestFile.lFileSize Then
                        IsCopyRequired = True
                    End If
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Drains the cache in FIFO order, writing each file and stamping the source's modification
    ''' time. A second caller sees WritingBuffer set and returns False without writing; otherwise
    ''' the result is True unless a write failed.
    ''' </summary>
    Private Function WriteBuffer() As Boolean
        SyncLock colCache
            If WritingBuffer Then
                ' already writing - leave driver to handle it
                Exit Function
            End If
            WritingBuffer = True
        End SyncLock
        WriteBuffer = True
        Dim objFileDetails As clsFileDetails

        Dim DestFolder As String
        Dim SourceFile As clsFileType
        ' Only this drain removes entries, so a non-zero count cannot fall to zero before item 1
        ' is taken.
        Do While colCache.Count > 0
            SyncLock colCache
                objFileDetails = colCache(1)
                SourceFile = objFileDetails.SourceFile
                DestFolder = objFileDetails.Destfolder
                ' Counters drop before the bytes are written, so the reader can resume loading
                ' during this write.
                LoadedCount -= 1
                CurrentCacheUse = CurrentCacheUse - SourceFile.lFileSize
                RemainingCache = CacheMem - CurrentCacheUse
                colCache.Remove(1)
            End SyncLock
            Dim DestFilename As String = IO.Path.Combine(DestFolder, SourceFile.strFilenameOnly)
            Try
                System.IO.File.WriteAllBytes(DestFilename, SourceFile.strContent)
                ' The source's modification time is copied so later comparisons in IsCopyRequired
                ' see source and copy as equal.
                cFile.SetFileDateTime(DestFilename, SourceFile.dFileModDate)
                RaiseEvent Progress("Wrote " & SourceFile.strFilenameOnly)
            Catch AcEx As AccessViolationException
                RaiseEvent ErrorRpt("ERROR writing " & SourceFile.strFilenameOnly, AcEx)
                WriteBuffer = False
            Catch Ex As Exception
                RaiseEvent ErrorRpt("ERROR writing " & SourceFile.strFilenameOnly, Ex)
                WriteBuffer = False
            End Try
            ' Counted even when the write failed.
            Threading.Interlocked.Increment(mvarFilesProcessed)
            Threading.Interlocked.Increment(mVarCopyCount)
            ' A stop leaves any remaining entries queued; the next StartCopy clears them.
            If mvarStopCopy Then
                BGWrite.CancelAsync()
                Exit Do
            End If
        Loop
        WritingBuffer = False
    End Function

    ''' <summary>
    ''' File helper built with the application log; its Progress event is forwarded as CopyProgress
    ''' without the message text.
    ''' </summary>
    Dim WithEvents cFile As New Lorbeto.clsFile(clsShared.cLog)
    Private Sub cFile_Progress(ProgressString As String, Count As Long, Total As Long) Handles cFile.Progress
        RaiseEvent CopyProgress(Count, Total)
    End Sub

    Private Sub BGRead_ProgressChanged(sender As Object, e As ProgressChangedEventArgs) Handles BGRead.ProgressChanged
    End Sub
    Private Sub BGWrite_ProgressChanged(sender As Object, e As ProgressChangedEventArgs) Handles BGWrite.ProgressChanged
    End Sub

End Class
