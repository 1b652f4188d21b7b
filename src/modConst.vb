''' <summary>
''' Default cache limits: size in megabytes, largest cached file in kilobytes, and file count.
''' </summary>
Public Module modConst
    Public Const DEFAULT_CACHE_SIZE_MB = 16
    Public Const DEFAULT_MAX_FILE_SIZE_KB = 65
    Public Const DEFAULT_CACHE_COUNT = 250
End Module
