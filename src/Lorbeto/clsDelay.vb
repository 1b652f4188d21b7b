Namespace Global.Lorbeto
    ''' <summary>
    ''' Short waits that let the other copy thread run.
    ''' </summary>
    Public Class clsDelay
        Private Const REGULAR_INTERVAL_MS As Long = 100
        Private lLastTick As Long

        Public Sub DoEvents()
            Threading.Thread.Sleep(1)
            lLastTick = Environment.TickCount64
        End Sub

        Public Sub RegularDoEvents()
            If Environment.TickCount64 - lLastTick >= REGULAR_INTERVAL_MS Then DoEvents()
        End Sub
    End Class
End Namespace
