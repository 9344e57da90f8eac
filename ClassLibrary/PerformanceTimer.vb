''' <summary>
''' Measures intervals with the Windows high-resolution performance counter, kept in a caller-owned
''' Data structure passed ByRef. Init or Data.Initialize reads the counter twice in a row, stores
''' the gap as Overhead and the counts per second as Frequency, and throws if the counter is
''' unavailable. Start records a start count, and getElapsedTime or getElapsedCounts subtract the
''' start count and Overhead from a stop count. The overloads taking a TimerValue use a count
''' sampled earlier with CurrentCounts, so one reading can end one interval and start the next.
''' </summary>
Public Class PerformanceTimer

#Region " Variables "

    Private Declare Function QueryPerformanceCounter Lib "Kernel32" _
        (ByRef count As Long) As Integer

    Private Declare Function QueryPerformanceFrequency Lib "Kernel32" _
        (ByRef timerFrequency As Long) As Integer

    Public Structure Data
        Public StartCount As Long
        Public StopCount As Long
        Public Overhead As Long
        Public Frequency As Long
        Public initCount As Long

        Public Sub Initialize()

            Dim tmp As Long
            Dim Post As Long

            'high-resolution counter ?
            If (QueryPerformanceCounter(tmp) <> 0) Then

                'get initial value
                QueryPerformanceCounter(Post)
                QueryPerformanceFrequency(Frequency)

                'populate the structure
                initCount = Post
                StartCount = 0
                StopCount = 0
                ' Overhead is the cost of one counter call, and it is removed from every measured
                ' interval.
                Overhead = Post - tmp

            Else

                Throw New Exception("High-resolution counter not supported.")

            End If

        End Sub

    End Structure

#End Region

#Region " Methods "
    Public Shared Function getElapsedTime( _
        ByRef MyData As Data _
    ) As Double

        QueryPerformanceCounter(MyData.StopCount)

        ' The result is in seconds, e.g. Frequency 10,000,000, StartCount 1,000, StopCount 26,000
        ' and Overhead 0 give 25,000 / 10,000,000 = 0.0025 s.
        Return ((MyData.StopCount - MyData.StartCount - MyData.Overhead) / MyData.Frequency)

    End Function

    Public Shared Function getElapsedTime( _
        ByRef MyData As Data, _
        ByVal TimerValue As Long _
    ) As Double

        MyData.StopCount = TimerValue

        Return ((MyData.StopCount - MyData.StartCount - MyData.Overhead) / MyData.Frequency)

    End Function

    Public Shared Function getElapsedCounts( _
        ByRef MyData As Data _
    ) As Long

        QueryPerformanceCounter(MyData.StopCount)

        Return (MyData.StopCount - MyData.StartCount - MyData.Overhead)

    End Function

    Public Shared Function Init(ByRef MyData As Data) As Boolean


        Dim tmp As Long
        Dim Post As Long

        'high-resolution counter ?
        If (QueryPerformanceCounter(tmp) <> 0) Then

            'get initial value
            QueryPerformanceCounter(Post)
            QueryPerformanceFrequency(MyData.Frequency)

            'populate the structure
            MyData.initCount = Post
            MyData.StartCount = 0
            MyData.StopCount = 0
            MyData.Overhead = Post - tmp

            Return True

        Else

            Throw New Exception("High-resolution counter not supported.")

        End If

    End Function

    ''' <summary>
    ''' Returns the raw count with no start count or overhead subtracted, for use with the
    ''' TimerValue overloads.
    ''' </summary>
    Public Shared Function CurrentCounts() As Long
        Dim tmp As Long
        QueryPerformanceCounter(tmp)

        Return tmp
    End Function

    Public Shared Sub Start(ByRef MyData As Data)
        QueryPerformanceCounter(MyData.StartCount)

    End Sub

    Public Shared Sub Start(ByRef MyData As Data, ByVal TimerValue As Long)

        MyData.StartCount = TimerValue

    End Sub
#End Region

End Class
