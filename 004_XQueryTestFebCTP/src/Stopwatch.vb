''' <summary>
''' Times the fills, index builds and queries in seconds, with the framework's high-resolution
''' counter.
''' </summary>
Public Class Stopwatch

    Private lngStart As Long

    Public Sub Start(ByVal strName As String)
        lngStart = ReadCounter()
    End Sub

    ''' <summary>
    ''' Seconds since Start, or 0 when the watch isn't running.
    ''' </summary>
    Public Function ElapsedTime() As Double
        If lngStart = 0 Then Return 0
        Return (ReadCounter() - lngStart) / Global.System.Diagnostics.Stopwatch.Frequency
    End Function

    Public Sub Done()
        lngStart = 0
    End Sub

    Private Shared Function ReadCounter() As Long
        Dim lngCount As Long = Global.System.Diagnostics.Stopwatch.GetTimestamp()
        If lngCount = 0 Then Throw New StopwatchException
        Return lngCount
    End Function

End Class
