Namespace Global.Lorbeto
    ''' <summary>
    ''' Reads name=value lines from the settings file. A missing file or name gives the default.
    ''' </summary>
    Public Class clsSettings
        Private strSettingsFile As String

        Public Sub New(ByVal strFile As String)
            strSettingsFile = strFile
        End Sub

        ''' <summary>
        ''' Reads the file again on every call, so an edit to it applies to the next lookup.
        ''' </summary>
        Public Function sGet(ByVal strName As String, ByVal strDefault As String) As String
            If IO.File.Exists(strSettingsFile) Then
                For Each strLine As String In IO.File.ReadAllLines(strSettingsFile)
                    Dim iEquals As Integer = strLine.IndexOf("="c)
                    ' iEquals > 0 skips lines that have no "=" or that start with one. Names are
                    ' trimmed and compared without case, and the first matching line wins. For
                    ' example, "MaxCacheFileSize = 1" gives "1".
                    If iEquals > 0 AndAlso String.Equals(strLine.Substring(0, iEquals).Trim, strName, StringComparison.OrdinalIgnoreCase) Then
                        Return strLine.Substring(iEquals + 1).Trim
                    End If
                Next
            End If
            Return strDefault
        End Function
    End Class
End Namespace
