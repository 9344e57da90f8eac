Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' Accepts any number of TCP clients and broadcasts text to them. Nothing is read from clients.
''' </summary>
Public Class clsTCPserver

    Private Listener As TcpListener = Nothing
    Private Clients As New List(Of Sockets.TcpClient)

    Public Sub StartListening(ByVal server As String, ByVal port As Integer)
        ' IPAddress.Parse needs a literal address; a host name throws.
        Listener = New TcpListener(IPAddress.Parse(server), port)
        Listener.Start()

        ' Each accept callback re-arms the next accept.
        Listener.BeginAcceptTcpClient(AddressOf DoAcceptTcpClientCallback, Listener)
    End Sub

    Private Sub DoAcceptTcpClientCallback(ByVal ar As IAsyncResult)
        ' Get the listener that handles the client request.
        Dim acceptListener As TcpListener = CType(ar.AsyncState, TcpListener)

        ' End the operation and keep the connected client.
        Dim client As TcpClient = acceptListener.EndAcceptTcpClient(ar)
        SyncLock Clients
            Clients.Add(client)
        End SyncLock

        ' Restart BeginAcceptTcpClient to handle connections 
        ' from others clients.
        acceptListener.BeginAcceptTcpClient(New AsyncCallback(AddressOf DoAcceptTcpClientCallback), acceptListener)
    End Sub

    ''' <summary>
    ''' SendData("KEY", "Play") sends "KEY Play" and a line feed, which ends each packet for the
    ''' clients, and non-ASCII characters become "?". At least one argument is required.
    ''' </summary>
    Public Sub SendData(ByVal ParamArray strData() As String)
        Dim strOut As String = strData(0)

        For i As Integer = 1 To UBound(strData)
            strOut += " " & strData(i)
        Next

        ' Translate the passed message into ASCII and store it as a Byte array.
        Dim byteData As Byte() = Encoding.ASCII.GetBytes(strOut & vbLf)

        Dim tc As TcpClient
        Dim targets As TcpClient()
        SyncLock Clients
            targets = Clients.ToArray()
        End SyncLock
        On Error GoTo lblerror
        For Each tc In targets
            Dim stream As NetworkStream = tc.GetStream()
            stream.BeginWrite(byteData, 0, byteData.Length, AddressOf SendCallback, tc)
        Next

        Exit Sub
lblerror:
        ' A client whose stream cannot be obtained or written is dropped.
        SyncLock Clients
            Clients.Remove(tc)
        End SyncLock
        Resume Next
    End Sub

    Private Sub SendCallback(ByVal ar As IAsyncResult)
        Dim client As TcpClient = CType(ar.AsyncState, TcpClient)
        ' Write errors surface here on the callback thread, not in SendData: that client is dropped.
        Try
            Dim stream As NetworkStream = client.GetStream()
            stream.EndWrite(ar)
        Catch
            SyncLock Clients
                Clients.Remove(client)
            End SyncLock
        End Try

    End Sub

End Class
