' Connects over TCP to a local server on TCP_IRremote_Port, reads its text packets asynchronously
' and turns them into NewKey, RepeatKey and Disconnect events. The constructor starts the first
' BeginRead, and ReceiveData starts the next one after each successful read until ShutDown clears
' the client. A timer set on each new key press raises RepeatFlag, which ReceiveData checks and
' clears, so repeat packets are thinned to events no faster than the timer's period. With a parent
' control, events are marshalled to its thread through Invoke: Disconnect whenever a parent is
' set, key events only while MarshalEvents is True.
Imports System.Threading
Imports System.Net.Sockets
Imports System.Text
Imports System.Windows.Forms
Public Class clsLIRCclient : Implements IDisposable
    Private client As TcpClient
    Private Const PACKET_SIZE As Integer = 1024
    ''' <summary>
    ''' An array bound of PACKET_SIZE gives PACKET_SIZE + 1 bytes; each read fills at most the first
    ''' PACKET_SIZE.
    ''' </summary>
    Private myReadBuffer(PACKET_SIZE) As Byte

    Private m_Parent As Control
    Private mMarshall As Boolean = True
    Private mEnabled As Boolean = True

    ''' <summary>
    ''' delay1 is the wait in milliseconds after a new key press before the first repeat may be
    ''' raised; delay2 is the interval between allowed repeats after that.
    ''' </summary>
    Const delay1 As Integer = 500
    Const delay2 As Integer = 100
    Private RepeatFlag As Boolean = False
    ''' <summary>
    ''' Created without a due time, this timer does not fire until ReceiveData calls Change on a new
    ''' key press.
    ''' </summary>
    Private RepeatTimer As New System.Threading.Timer(New TimerCallback(AddressOf TimerCallback))


    Public Sub New(ByVal Parent As Control)
        m_Parent = Parent 'Parent is used to raise the events on the UI thread and avoid invoke issues
        Try
            ' If the connection fails the message is shown and client stays Nothing, so no read is
            ' started and no events fire.
            client = New TcpClient("localhost", TCP_IRremote_Port)
            client.GetStream.BeginRead(myReadBuffer, 0, PACKET_SIZE, AddressOf ReceiveData, Nothing)
        Catch ex As System.Net.Sockets.SocketException
            MsgBox(ex.Message)
        End Try


    End Sub

    Public Property MarshalEvents() As Boolean
        Get
            Return mMarshall
        End Get
        Set(ByVal value As Boolean)
            mMarshall = value
        End Set
    End Property

    Private disposedValue As Boolean = False        ' To detect redundant calls


    Public Property Enabled() As Boolean
        Get
            Return mEnabled
        End Get
        Set(ByVal value As Boolean)
            mEnabled = value
        End Set
    End Property

    Private Sub ReceiveData(ByVal ar As IAsyncResult)

        Dim input As String = ""
        Dim bytesRead As Integer
        ' A failed EndRead or a zero-byte read means the connection is gone; the read is not
        ' restarted in either case, so Disconnect is raised and reception stops.
        Try
            SyncLock client.GetStream
                bytesRead = client.GetStream.EndRead(ar)
            End SyncLock
        Catch
            RaiseEventDisConnect()
            Return
        End Try

        If bytesRead = 0 Then
            RaiseEventDisConnect()
            Return
        End If

        Try
            input &= Encoding.ASCII.GetString(myReadBuffer, 0, bytesRead)
            If mEnabled Then
                Dim separator() As Char = {" "c}
                ' Each packet ends with a line feed, and one read can hold several packets.
                For Each packet As String In input.Split(New Char() {vbLf}, StringSplitOptions.RemoveEmptyEntries)
                    Dim myKey As String() = packet.Split(separator)
                    ' Fields are split on single spaces: field 1 is the repeat count in
                    ' hexadecimal, field 2 the key name and field 3 the remote name; a packet with
                    ' fewer than four fields throws, and the empty Catch drops the rest of this
                    ' read.
                    Dim repeats As Integer = Convert.ToInt16(myKey(1), 16)
                    Dim myKeyname As String = myKey(2)
                    Dim myRemotename As String = myKey(3)

                    SyncLock RepeatTimer
                        ' Example: a press arrives with count 0, raising NewKey and restarting the
                        ' timer; repeats every 110 ms at 110, 220, 330 and 440 ms are dropped, the
                        ' flag is set at 500 ms, so the one at 550 ms raises RepeatKey with its
                        ' own count of 5, and after that at most one passes per 100 ms tick.
                        If repeats = 0 Then
                            RepeatFlag = False
                            RepeatTimer.Change(delay1, delay2)
                            RaiseEventNewKey(myKeyname, myRemotename)
                        Else
                            If RepeatFlag Then
                                RepeatFlag = False
                                RaiseEventRepeatKey(myKeyname, myRemotename, repeats)
                            End If
                        End If
                    End SyncLock
                Next

            End If

        Catch


        Finally
            ' Restarts the read even after a parse error, unless ShutDown has set client to
            ' Nothing.
            If Not client Is Nothing Then
                client.GetStream.BeginRead(myReadBuffer, 0, PACKET_SIZE, AddressOf ReceiveData, Nothing)
            End If

        End Try

    End Sub
    Private Sub TimerCallback(ByVal stateinfo As Object)
        ' Runs on a thread-pool thread; the flag only permits the next repeat packet to raise
        ' RepeatKey.
        RepeatFlag = True
    End Sub

