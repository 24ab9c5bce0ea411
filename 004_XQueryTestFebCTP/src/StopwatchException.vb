''' <summary>
''' Exception reporting that the Kernel32 QueryPerformanceCounter call returned zero, through a
''' fixed message.
''' </summary>
Public Class StopwatchException
    Inherits ApplicationException

    ''' <summary>
    ''' Every instance reports the same text, whatever base message exists.
    ''' </summary>
    Public Overrides ReadOnly Property Message() As String
        Get
            Return "Stopwatch: QueryPerformanceCounter[Kernel32] returned 0"
        End Get
    End Property
End Class
