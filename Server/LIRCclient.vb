Namespace Client
    ''' <summary>
    ''' Receives the Server's keys on localhost:8765 and logs them.
    ''' </summary>
    Public Class LIRCclient

        ''' <summary>
        ''' Built together with the form, which passes itself in. WithEvents lets the Handles
        ''' clauses below receive the client's NewKey, RepeatKey and Disconnect events.
        ''' </summary>
        Private WithEvents RemoteClient As New ClassLibrary.clsLIRCclient(Me)

        Private Sub RemoteClient_NewKey(ByVal sender As ClassLibrary.clsLIRCclient, ByVal key As String, ByVal Remote As String) Handles RemoteClient.NewKey
            ' The trailing space is part of the logged text. ServerTests matches this line with
            ' EndsWith("... key: Play "), so it has to stay.
            LogMessage(String.Format("New Key - Remote: {0} key: {1} ", Remote, key))
        End Sub

        Private Sub RemoteClient_RepeatKey(ByVal sender As ClassLibrary.clsLIRCclient, ByVal key As String, ByVal Remote As String, ByVal count As Integer) Handles RemoteClient.RepeatKey
            LogMessage(String.Format("Repeat Key - Remote: {0} key: {1} repeats: {2} ", Remote, key, count))
        End Sub

        Private Sub RemoteClient_Disconnect(ByVal sender As ClassLibrary.clsLIRCclient) Handles RemoteClient.Disconnect
            LogMessage("Disconnected")
        End Sub

        Private Sub LogMessage(ByVal msg As String)
            ' Each entry is stamped with the local time at which it was logged.
            ListBox1.Items.Add(String.Format("{0} - {1}", Date.Now.ToLongTimeString, msg))
            ' Selecting the last item keeps the newest entry in view as the list grows.
            ListBox1.SelectedIndex = ListBox1.Items.Count - 1
        End Sub

        Private Sub LIRCclient_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
            ' The connection is released when the window closes rather than left to the finalizer.
            RemoteClient.Dispose()
        End Sub
    End Class
End Namespace
