Namespace Core
    Public Class Tools
        ''' <summary>Elapsed milliseconds as hh:mm:ss.fff (hours may pass 24), e.g. 3723004 gives 01:02:03.004.</summary>
        Public Shared Function 毫秒转日常时间格式(ms As Long) As String
            Dim t = TimeSpan.FromMilliseconds(ms)
            Return String.Format("{0:00}:{1:00}:{2:00}.{3:000}", Math.Floor(t.TotalHours), t.Minutes, t.Seconds, t.Milliseconds)
        End Function
    End Class
End Namespace
