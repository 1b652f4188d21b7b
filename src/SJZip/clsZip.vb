Namespace Global.SJZip
    Public Class clsZip
        Public RootDirectory As String = ""

        ''' <summary>
        ''' Makes a new zip holding the file under its path relative to RootDirectory. Returns False
        ''' when it fails.
        ''' </summary>
        Public Function Zip(ByVal strZipFile As String, ByVal strFile As String) As Boolean
            Try
                If IO.File.Exists(strZipFile) Then IO.File.Delete(strZipFile)
                Using objZip As ZipArchive = ZipFile.Open(strZipFile, ZipArchiveMode.Create)
                    objZip.CreateEntryFromFile(strFile, IO.Path.GetRelativePath(RootDirectory, strFile).Replace(IO.Path.DirectorySeparatorChar, "/"c))
                End Using
                Return True
            Catch
                Return False
            End Try
        End Function
    End Class
End Namespace
