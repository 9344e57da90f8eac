Imports ClassLibrary
Imports NUnit.Framework

<TestFixture>
Public Class PerformanceTimerTests

    <Test>
    Public Sub MeasuresASleep()
        Dim data As PerformanceTimer.Data
        ' Data is a structure that must be initialized before Start fills in its starting count.
        data.Initialize()
        PerformanceTimer.Start(data)
        Threading.Thread.Sleep(50)

        Dim seconds As Double = PerformanceTimer.getElapsedTime(data)
        Dim counts As Long = PerformanceTimer.getElapsedCounts(data)

        Assert.That(seconds, [Is].InRange(0.05, 1.0))
        ' The counts are read after the seconds, so counts divided by Frequency must lie between
        ' that time and 50 ms more.
        Assert.That(counts / data.Frequency, [Is].InRange(seconds, seconds + 0.05))
    End Sub
End Class
