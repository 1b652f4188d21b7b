Namespace Global.SJVars
    ''' <summary>
    ''' One copy job. Sources and ExcludeFolders hold one folder per line.
    ''' </summary>
    Public Class clsJob
        ''' <summary>
        ''' Lines may end in CRLF, because AsFolder's Trim removes the leftover carriage return.
        ''' </summary>
        Public Sources As String = ""
        Public Destination As String = ""
        Public DifferentialPrimary As String = ""
        Public ExcludeFolders As String = ""
        Public Differential As Boolean
        Public IgnoreNoBackupYCP As Boolean
        Public FilterIncludeExt As Boolean
        Public FilterExcludeExt As Boolean
        Public FilterDate As Boolean
        Public OnlyCopyNewer As Boolean
        Public IncludeExt As String = "*.*"
        Public ExcludeExt As String = ""
        Public AfterDate As Date

        Private Shared Function AsFolder(ByVal strFolder As String) As String
            ' Trims, then leaves exactly one trailing separator, so " /data/A " and "/data/A/"
            ' both give "/data/A/". This lets folder paths be compared as plain strings.
            Return IO.Path.TrimEndingDirectorySeparator(strFolder.Trim) & IO.Path.DirectorySeparatorChar
        End Function

        Private Shared Function ParseFolders(ByVal strLines As String) As List(Of String)
            Dim colFolders As New List(Of String)
            For Each strLine As String In strLines.Split(ControlChars.Lf)
                ' Blank lines are skipped and duplicates are kept.
                If strLine.Trim <> "" Then colFolders.Add(AsFolder(strLine))
            Next
            Return colFolders
        End Function

        ''' <summary>
        ''' The source's own folder name under strRoot, ending with the separator.
        ''' </summary>
        Private Shared Function SourceUnder(ByVal strRoot As String, ByVal strSource As String) As String
            ' The trailing separator is trimmed first because GetFileName of a path ending in one
            ' is empty. For example, source "/data/A/" under root "/backup" gives "/backup/A/".
            Return AsFolder(IO.Path.Combine(strRoot, IO.Path.GetFileName(IO.Path.TrimEndingDirectorySeparator(strSource))))
        End Function

        Public Function ParsedSources() As List(Of String)
            Return ParseFolders(Sources)
        End Function

        Public Function Dest(ByVal strSource As String) As String
            Return SourceUnder(Destination, strSource)
        End Function

        ''' <summary>
        ''' Where a full run to DifferentialPrimary put the same source.
        ''' </summary>
        Public Function ParsedDifferentialPrimary(ByVal strSource As String) As String
            Return SourceUnder(DifferentialPrimary, strSource)
        End Function

        Public Function ExcludeThisFolder(ByVal strFolder As String) As Boolean
            ' Parses ExcludeFolders again on each call. Both sides go through AsFolder, so
            ' "/src/skip" matches "/src/skip/". Contains compares with case.
            Return ParseFolders(ExcludeFolders).Contains(AsFolder(strFolder))
        End Function
    End Class
End Namespace