#Region "Events"


#Region "new key"
    Public Event NewKey(ByVal sender As clsLIRCclient, ByVal key As String, ByVal Remote As String)

    Private Sub RaiseEventNewKey(ByVal KeyName As String, ByVal Remote As String)
        If mMarshall Then
            If m_Parent IsNot Nothing Then
                ' On a background thread, Invoke runs this same method on the parent's thread,
                ' where InvokeRequired is False and the event is raised; Invoke waits until the
                ' handlers finish.
                If m_Parent.InvokeRequired Then
                    Dim d As New NewKeyCallBack(AddressOf RaiseEventNewKey)
                    m_Parent.Invoke(d, New Object() {KeyName, Remote})
                    Exit Sub
                End If
            End If
        End If

        RaiseEvent NewKey(Me, KeyName, Remote)

    End Sub
#End Region

#Region "Repeat Key"
    Public Event RepeatKey(ByVal sender As clsLIRCclient, ByVal key As String, ByVal Remote As String, ByVal count As Integer)
    Private Sub RaiseEventRepeatKey(ByVal KeyName As String, ByVal Remote As String, ByVal count As Integer)
        If mMarshall Then
            If m_Parent IsNot Nothing Then
                If m_Parent.InvokeRequired Then
                    Dim d As New RepeatKeyCallBack(AddressOf RaiseEventRepeatKey)
                    m_Parent.Invoke(d, New Object() {KeyName, Remote, count})
                    Exit Sub
                End If
            End If
        End If

        RaiseEvent RepeatKey(Me, KeyName, Remote, count)
    End Sub

#End Region
#Region "Disconnect"
    Public Event Disconnect(ByVal sender As clsLIRCclient)
    Private Sub RaiseEventDisConnect()
        Try
            ' This marshals regardless of MarshalEvents, and any exception from Invoke or a
            ' handler is swallowed.
            If (m_Parent IsNot Nothing) Then
                If m_Parent.InvokeRequired Then
                    Dim d As New DisConnectCallBack(AddressOf RaiseEventDisConnect)
                    m_Parent.Invoke(d)
                    Exit Sub
                End If
            End If

            RaiseEvent Disconnect(Me)
        Catch ex As Exception
        End Try
    End Sub
#End Region
#End Region

    Private Sub ShutDown()
        ' Resume Next lets each close step run even when an earlier one fails, such as when client
        ' is Nothing after a failed connection.
        On Error Resume Next

        client.Client.Shutdown(SocketShutdown.Both)
        client.GetStream.Close()
        client.Close()
        ' Clearing client stops ReceiveData's Finally block from starting another read.
        client = Nothing


    End Sub

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Once disposedValue is set, later Dispose calls skip the shutdown and timer disposal.
        If Not Me.disposedValue Then
            If disposing Then
                ShutDown()
                RepeatTimer.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)

    End Sub
#End Region

    Private Delegate Sub NewKeyCallBack(ByVal KeyName As String, ByVal Remote As String)
    Private Delegate Sub RepeatKeyCallBack(ByVal KeyName As String, ByVal Remote As String, ByVal count As Integer)
    Private Delegate Sub DisConnectCallBack()
End Class
