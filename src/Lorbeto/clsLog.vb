Namespace Global.Lorbeto
    ''' <summary>
    ''' Appends one dated line per action to the log file. Both copy threads write to it.
    ''' </summary>
    Public Class clsLog
        Private strLogFile As String

        Public Sub New(ByVal strFile As String)
            strLogFile = strFile
        End Sub

        Public Sub AddAction(ByVal strAction As String)
            ' Locking the instance keeps appends from the two threads apart, so lines are not
            ' interleaved and the file is not opened twice at once.
            SyncLock Me
                ' AppendAllText creates the log file on first use.
                IO.File.AppendAllText(strLogFile, Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & strAction & Environment.NewLine)
            End SyncLock
        End Sub

        Public Sub AddAction(ByVal objErr As ErrObject, ByVal objMethod As Reflection.MethodBase)
            AddAction("Error " & objErr.Number & ": " & objErr.Description & " in " & objMethod.Name)
        End Sub

        Public Sub AddAction(ByVal Ex As Exception, ByVal objMethod As Reflection.MethodBase)
            ' Gives lines such as "IOException: message in CopyFile". The tests look for the " in
            ' CopyFile" and " in StartCopy" endings.
            AddAction(Ex.GetType.Name & ": " & Ex.Message & " in " & objMethod.Name)
        End Sub
    End Class
End Namespace
