''' <summary>
''' A form that takes key events from a remote-control receiver, logs each one to a list box and
''' forwards recognised keys through a TCP server. On load it starts the TCP listener on the
''' loopback address and then starts the receiver. A first press goes out with a repeat field of
''' "0", while a repeat sends its count in hex. Unknown codes are only logged. A menu item opens a
''' client window.
''' </summary>
Public Class Server

    Private WithEvents RemoteControl As New ClassLibrary.clsLIRCServer(ClassLibrary.Defines.RemoteIniFile, Me, ClassLibrary.Defines.Remote_Serial_Port)

    Private WithEvents TCPserver As New ClassLibrary.clsTCPserver

    Private Sub RemoteControl_NewKey(ByVal Remote As String, ByVal key As String, ByVal code As String) Handles RemoteControl.NewKey
        LogMessage(String.Format("New Key - Remote: {0} key: {1} code: {2} ", Remote, key, code))

        TCPserver.SendData(code, "0", key, Remote)
    End Sub

    Private Sub RemoteControl_RepeatKey(ByVal Remote As String, ByVal key As String, ByVal Repeats As Integer, ByVal code As String) Handles RemoteControl.RepeatKey
        ' The placeholders index the arguments, so repeats ({3}) is printed before code ({2}) even
        ' though it is passed last.
        LogMessage(String.Format("Repeat Key - Remote: {0} key: {1} repeats: {3} code: {2} ", Remote, key, code, Repeats))

        ' The count is sent as lowercase hex, so 26 repeats becomes "1a".
        TCPserver.SendData(code, Repeats.ToString("x"), key, Remote)
    End Sub

    Private Sub RemoteControl_UnknownKey(ByVal code As String) Handles RemoteControl.UnknownKey
        LogMessage(String.Format("Unknown Key - code: {0} ", code))

    End Sub

    Private Sub LogMessage(ByVal msg As String)
        Try
            With ListBox1
                .Items.Add(String.Format("{0} {1} - {2}", Date.Now.ToShortDateString, Date.Now.ToShortTimeString, msg))
                ' Selecting the last item scrolls the list to the newest entry.
                .SelectedIndex = .Items.Count - 1
            End With
        Catch 'ignore errors
        End Try
    End Sub

    Private Sub IRServer_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        TCPserver.StartListening("127.0.0.1", ClassLibrary.Defines.TCP_IRremote_Port)
        RemoteControl.Start()
    End Sub

    Private Sub StartClientToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles StartClientToolStripMenuItem.Click
        ' Each click opens a separate new client window.
        Dim client As New Client.LIRCclient
        client.Show()
    End Sub
End Class
