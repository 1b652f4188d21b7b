Namespace Global.Lorbeto
    ''' <summary>
    ''' Wraps file-system calls for the copy code. CopyFile sends its failures to the clsLog passed
    ''' to New rather than throwing them.
    ''' </summary>
    Public Class clsFile
        ''' <summary>
        ''' Raised by CopyFile once per chunk written, with the bytes copied so far and the source
        ''' length.
        ''' </summary>
        Public Event Progress(ByVal ProgressString As String, ByVal Count As Long, ByVal Total As Long)
        ''' <summary>
        ''' 1,048,576 bytes per read. A 3,000,000-byte file takes three reads that return data, so
        ''' CopyFile raises Progress three times for it.
        ''' </summary>
        Private Const COPY_CHUNK_SIZE As Integer = 1048576
        Private cLog As clsLog
        ''' <summary>
        ''' StopCopy sets this, possibly from a Progress handler. CopyFile clears it on entry, so a
        ''' StopCopy made before a copy starts does not stop that copy.
        ''' </summary>
        Private mvarStopCopy As Boolean

        Public Sub New(ByVal Log As clsLog)
            cLog = Log
        End Sub

        Public Function FileExists(ByVal strFile As String) As Boolean
            Return IO.File.Exists(strFile)
        End Function

        Public Sub EraseFile(ByVal strFile As String)
            If IO.File.Exists(strFile) Then IO.File.Delete(strFile)
        End Sub

        Public Function FileWithoutExt(ByVal strFile As String) As String
            ' Passing Nothing drops the extension together with its dot, so "b.txt" gives "b".
            Return IO.Path.ChangeExtension(strFile, Nothing)
        End Function

        Public Sub WriteFileSysEncoded(ByVal strFile As String, ByVal strText As String)
            IO.File.WriteAllText(strFile, strText, Text.Encoding.Default)
        End Sub

        Public Sub MkMissingDir(ByVal strFolder As String)
            ' Creates any missing parent folders and does nothing if the folder already exists.
            IO.Directory.CreateDirectory(strFolder)
        End Sub

        ''' <summary>
        ''' Patterns are wildcards separated by ";", matched without regard to case; "*.*" matches every name.
        ''' </summary>
        Private Shared Function MatchesAny(ByVal strName As String, ByVal strPatterns As String) As Boolean
            For Each strPattern As String In strPatterns.Split(";"c)
                ' Blank entries, such as those from ";;" or a trailing ";", are skipped, and each
                ' pattern is trimmed, so "*.txt; *.doc" matches both "a.txt" and "c.doc".
                If strPattern.Trim <> "" AndAlso IO.Enumeration.FileSystemName.MatchesWin32Expression(IO.Enumeration.FileSystemName.TranslateWin32Expression(strPattern.Trim), strName) Then Return True
            Next
            ' Also reached when strPatterns is empty or holds only separators, so an empty list
            ' matches no name.
            Return False
        End Function

        Public Sub FillFiles(ByVal strFolder As String, ByVal strPatterns As String, ByVal colFiles As Collection)
            ' Date.MinValue lets in any file written after it, so in practice only the patterns
            ' filter.
            FillFilesAfterDate(strFolder, strPatterns, colFiles, Date.MinValue)
        End Sub

        Public Sub FillFilesAfterDate(ByVal strFolder As String, ByVal strPatterns As String, ByVal colFiles As Collection, ByVal dAfter As Date)
            ' Looks only at the folder's own files, not its subfolders, and adds bare names. The
            ' comparison is strict, so a file written exactly at dAfter is left out.
            For Each objFile As IO.FileInfo In New IO.DirectoryInfo(strFolder).GetFiles
                If objFile.LastWriteTime > dAfter AndAlso MatchesAny(objFile.Name, strPatterns) Then colFiles.Add(objFile.Name)
            Next
        End Sub

        Public Sub RemoveFilesMatchingExt(ByVal colFiles As Collection, ByVal strPatterns As String)
            ' Goes backwards because Collection is 1-based and Remove shifts later items down. A
            ' forward loop would skip the item after each removal.
            For i As Integer = colFiles.Count To 1 Step -1
                If MatchesAny(colFiles(i), strPatterns) Then colFiles.Remove(i)
            Next
        End Sub

        Public Sub FillFolders(ByVal strFolder As String, ByVal colFolders As Collection)
            For Each objFolder As IO.DirectoryInfo In New IO.DirectoryInfo(strFolder).GetDirectories
                ' The trailing separator marks each entry as a folder, in the same form clsJob
                ' gives its folder paths.
                colFolders.Add(objFolder.Name & IO.Path.DirectorySeparatorChar)
            Next
        End Sub

        ''' <summary>
        ''' Copies in chunks, raising Progress after each. Returns False when it fails or when StopCopy
        ''' is called during the copy; the partial destination file is then removed.
        ''' </summary>
        Public Function CopyFile(ByVal strSource As String, ByVal strDest As String) As Boolean
            ' Cleared on each call, so a stop requested during an earlier copy does not end this
            ' one.
            mvarStopCopy = False
            Try
                Dim bytBuffer(COPY_CHUNK_SIZE - 1) As Byte
                ' FileMode.Create truncates an existing destination. If a folder sits at strDest,
                ' the open throws, and the Catch logs it and returns False.
                Using fsSource As New IO.FileStream(strSource, IO.FileMode.Open, IO.FileAccess.Read), fsDest As New IO.FileStream(strDest, IO.FileMode.Create, IO.FileAccess.Write)
                    Dim lTotal As Long = fsSource.Length
                    Dim lCopied As Long = 0
                    Dim iRead As Integer = fsSource.Read(bytBuffer, 0, COPY_CHUNK_SIZE)
                    Do While iRead > 0
                        fsDest.Write(bytBuffer, 0, iRead)
                        lCopied += iRead
                        ' Raised before the stop check, so a handler that calls StopCopy ends the
                        ' loop after the chunk just written.
                        RaiseEvent Progress("Copying " & IO.Path.GetFileName(strSource), lCopied, lTotal)
                        If mvarStopCopy Then Exit Do
                        iRead = fsSource.Read(bytBuffer, 0, COPY_CHUNK_SIZE)
                    Loop
                End Using
                ' End Using has already closed both streams by this point, which lets EraseFile
                ' delete the partial file.
                If mvarStopCopy Then
                    EraseFile(strDest)
                    Return False
                End If
                ' Gives the copy the source's write time, so later date comparisons between the
                ' two files see them as equal.
                SetFileDateTime(strDest, IO.File.GetLastWriteTime(strSource))
                Return True
            Catch Ex As Exception
                cLog.AddAction(Ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return False
            End Try
        End Function

        Public Sub StopCopy()
            mvarStopCopy = True
        End Sub

        Public Function FirstFileNewer(ByVal strFirst As String, ByVal strSecond As String) As Boolean
            ' The comparison is strict, so equal write times return False.
            Return IO.File.GetLastWriteTime(strFirst) > IO.File.GetLastWriteTime(strSecond)
        End Function

        Public Sub SetFileDateTime(ByVal strFile As String, ByVal dDate As Date)
            IO.File.SetLastWriteTime(strFile, dDate)
        End Sub
    End Class
End Namespace
