Imports System.IO
Imports ClassLibrary
Imports NUnit.Framework

''' <summary>
''' Each test starts where a capture ends: the receiver is started on the com4 stand-in with the test
''' key table, and Harness.Capture hands it one capture's pulse widths.
''' </summary>
<TestFixture>
Public Class LIRCServerTests

    Private WithEvents Receiver As clsLIRCServer
    Private Events As List(Of String)

    <SetUp>
    Public Sub StartReceiver()
        Events = New List(Of String)
        Receiver = New clsLIRCServer("..\..\..\ClassLibrary\remotes.ini", Nothing, "com4")
        Receiver.Start()
    End Sub

    <TearDown>
    Public Sub StopReceiver()
        Receiver.Dispose()
    End Sub

    Private Sub Receiver_NewKey(ByVal Remote As String, ByVal Key As String, ByVal code As String) Handles Receiver.NewKey
        Events.Add(String.Format("new {0} {1} {2}", Remote, Key, code))
    End Sub

    Private Sub Receiver_RepeatKey(ByVal Remote As String, ByVal key As String, ByVal Count As Integer, ByVal code As String) Handles Receiver.RepeatKey
        Events.Add(String.Format("repeat {0} {1} {2}", Remote, key, Count))
    End Sub

    Private Sub Receiver_UnknownKey(ByVal code As String) Handles Receiver.UnknownKey
        Events.Add("unknown " & code)
    End Sub

    <Test>
    Public Sub KnownCodeRaisesNewKey()
        Harness.Capture(Receiver, Harness.KeyPulses(&H10EF807FUI))
        Harness.Capture(Receiver, Harness.KeyPulses(&H20DF10EFUI))

        CollectionAssert.AreEqual(New String() {"new TestRemote Play 10EF807F", "new OtherRemote Power 20DF10EF"}, Events)
    End Sub

    <Test>
    Public Sub UnknownOrBrokenCaptures()
        Harness.Capture(Receiver, Harness.KeyPulses(&H10EF1234UI))
        Dim cut As Long() = Harness.KeyPulses(&H10EF807FUI)
        Array.Resize(cut, 66)
        Harness.Capture(Receiver, cut)

        CollectionAssert.AreEqual(New String() {"unknown 10EF1234"}, Events)
    End Sub

    <Test>
    Public Sub HeldKeyRaisesRepeatKeyAfterTheFirstDelay()
        Harness.Capture(Receiver, Harness.KeyPulses(&H10EF807FUI))
        Harness.Capture(Receiver, Harness.RepeatPulses)
        Threading.Thread.Sleep(800)
        Harness.Capture(Receiver, Harness.RepeatPulses)

        CollectionAssert.AreEqual(New String() {"new TestRemote Play 10EF807F", "repeat TestRemote Play 2"}, Events)
    End Sub

    <Test>
    Public Sub RepeatWithoutAKeyIsIgnored()
        Harness.Capture(Receiver, Harness.KeyPulses(&H10EF1234UI))
        Threading.Thread.Sleep(800)
        Harness.Capture(Receiver, Harness.RepeatPulses)

        CollectionAssert.AreEqual(New String() {"unknown 10EF1234"}, Events)
    End Sub

    <Test>
    Public Sub StopWhileABurstIsPolledEndsThePolling()
        ' As PinChanged does on the first edge: the poll thread then spins on the pin.
        Dim threadData As Object = Harness.Member(Receiver, "ThreadData")
        CType(threadData.GetType().GetField("AR").GetValue(threadData), Threading.AutoResetEvent).Set()
        Threading.Thread.Sleep(20)
        Receiver.Stop()

        ' Stopped by its abort: a poll thread that reads the closed port dies of the exception, which
        ' ends the program (the test runner goes on past it).
        Dim state As Threading.ThreadState = CType(Harness.Member(Receiver, "PollThread"), Threading.Thread).ThreadState
        Assert.IsTrue((state And (Threading.ThreadState.AbortRequested Or Threading.ThreadState.Aborted)) <> 0, state.ToString())
    End Sub

    <Test>
    Public Sub BadIniMakesStartThrow()
        File.WriteAllText("bad.ini", "[Broken]" & vbLf & "pre_data=XYZ" & vbLf & "Play=807F" & vbLf)
        Using broken As New clsLIRCServer("bad.ini", Nothing, "com4")
            StringAssert.StartsWith("Invalid ini file: ", Assert.Throws(Of Exception)(Sub() broken.Start()).Message)
        End Using
    End Sub
End Class
