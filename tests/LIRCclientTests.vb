Imports System.Threading
Imports ClassLibrary
Imports NUnit.Framework

''' <summary>
''' A clsLIRCclient connected to the Server's listener on 127.0.0.1:8765, fed by the Server's own
''' clsTCPserver as its handlers feed it.
''' </summary>
<TestFixture>
Public Class LIRCclientTests

    Private WithEvents Client As clsLIRCclient
    Private Sender As clsTCPserver
    ''' <summary>
    ''' The client's events arrive off the test thread, so every access to Events goes through
    ''' SyncLock.
    ''' </summary>
    Private Events As New List(Of String)

    <SetUp>
    Public Sub Connect()
        ' The Server window is started once per run; its private TCPserver is fetched by
        ' reflection so that packets go out exactly as the window's handlers send them.
        Sender = Harness.Member(Harness.Server(), "TCPserver")
        Client = New clsLIRCclient(Nothing)
        ' The pause gives the listener time to accept the new connection before anything is sent.
        ' Clearing afterwards drops events left over from the previous test.
        Thread.Sleep(300)
        Events.Clear()
    End Sub

    <TearDown>
    Public Sub Disconnect()
        Client.Dispose()
    End Sub

    ''' <summary>
    ''' Set, the next NewKey holds the client's reading for a while, so the packets sent meanwhile
    ''' arrive together.
    ''' </summary>
    Private HoldReading As Boolean

    Private Sub Client_NewKey(ByVal sender As clsLIRCclient, ByVal key As String, ByVal Remote As String) Handles Client.NewKey
        SyncLock Events
            Events.Add(String.Format("new {0} {1}", key, Remote))
        End SyncLock
        ' The flag is cleared before sleeping so that only the first NewKey holds up the reading.
        If HoldReading Then
            HoldReading = False
            Thread.Sleep(300)
        End If
    End Sub

    Private Sub Client_RepeatKey(ByVal sender As clsLIRCclient, ByVal key As String, ByVal Remote As String, ByVal count As Integer) Handles Client.RepeatKey
        SyncLock Events
            Events.Add(String.Format("repeat {0} {1} {2}", key, Remote, count))
        End SyncLock
    End Sub

    Private Sub Client_Disconnect(ByVal sender As clsLIRCclient) Handles Client.Disconnect
        SyncLock Events
            Events.Add("disconnect")
        End SyncLock
    End Sub

    Private Function Received(ByVal count As Integer) As String()
        ' If the count is never reached, WaitFor gives up after 5 seconds, and the assertion then
        ' reports whatever did arrive.
        Harness.WaitFor(Function() Events.Count >= count)
        ' The extra wait lets any unexpected further event arrive, so the assertion also catches
        ' extras.
        Thread.Sleep(200)
        SyncLock Events
            Return Events.ToArray()
        End SyncLock
    End Function

    <Test>
    Public Sub KeyPacketRaisesNewKey()
        Sender.SendData("10EF807F", "0", "Play", "TestRemote")

        CollectionAssert.AreEqual(New String() {"new Play TestRemote"}, Received(1))
    End Sub

    <Test>
    Public Sub RepeatPacketsWaitForTheThrottleAndCountInHex()
        Sender.SendData("10EF807F", "0", "Play", "TestRemote")
        Received(1)
        ' A repeat sent straight after the key falls inside the throttle delay and raises nothing.
        Sender.SendData("00", "1", "Play", "TestRemote")
        Thread.Sleep(800)
        ' The count travels in hex: "a" is raised as RepeatKey with count 10.
        Sender.SendData("00", "a", "Play", "TestRemote")

        CollectionAssert.AreEqual(New String() {"new Play TestRemote", "repeat Play TestRemote 10"}, Received(2))
    End Sub

    <Test>
    Public Sub PacketsReadTogetherEachRaiseTheirKey()
        ' The first packet is read and then held for 300 ms, so the next two arrive in one read
        ' and each must still raise its own event.
        HoldReading = True
        Sender.SendData("10EF807F", "0", "Play", "TestRemote")
        Thread.Sleep(100)
        Sender.SendData("20DF10EF", "0", "Power", "OtherRemote")
        Sender.SendData("10EF807F", "0", "Play", "TestRemote")

        CollectionAssert.AreEqual(New String() {"new Play TestRemote", "new Power OtherRemote", "new Play TestRemote"}, Received(3))
    End Sub

    <Test>
    Public Sub DisabledClientDropsPacketsAndReadsOn()
        ' A packet received while disabled is dropped, not queued; after re-enabling, only the
        ' later packet is raised.
        Client.Enabled = False
        Sender.SendData("10EF807F", "0", "Play", "TestRemote")
        Thread.Sleep(300)
        Client.Enabled = True
        Sender.SendData("20DF10EF", "0", "Power", "OtherRemote")

        CollectionAssert.AreEqual(New String() {"new Power OtherRemote"}, Received(1))
    End Sub

    <Test>
    Public Sub ClosedConnectionRaisesDisconnect()
        ' Disposing closes the connection, and that is reported through the Disconnect event.
        Client.Dispose()

        CollectionAssert.AreEqual(New String() {"disconnect"}, Received(1))
    End Sub
End Class
