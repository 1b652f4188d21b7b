<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' One test for each job of shared/JOBS.md, then the rules they rest on. Each test works in its
''' own temp folder, with the settings and log files there.
''' </summary>
Public Class JobTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets a fresh temp folder, which
    ''' Dispose deletes.
    ''' </summary>
    Private strRoot As String = Directory.CreateTempSubdirectory("sjcopy").FullName
    Private strSrc As String = Path.Combine(strRoot, "src")
    Private strLog As String = Path.Combine(strRoot, "SJCopy.log")
    Private strIni As String = Path.Combine(strRoot, "SJCopy.ini")

    Public Sub New()
        ' clsShared's fields are Shared, so each test swaps in its own log and settings. This is
        ' why the assembly turns off test parallelization.
        clsShared.cLog = New clsLog(strLog)
        clsShared.cSettings = New clsSettings(strIni)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(strRoot, True)
    End Sub

    Private Function MakeFile(ByVal strRel As String, ByVal strText As String) As String
        Dim strFile As String = Path.Combine(strRoot, strRel)
        Directory.CreateDirectory(Path.GetDirectoryName(strFile))
        File.WriteAllText(strFile, strText)
        Return strFile
    End Function

    Private Function NewJob(ByVal strDest As String) As clsJob
        Dim cJob As New clsJob
        cJob.Sources = strSrc
        cJob.Destination = Path.Combine(strRoot, strDest)
        Return cJob
    End Function

    Private Function Names(ByVal strRel As String) As String()
        Dim strFolder As String = Path.Combine(strRoot, strRel)
        ' Relative paths of every file and folder below strRel, sorted ordinally so that
        ' comparisons do not depend on enumeration order. Throws if the folder is missing.
        Return Directory.GetFileSystemEntries(strFolder, "*", SearchOption.AllDirectories).Select(Function(s) Path.GetRelativePath(strFolder, s)).Order(StringComparer.Ordinal).ToArray
    End Function

    Private Sub AssertSameTree(ByVal strA As String, ByVal strB As String)
        ' Folders need only matching names, while each file must also match in bytes and in last
        ' write time.
        Assert.Equal(Names(strA), Names(strB))
        For Each strRel As String In Names(strA).Where(Function(s) File.Exists(Path.Combine(strRoot, strA, s)))
            Assert.Equal(File.ReadAllBytes(Path.Combine(strRoot, strA, strRel)), File.ReadAllBytes(Path.Combine(strRoot, strB, strRel)))
            Assert.Equal(File.GetLastWriteTime(Path.Combine(strRoot, strA, strRel)), File.GetLastWriteTime(Path.Combine(strRoot, strB, strRel)))
        Next
    End Sub

    <Fact>
    Public Sub CopiesTreesWithCacheAndDirectCopies()
        ' The fixed write time checks that copies keep the source's date.
        File.SetLastWriteTime(MakeFile("A/a.txt", "alpha"), New Date(2020, 1, 2))
        MakeFile("A/x/y/b.txt", "beta")
        ' The empty folder must still appear in the destination.
        Directory.CreateDirectory(Path.Combine(strRoot, "A/empty"))
        ' Expected to report CopyProgress up to its full 200000 bytes, while small files such as
        ' b.txt report a "Wrote" progress line.
        MakeFile("B/big.bin", New String("b"c, 200000))
        MakeFile("B/z/q", "q")
        For i As Integer = 1 To 300
            MakeFile("A/many/" & i, "file " & i)
        Next
        Dim cJob As clsJob = NewJob("dest")
        ' The CRLF line ends and the blank middle line check that source parsing tolerates both.
        cJob.Sources = Path.Combine(strRoot, "A") & vbCrLf & "  " & vbCrLf & Path.Combine(strRoot, "B")
        Dim cRun As New clsCopyRun
        cRun.Run(cJob)
        AssertSameTree("A", "dest/A")
        AssertSameTree("B", "dest/B")
        Assert.True(cRun.Has("DoingFolder " & Path.Combine(strRoot, "A/x/y/")))
        Assert.True(cRun.Has("Progress Wrote b.txt"))
        Assert.True(cRun.Has("CopyProgress 200000/200000"))
        ' 304 = a.txt + b.txt + 300 files in many + big.bin + q.
        Assert.Equal(304, cRun.cXcopy.CopyCount)
        Assert.Equal(304, cRun.cXcopy.ReadTotalFilesCopied)
        Assert.Equal(304, cRun.cXcopy.FileCount)
        ' Five is the number of subfolders under the two sources: x, x/y, empty, many and z.
        Assert.Equal(5, cRun.cXcopy.FolderCount)
    End Sub

    <Fact>
    Public Sub OnlyNewerCopiesChangedFilesOnly()
        Dim strA As String = MakeFile("src/a.txt", "a")
        MakeFile("src/b.txt", "b")
        Dim cJob As clsJob = NewJob("dest")
        cJob.OnlyCopyNewer = True
        Dim cRun As New clsCopyRun
        cRun.Run(cJob)
        ' An hour later than the copy from the first run, which took the source's earlier time.
        File.SetLastWriteTime(strA, Now.AddHours(1))
        cRun.Run(cJob)
        ' The counts cover only the second run: both files are examined but only a.txt is copied.
        Assert.Equal(1, cRun.cXcopy.CopyCount)
        Assert.Equal(2, cRun.cXcopy.FileCount)
        AssertSameTree("src", "dest/src")
    End Sub

    <Fact>
    Public Sub FiltersIncludeExcludeAndDate()
        For Each strName As String In {"a.txt", "b.txt", "c.doc", "d.bin"}
            MakeFile("src/" & strName, strName)
        Next
        File.SetLastWriteTime(MakeFile("src/old.txt", "old"), New Date(2000, 1, 1))
        Dim cJob As clsJob = NewJob("dest")
        cJob.FilterIncludeExt = True
        ' The space after ";" checks that patterns are trimmed.
        cJob.IncludeExt = "*.txt; *.doc"
        cJob.FilterExcludeExt = True
        ' "b*" removes b.txt even though it passes the include list. d.bin fails the include list
        ' and old.txt fails the date filter.
        cJob.ExcludeExt = "b*"
        cJob.FilterDate = True
        cJob.AfterDate = New Date(2010, 1, 1)
        Dim cRun As New clsCopyRun
        cRun.Run(cJob)
        Assert.Equal({"a.txt", "c.doc"}, Names("dest/src"))
    End Sub

    <Fact>
    Public Sub SkipsExcludedAndNoBackupFolders()
        MakeFile("src/keep/k.txt", "k")
        MakeFile("src/skip/s.txt", "s")
        ' The marker file is expected to skip nb and its subfolders until IgnoreNoBackupYCP is
        ' set.
        MakeFile("src/nb/NoBackup.ycp", "")
        MakeFile("src/nb/sub/t.txt", "t")
        Dim cJob As clsJob = NewJob("dest")
        ' The first entry does not exist and the second has no trailing separator, which
        ' AsFolder's normalisation still matches.
        cJob.ExcludeFolders = Path.Combine(strRoot, "other") & vbLf & Path.Combine(strRoot, "src/skip")
        Dim cRun As New clsCopyRun
        cRun.Run(cJob)
        Assert.Equal({"keep", Path.Combine("keep", "k.txt")}, Names("dest/src"))
        Assert.True(cRun.Has("DoingFolder " & Path.Combine(strRoot, "src/skip/") & " - EXCLUDED"))
        Assert.True(cRun.Has("Progress NoBackup.ycp found"))
        cJob.IgnoreNoBackupYCP = True
        ' A second run into the same destination, now ignoring the marker.
        cRun.Run(cJob)
        Assert.True(File.Exists(Path.Combine(strRoot, "dest/src/nb/sub/t.txt")))
    End Sub

    Private Function ReadRecovery(ByVal strZip As String) As String
        Using objZip As Compression.ZipArchive = Compression.ZipFile.OpenRead(Path.Combine(strRoot, strZip))
            Return New StreamReader(objZip.GetEntry("HowToRestore.txt").Open).ReadToEnd
        End Using
    End Function

    <Fact>
    Public Sub DifferentialCopiesOnlyChangesAndZipsRecovery()
        MakeFile("src/u.txt", "unchanged")
        MakeFile("src/sub/u2.txt", "unchanged too")
        Dim strC As String = MakeFile("src/c.txt", "before")
        MakeFile("two/t.txt", "two")
        Dim cJob As clsJob = NewJob("primary")
        ' Two sources, so each gets its own folder and its own recovery zip in the differential.
        cJob.Sources = strSrc & vbLf & Path.Combine(strRoot, "two")
        cJob.OnlyCopyNewer = True
        Dim cRun As New clsCopyRun
        cRun.Run(cJob)
        File.WriteAllText(strC, "after")
        ' An hour ahead, so the changed file counts as newer than its copy in the primary.
        File.SetLastWriteTime(strC, Now.AddHours(1))
        MakeFile("src/n.txt", "new")
        cJob.Destination = Path.Combine(strRoot, "diff")
        cJob.Differential = True
        cJob.DifferentialPrimary = Path.Combine(strRoot, "primary")
        cRun.Run(cJob)
        ' Only the changed and new files are copied. sub exists but holds nothing, because u2.txt
        ' is unchanged.
        Assert.Equal({"HowToRestore.zip", "c.txt", "n.txt", "sub"}, Names("diff/src"))
        Dim strRecovery As String = ReadRecovery("diff/src/HowToRestore.zip")
        ' The recovery text points at the primary's copies of unchanged files and leaves out
        ' changed ones. Each source's zip lists only that source.
        Assert.Contains(Path.Combine(strRoot, "primary/src/u.txt"), strRecovery)
        Assert.Contains(Path.Combine(strRoot, "primary/src/sub/u2.txt"), strRecovery)
        Assert.DoesNotContain("c.txt", strRecovery)
        Assert.DoesNotContain("u.txt", ReadRecovery("diff/two/HowToRestore.zip"))
    End Sub

    <Fact>
    Public Sub PauseHoldsTheCopyUntilUnpaused()
        MakeFile("src/a.txt", "a")
        MakeFile("src/big.bin", New String("b"c, 100000))
        Dim cRun As New clsCopyRun
        Dim blnPausedOnce As Boolean = False
        ' Only the first DoingFolder pauses. Later ones would otherwise toggle the pause back off.
        AddHandler cRun.cXcopy.DoingFolder, Sub(f)
                                                If Not blnPausedOnce Then cRun.cXcopy.PauseUnpause()
                                                blnPausedOnce = True
                                            End Sub
        Threading.SynchronizationContext.SetSynchronizationContext(Nothing)
        ' Calls StartCopy directly rather than through Run, so the test can check state while the
        ' copy is held.
        cRun.cXcopy.StartCopy(NewJob("dest"))
        Assert.True(Threading.SpinWait.SpinUntil(Function() cRun.cXcopy.Paused, 10000))
        ' While paused, FinishedCopy must not arrive within 300 ms and nothing may be copied.
        Assert.False(cRun.evtFinished.WaitOne(300))
        Assert.Equal(0, cRun.cXcopy.CopyCount)
        Assert.Equal({}, Names("dest/src"))
        ' The second PauseUnpause resumes the copy, which must then finish and match the source.
        cRun.cXcopy.PauseUnpause()
        Assert.True(cRun.evtFinished.WaitOne(60000))
        AssertSameTree("src", "dest/src")
    End Sub

    <Fact>
    Public Sub StopEndsBigFileAndRestartRunsOnce()
        ' 3,000,000 bytes spans several 1 MiB chunks, and the handler stops on the first
        ' CopyProgress.
        MakeFile("src/big.bin", New String("b"c, 3000000))
        MakeFile("src/sub/a.txt", "a")
        Dim cRun As New clsCopyRun
        Dim hStop As clsXcopy.CopyProgressEventHandler = Sub(c, t) cRun.cXcopy.StopCopy()
        AddHandler cRun.cXcopy.CopyProgress, hStop
        cRun.Run(NewJob("dest"))
        ' A stop must end with CopyStopped followed by FinishedCopy, report no error, and leave no
        ' partial file.
        Assert.Equal({"CopyStopped", "FinishedCopy"}, cRun.colEvents.Skip(cRun.colEvents.Count - 2))
        Assert.False(cRun.Has("ErrorRpt"))
        Assert.Equal({}, Names("dest/src"))
        RemoveHandler cRun.cXcopy.CopyProgress, hStop
        ' A rerun without the stop handler must copy everything, so a stop leaves no state that
        ' blocks later runs.
        cRun.Run(NewJob("dest"))
        AssertSameTree("src", "dest/src")
        Assert.Equal(2, cRun.cXcopy.CopyCount)
        ' colEvents keeps events across runs on the same clsCopyRun, so this counts one
        ' FinishedCopy for each of the two runs.
        Assert.Equal(2, cRun.colEvents.Where(Function(s) s = "FinishedCopy").Count)
        For i As Integer = 1 To 3
            MakeFile("many/" & i, New String("m"c, 70000))
        Next
        ' Pausing and stopping in the same handler: the stop is expected to end the run even
        ' though it is paused.
        AddHandler cRun.cXcopy.DoingFolder, Sub(f)
                                                cRun.cXcopy.PauseUnpause()
                                                cRun.cXcopy.StopCopy()
                                            End Sub
        Dim cJob As clsJob = NewJob("paused")
        cJob.Sources = Path.Combine(strRoot, "many")
        cRun.Run(cJob)
        Assert.Equal({"CopyStopped", "FinishedCopy"}, cRun.colEvents.Skip(cRun.colEvents.Count - 2))
        ' Only the file in hand when the copy stops is still copied.
        Assert.True(cRun.cXcopy.CopyCount <= 1)
    End Sub

    <Fact>
    Public Sub CacheSettingsComeFromTheSettingsFile()
        MakeFile("src/s.txt", "small")
        MakeFile("src/m.bin", New String("m"c, 1500))
        Dim cRun As New clsCopyRun
        cRun.Run(NewJob("dest1"))
        Assert.Equal(DEFAULT_CACHE_COUNT, cRun.cXcopy.ReadMaxCount)
        ' ReadMaxCache is in bytes, at 1,000,000 per MB.
        Assert.Equal(DEFAULT_CACHE_SIZE_MB * 1000000L, cRun.cXcopy.ReadMaxCache)
        Assert.True(cRun.Has("Progress Wrote m.bin"))
        ' CacheMem=3000 is expected to give 3,000,000,000 bytes. With MaxCacheFileSize = 1, the
        ' 1500-byte m.bin is expected to report CopyProgress, while the 5-byte s.txt still reports
        ' "Wrote".
        File.WriteAllText(strIni, "CacheCount=10" & vbLf & "MaxCacheFileSize = 1" & vbLf & "CacheMem=3000")
        cRun = New clsCopyRun
        cRun.Run(NewJob("dest2"))
        Assert.Equal(10, cRun.cXcopy.ReadMaxCount)
        Assert.Equal(3000000000L, cRun.cXcopy.ReadMaxCache)
        Assert.True(cRun.Has("CopyProgress 1500/1500"))
        Assert.True(cRun.Has("Progress Wrote s.txt"))
        ' Nothing is expected to stay loaded in the cache after the run.
        Assert.Equal(0, cRun.cXcopy.ReadLoadedCount)
        Assert.Equal(0, cRun.cXcopy.ReadCacheUse)
        AssertSameTree("src", "dest2/src")
    End Sub

    <Fact>
    Public Sub ErrorsAreReportedAndLoggedWhileTheRunGoesOn()
        MakeFile("src/a.txt", "a")
        MakeFile("src/big.bin", New String("b"c, 100000))
        For i As Integer = 1 To 200
            MakeFile("src/ok/" & i, "ok")
        Next
        ' Folders sitting where a.txt and big.bin would be written make those writes fail.
        Directory.CreateDirectory(Path.Combine(strRoot, "dest/src/a.txt"))
        Directory.CreateDirectory(Path.Combine(strRoot, "dest/src/big.bin"))
        ' A CacheCount that is not a number is expected to be logged "in StartCopy" without ending
        ' the run.
        File.WriteAllText(strIni, "CacheCount=abc")
        Dim cRun As New clsCopyRun
        cRun.Run(NewJob("dest"))
        Assert.True(cRun.Has("ErrorRpt ERROR writing a.txt"))
        Assert.True(cRun.Has("Progress COPY FAILED"))
        Assert.True(cRun.Has("ErrorRpt Error copying to " & Path.Combine(strRoot, "dest/src/big.bin")))
        AssertSameTree("src/ok", "dest/src/ok")
        Dim strLogText As String = File.ReadAllText(strLog)
        Assert.Contains("in StartCopy", strLogText)
        Assert.Contains("in CopyFile", strLogText)
        File.Delete(strIni)
        MakeFile("two/t.txt", "t")
        MakeFile("two/sub/u.txt", "u")
        ' A file sitting where the folder dest/two/sub must go is expected to give an error, while
        ' t.txt is still copied.
        MakeFile("dest/two/sub", "a file where the folder goes")
        Dim cJob As clsJob = NewJob("dest")
        cJob.Sources = Path.Combine(strRoot, "two")
        cRun.Run(cJob)
        Assert.True(cRun.Has("ErrorRpt Error copying sub"))
        Assert.True(File.Exists(Path.Combine(strRoot, "dest/two/t.txt")))
    End Sub

    <Fact>
    Public Sub OnlyNewerComparesDateThenSize()
        Dim dDate As New Date(2021, 5, 5)
        File.SetLastWriteTime(MakeFile("src/same.txt", "abc"), dDate)
        ' Same date but a different size: the copy is still expected to happen under
        ' OnlyCopyNewer.
        File.SetLastWriteTime(MakeFile("dest/src/same.txt", "abcdef"), dDate)
        File.SetLastWriteTime(MakeFile("src/old.txt", "source"), dDate)
        ' The destination is a day newer, so OnlyCopyNewer is expected to keep it.
        File.SetLastWriteTime(MakeFile("dest/src/old.txt", "dest"), dDate.AddDays(1))
        Dim cJob As clsJob = NewJob("dest")
        cJob.OnlyCopyNewer = True
        Dim cRun As New clsCopyRun
        cRun.Run(cJob)
        Assert.Equal("abc", File.ReadAllText(Path.Combine(strRoot, "dest/src/same.txt")))
        Assert.Equal("dest", File.ReadAllText(Path.Combine(strRoot, "dest/src/old.txt")))
        ' Without OnlyCopyNewer, the older source overwrites the newer destination.
        cJob.OnlyCopyNewer = False
        cRun.Run(cJob)
        Assert.Equal("source", File.ReadAllText(Path.Combine(strRoot, "dest/src/old.txt")))
    End Sub

    <Fact>
    Public Sub DifferentialDeletesCopiesThatMatchThePrimary()
        Dim dDate As New Date(2022, 3, 3)
        File.SetLastWriteTime(MakeFile("src/stale.txt", "current"), dDate)
        File.SetLastWriteTime(MakeFile("primary/src/stale.txt", "current"), dDate)
        ' The source and primary match, so this older differential copy is expected to be removed.
        File.SetLastWriteTime(MakeFile("diff/src/stale.txt", "old"), dDate.AddDays(-1))
        File.SetLastWriteTime(MakeFile("src/same.txt", "same"), dDate)
        File.SetLastWriteTime(MakeFile("primary/src/same.txt", "same"), dDate)
        ' All three files match, so the differential copy is also expected to be removed, leaving
        ' only the recovery zip.
        File.SetLastWriteTime(MakeFile("diff/src/same.txt", "same"), dDate)
        Dim cJob As clsJob = NewJob("diff")
        cJob.OnlyCopyNewer = True
        cJob.Differential = True
        cJob.DifferentialPrimary = Path.Combine(strRoot, "primary")
        Dim cRun As New clsCopyRun
        cRun.Run(cJob)
        Assert.Equal({"HowToRestore.zip"}, Names("diff/src"))
        Dim strRecovery As String = ReadRecovery("diff/src/HowToRestore.zip")
        Assert.Contains(Path.Combine(strRoot, "primary/src/stale.txt"), strRecovery)
        Assert.Contains(Path.Combine(strRoot, "primary/src/same.txt"), strRecovery)
    End Sub
End Class
