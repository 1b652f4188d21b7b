Namespace Global.SJVars
    ''' <summary>
    ''' One copy job. Sources and ExcludeFolders hold one folder per line.
    ''' </summary>
    Public Class clsJob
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

        Private Shared Function ParseFolders(ByVal strLines As String) As List(Of String)
            Dim colFolders As New List(Of String)
            For Each strLine As String In strLines.Split(ControlChars.Lf)
                If strLine.Trim <> "" Then colFolders.Add(IO.Path.TrimEndingDirectorySeparator(strLine.Trim) & IO.Path.DirectorySeparatorChar)
            Next
            Return colFolders
        End Function

        Public Function ParsedSources() As List(Of String)
            Return ParseFolders(Sources)
        End Function

        ''' <summary>
        ''' The source's own folder name under Destination, ending with the separator.
        ''' </summary>
        Public Function Dest(ByVal strSource As String) As String
            Return IO.Path.Combine(Destination, IO.Path.GetFileName(IO.Path.TrimEndingDirectorySeparator(strSource))) & IO.Path.DirectorySeparatorChar
        End Function

        ''' <summary>
        ''' Where a full run to DifferentialPrimary put the same source.
        ''' </summary>
        Public Function ParsedDifferentialPrimary(ByVal strSource As String) As String
            Return IO.Path.Combine(DifferentialPrimary, IO.Path.GetFileName(IO.Path.TrimEndingDirectorySeparator(strSource))) & IO.Path.DirectorySeparatorChar
        End Function

        Public Function ExcludeThisFolder(ByVal strFolder As String) As Boolean
            Return ParseFolders(ExcludeFolders).Contains(IO.Path.TrimEndingDirectorySeparator(strFolder) & IO.Path.DirectorySeparatorChar)
        End Function
    End Class
End Namespace
