Namespace Global.Lorbeto
    ''' <summary>
    ''' Holds one file's details and, after LoadContent succeeds, its bytes.
    ''' </summary>
    Public Class clsFileType
        Public strFileWithPath As String
        Public strFilenameOnly As String
        Public lFileSize As Long
        Public dFileModDate As Date
        Public strContent As Byte()

        ''' <summary>
        ''' Must run before LoadContent, which reads from strFileWithPath. Reading Length throws if
        ''' the file does not exist.
        ''' </summary>
        Public Sub ReadFileDetails(ByVal strFile As String)
            Dim objInfo As New IO.FileInfo(strFile)
            strFileWithPath = objInfo.FullName
            strFilenameOnly = objInfo.Name
            lFileSize = objInfo.Length
            dFileModDate = objInfo.LastWriteTime
        End Sub

        Public Function LoadContent() As Boolean
            Try
                strContent = IO.File.ReadAllBytes(strFileWithPath)
                Return True
            Catch
                ' Any read failure returns False and leaves strContent as it was before.
                Return False
            End Try
        End Function
    End Class
End Namespace
