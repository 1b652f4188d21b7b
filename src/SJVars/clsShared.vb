Namespace Global.SJVars
    ''' <summary>
    ''' Settings, log and delay shared by the whole program. SJCopy.ini and SJCopy.log live in the
    ''' SJCopy folder under the user's application data folder. A caller may replace any of them.
    ''' </summary>
    Public Class clsShared
        Private Shared ReadOnly strDataFolder As String = IO.Directory.CreateDirectory(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "SJCopy")).FullName
        Public Shared cSettings As New Lorbeto.clsSettings(IO.Path.Combine(strDataFolder, "SJCopy.ini"))
        Public Shared cLog As New Lorbeto.clsLog(IO.Path.Combine(strDataFolder, "SJCopy.log"))
        Public Shared cDelay As New Lorbeto.clsDelay
    End Class
End Namespace
