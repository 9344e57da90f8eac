Imports System.Net.Sockets
Imports System.Text
Imports System.Windows.Forms
Imports NUnit.Framework

''' <summary>
''' The Server window as the program runs it: its Load started the listener and the receiver on com4.
''' </summary>
<TestFixture>
Public Class ServerTests

    ''' <summary>
    ''' One Read returns whatever has arrived, so several packets already waiting come back as one
    ''' string. After 5 seconds with no data, the read times out.
    ''' </summary>
    Private Shared Function Read(ByVal connection As TcpClient) As String
        Dim buffer(1023) As Byte
        connection.GetStream().ReadTimeout = 5000
        Return Encoding.ASCII.GetString(buffer, 0, connection.GetStream().Read(buffer, 0, buffer.Length))
    End Function

    ''' <summary>
    ''' The ListBox belongs to the window's own UI thread, so it is read through Invoke; an empty
    ''' list gives "".
    ''' </summary>
    Private Shared Function LastLine(ByVal window As Form) As String
        Return window.Invoke(New Func(Of Object)(Function()
                                                      Dim list As ListBox = window.Controls("ListBox1")
                                                      Return If(list.Items.Count = 0, "", list.Items(list.Items.Count - 1))
                                                  End Function))
    End Function

    <Test>
    Public Sub CapturedKeyIsLoggedAndServedToClients()
        Dim server As Global.Server.Server = Harness.Server()
        Using connection As New TcpClient("127.0.0.1", 8765)
            ' The click must run on the window's thread. It opens the LIRCclient window, whose
            ' client connects as a second listener connection.
            server.Invoke(New MethodInvoker(Sub() server.MainMenuStrip.Items("StartClientToolStripMenuItem").PerformClick()))
            Dim clientWindow As Form = server.Invoke(New Func(Of Object)(Function() Application.OpenForms("LIRCclient")))
            ' The pause gives the new client time to connect before the capture is sent.
            Threading.Thread.Sleep(300)

            ' The Server's receiver gets the 34 pulses of code 10EF807F, as if the IR receiver had
            ' captured them.
            Harness.Capture(Harness.Member(server, "RemoteControl"), Harness.KeyPulses(&H10EF807FUI))

            ' Each packet is the code, the repeat count, the key and the remote, ended by a line
            ' feed.
            Assert.AreEqual("10EF807F 0 Play TestRemote" & vbLf, Read(connection))
            ' The Server's log line includes the code, while the client window's line below does
            ' not.
            StringAssert.EndsWith("New Key - Remote: TestRemote key: Play code: 10EF807F ", LastLine(server))
            Assert.IsTrue(Harness.WaitFor(Function() LastLine(clientWindow).EndsWith("New Key - Remote: TestRemote key: Play ")))
        End Using
    End Sub

    <Test>
    Public Sub ClientsAfterADroppedOneGoOnReceiving()
        Dim server As Global.Server.Server = Harness.Server()
        Dim dropped As New TcpClient("127.0.0.1", 8765)
        Using connection As New TcpClient("127.0.0.1", 8765)
            ' The pause lets both connections be accepted before one of them is closed.
            Threading.Thread.Sleep(300)
            dropped.Close()
            Dim receiver As ClassLibrary.clsLIRCServer = Harness.Member(server, "RemoteControl")
            Dim clients As List(Of TcpClient) = Harness.Member(Harness.Member(server, "TCPserver"), "Clients")
            For i As Integer = 1 To 3
                Harness.Capture(receiver, Harness.KeyPulses(&H10EF807FUI))
                ' Every one of the three keys must still reach the surviving connection after the
                ' write to the closed one.
                Assert.AreEqual("10EF807F 0 Play TestRemote" & vbLf, Read(connection), "key " & i)
                ' The client whose write failed has left the list.
                Assert.IsTrue(Harness.WaitFor(Function() clients.ToArray().All(Function(c) c.Connected)), "key " & i)
            Next
        End Using
    End Sub

    <Test>
    Public Sub HeldKeyReachesClientsWithItsCountInHex()
        Dim server As Global.Server.Server = Harness.Server()
        Using connection As New TcpClient("127.0.0.1", 8765)
            Threading.Thread.Sleep(300)
            Dim receiver As ClassLibrary.clsLIRCServer = Harness.Member(server, "RemoteControl")
            Harness.Capture(receiver, Harness.KeyPulses(&H10EF807FUI))
            Assert.AreEqual("10EF807F 0 Play TestRemote" & vbLf, Read(connection))
            ' The nine repeats fall inside the delay after the key, so nothing is sent for them.
            ' The first packet read after the key is therefore the tenth repeat.
            For i As Integer = 1 To 9
                Harness.Capture(receiver, Harness.RepeatPulses)
            Next
            Threading.Thread.Sleep(800)
            Harness.Capture(receiver, Harness.RepeatPulses)

            ' The count of 10 is sent as hex "a" but logged in decimal below.
            Assert.AreEqual("00 a Play TestRemote" & vbLf, Read(connection))
            StringAssert.EndsWith("Repeat Key - Remote: TestRemote key: Play repeats: 10 code: 00 ", LastLine(server))
        End Using
    End Sub
End Class
