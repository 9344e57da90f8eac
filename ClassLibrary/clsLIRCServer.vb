' Decodes infrared remote-control pulses seen on a serial port's carrier-detect line into key
' events looked up from an ini file. Start loads the codes, opens the port and starts a polling
' thread; ComPort_PinChanged wakes that thread on an edge, and doPolling then timestamps each
' change through getData, which stores low and high durations in Pulses. OneshotTimer_Tick ends
' each capture 80 ms after its first edge, classifies the pulses with getDigit, assembles a code
' with getKeyCode and raises NewKey, UnknownKey or RepeatKey. Pulses, Index, isValid and the
' repeat fields are shared by the polling thread, the timer callbacks and the port's event thread.
Imports System.IO.Ports
Imports System.Windows.Forms

''' <summary>
''' Events go through the parent control's BeginInvoke when it needs invoking; with no parent they
''' are raised on the timer callback's thread.
''' </summary>
Public Class clsLIRCServer
    Implements IDisposable
#Region " Private Data "
    Private WithEvents ComPort As New SerialPort
    Private mParent As Control = Nothing
    Private mFileName As String
    Private mPortName As String = Remote_Serial_Port
    Private mBaudRate As Integer = 115200

    '
    ' Miscellaneous
    '
    Private MAXPULSES As Integer = 100
    Private Pulses(MAXPULSES) As PulseInfo
    Private Index As Integer = 0

    Private OneshotTimer As System.Threading.Timer
    ''' <summary>
    ''' This is the length of a capture window: every edge within 80 ms of the first one belongs to
    ''' the same code.
    ''' </summary>
    Private Const MAXTIME As Integer = 80 ' ms
    Private LastKeyCode As DWORD

    Private mDataCount As Integer = 0
    ''' <summary>
    ''' RepeatTimer fires delay1 ms after a new key and then every delay2 ms, and each firing allows
    ''' one RepeatKey event.
    ''' </summary>
    Private Const delay1 As Integer = 500
    Private Const delay2 As Integer = 100
    Private RepeatFlag As Boolean = False
    Private RepeatCount As Integer = 0
    ''' <summary>
    ''' The callback-only constructor leaves the timer disarmed until OneshotTimer_Tick calls
    ''' Change.
    ''' </summary>
    Private RepeatTimer As New System.Threading.Timer(AddressOf RepeatTimerCallback)
    Private isValid As Boolean = False

    ''' <summary>
    ''' These thresholds are in microseconds, the unit getData stores; getDigit compares Lo against
    ''' the first one and Hi against the rest.
    ''' </summary>
    Private Const MaxLoForDigit As Long = 750
    Private Const MaxHiForZero As Long = 600
    Private Const MaxHiForOne As Long = 1800
    Private Const MaxHiForRepeat As Long = 3000
    Private Const MaxHiForHeader As Long = 5500

    Private HiWord As UInt16

    ''' <summary>
    ''' Codes maps a full 32-bit code, with pre_data in the high word, to a key name; Remotes maps
    ''' the high word alone to the ini section naming the remote.
    ''' </summary>
    Private Codes As New Dictionary(Of UInteger, String)
    Private Remotes As New Dictionary(Of UInt16, String)
#End Region

#Region " Constructors "
    ''' <summary>
    ''' The constructor only stores settings; the ini file is read and the port opened in Start.
    ''' </summary>
    Public Sub New(ByVal strFileName As String, ByVal Parent As Control, Optional ByVal ComPort As String = Remote_Serial_Port)


        mPortName = ComPort
        mParent = Parent
        mFileName = strFileName
    End Sub
#End Region

#Region " Properties "
    Public Property PortName() As String
        Get
            ' The getters report the port's current values, while the setters only take effect at
            ' the next Start, so a value that was set reads back unchanged until then.
            Return ComPort.PortName
        End Get
        Set(value As String)
            mPortName = value
        End Set
    End Property

    Public Property BaudRate() As Integer
        Get
            Return ComPort.BaudRate
        End Get
        Set(value As Integer)
            mBaudRate = value
        End Set
    End Property
#End Region

#Region " Methods "
    Public Sub Start()

        ' The codes are reloaded on each call, even when the port is already open and the method
        ' returns below.
        ReadCodes(mFileName)

        With ComPort
            If .IsOpen Then Exit Sub

            .PortName = mPortName
            .BaudRate = mBaudRate

            .DataBits = 8
            .Parity = Parity.None
            .StopBits = StopBits.One

            Try
                .Open()
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

            If .IsOpen Then
                .RtsEnable = True
                .DtrEnable = True

                ' The timer is created disarmed, and getData arms it at the first edge of each
                ' capture; it shares ThreadData with the polling thread.
                OneshotTimer = New Threading.Timer(AddressOf OneshotTimer_Tick, ThreadData, Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                PollThread = New Threading.Thread(AddressOf doPolling)
                ' A background thread does not keep the process alive, and AboveNormal priority
                ' favours it over normal-priority threads while it timestamps edges.
                PollThread.IsBackground = True
                PollThread.Priority = Threading.ThreadPriority.AboveNormal
                PollThread.Start(ThreadData)
            Else
                Throw New Exception("Cannot open Remote ComPort.")
            End If
        End With
    End Sub

    ''' <summary>
    ''' Aborts the polling thread first, which may be blocked on AR or spinning on CDHolding, and
    ''' waits for it to end, so that it never reads the closed port. Then closes the port and stops
    ''' the timers; Start and the next key start them again.
    ''' </summary>
    Public Sub [Stop]()
        If PollThread IsNot Nothing Then
            PollThread.Abort()
            PollThread.Join()
        End If

        If ComPort.IsOpen Then
            ComPort.RtsEnable = False
            ComPort.DtrEnable = False
            ComPort.Close()

            Application.DoEvents()
            System.Threading.Thread.Sleep(200)
        End If

        RepeatTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
        If OneshotTimer IsNot Nothing Then OneshotTimer.Dispose()
    End Sub
#End Region

#Region " events "

#Region " key event "
    Public Event NewKey(ByVal Remote As String, ByVal Key As String, ByVal code As String)

    Private Delegate Sub NewKeyCallBack(ByVal Remote As String, ByVal Key As String, ByVal code As String)

    ''' <summary>
    ''' The method re-enters itself on the parent's thread through BeginInvoke, which does not wait
    ''' for the handlers; with no parent, or when already on the parent's thread, the event is
    ''' raised here. The other two raisers work the same way.
    ''' </summary>
    Private Sub RaiseEventNewKey(ByVal Remote As String, ByVal Key As String, ByVal code As String)
        If mParent IsNot Nothing Then
            If mParent.InvokeRequired Then
                Dim d As New NewKeyCallBack(AddressOf RaiseEventNewKey)
                mParent.BeginInvoke(d, New Object() {Remote, Key, code})
                Exit Sub
            End If
        End If

        RaiseEvent NewKey(Remote, Key, code)
    End Sub
#End Region

#Region " unknown key "
    Public Event UnknownKey(ByVal code As String)

    Private Delegate Sub UKCallBack(ByVal code As String)

    Private Sub RaiseEventUnknownKey(ByVal code As String)
        If mParent IsNot Nothing Then
            If mParent.InvokeRequired Then
                Dim d As New UKCallBack(AddressOf RaiseEventUnknownKey)
                mParent.BeginInvoke(d, New Object() {code})
                Exit Sub
            End If
        End If

        RaiseEvent UnknownKey(code)
    End Sub
#End Region

#Region " repeat key "
    Public Event RepeatKey(ByVal Remote As String, ByVal key As String, ByVal Count As Integer, ByVal code As String)

    Private Delegate Sub RepeatKeyCallBack(ByVal Remote As String, ByVal Key As String, ByVal Count As Integer, ByVal code As String)

    Private Sub RaiseEventRepeatKey(ByVal Remote As String, ByVal key As String, ByVal Count As Integer, ByVal code As String)
        If mParent IsNot Nothing Then
            If mParent.InvokeRequired Then
                Dim d As New RepeatKeyCallBack(AddressOf RaiseEventRepeatKey)
                mParent.BeginInvoke(d, New Object() {Remote, key, Count, code})
                Exit Sub
            End If
        End If

        RaiseEvent RepeatKey(Remote, key, Count, code)
    End Sub
#End Region

#End Region

#Region " Local types "
    Private Structure DWORD
        Public HiWord As UInt16
        Public loWord As UInt16 ' this word is probably partial since a preceding pulse is usually missed
        Public Repeats As Integer

        Public Overrides Function ToString() As String
            ' Hex adds no leading zeros, so HiWord &H10 and loWord &H5 give "105".
            Return Hex(HiWord) & Hex(loWord)
        End Function

        Public Function Value() As UInt32
            ' For example, HiWord &H20DF and loWord &H10EF give &H20DF10EF, which is the form
            ' Codes is keyed by.
            Return loWord + (HiWord * CUInt(65536))
        End Function

        Public Sub clear()
            HiWord = 0
            loWord = 0
            Repeats = 0
        End Sub
    End Structure

    Public Enum Digits
        Zero = 0
        One = 1
        Header = 2
        Repeat = 3
        none = -1
    End Enum

    Private Structure PulseInfo
        Public Lo As Long
        Public Hi As Long
        Public Type As Digits

        Public Sub New(ByVal LoValue As Long, ByVal HiValue As Long)
            Lo = LoValue
            Hi = HiValue
        End Sub

        Public Overrides Function ToString() As String
            Return Lo.ToString & vbTab & Hi.ToString & vbTab & Type.ToString
        End Function
    End Structure

#End Region

#Region " Data collection "

#Region " threadData "
    ''' <summary>
    ''' This state is shared by the port event handler, the polling thread and the one-shot timer:
    ''' isBusy marks a capture in progress, AR wakes the polling thread, and TimerValue is the
    ''' counter sample taken just before each getData call.
    ''' </summary>
    Private Class clsThreadData
        Inherits Object

        Public cPort As SerialPort
        Public isBusy As Boolean = False
        Public AR As New System.Threading.AutoResetEvent(False)
        Public isFirstPulse As Boolean = True
        Public HiData As PerformanceTimer.Data
        Public LoData As PerformanceTimer.Data
        Public TimerValue As Long

        Public Sub New(ByVal Port As SerialPort)
            HiData.Initialize()
            LoData.Initialize()
            cPort = Port
        End Sub
    End Class
#End Region

#Region " variables "
    Private PollThread As System.Threading.Thread
    ''' <summary>
    ''' This is built during field initialization after ComPort exists; Initialize throws when no
    ''' high-resolution counter is available, which makes constructing this class fail.
    ''' </summary>
    Private ThreadData As New clsThreadData(ComPort)
#End Region

    ''' <summary>
    ''' The method is called on each observed level change, and bState keeps the previous level
    ''' between calls. The edge into CDHolding ends a low span, stored in Lo, and starts timing the
    ''' high span; the edge out of it stores Hi and moves Index to the next pulse. For example,
    ''' 5,600 counts at 10,000,000 per second is 0.00056 s, stored as 560 µs.
    ''' </summary>
    Private Sub getData(ByVal ThreadData As clsThreadData)
        Static bState As Boolean = True

        With ThreadData
            If .isFirstPulse Then
                OneshotTimer.Change(MAXTIME, Threading.Timeout.Infinite)
                .isFirstPulse = False
            End If

            Try
                If ComPort.CDHolding Then
                    'low pulse
                    If bState = False Then
                        PerformanceTimer.Start(.HiData, .TimerValue)

                        ' StartCount is 0 only until the timer is first started, so for the edge
                        ' whose span began unmeasured, only the state is recorded.
                        If .LoData.StartCount = 0 Then
                            bState = ComPort.CDHolding
                            Return
                        Else
                            Pulses(Index).Lo = CLng(PerformanceTimer.getElapsedTime(.LoData, .TimerValue) * 1000000) ' convert to us
                        End If
                    Else
                        ' has not changed
                        Return
                    End If
                Else
                    'high pulse
                    If bState Then
                        PerformanceTimer.Start(.LoData, .TimerValue)

                        If .HiData.StartCount = 0 Then
                            bState = ComPort.CDHolding
                            Return
                        Else
                            Pulses(Index).Hi = CLng(PerformanceTimer.getElapsedTime(.HiData, .TimerValue) * 1000000) ' convert to us
                            Index += 1
                        End If
                    Else
                        ' has not changed
                        Return
                    End If
                End If

                bState = ComPort.CDHolding
            Catch
                ' Any exception, such as Index running past Pulses, drops the capture: counting
                ' restarts and the code is marked invalid.
                Index = 0   ' possible index exception

                bState = ComPort.CDHolding
                isValid = False
            End Try
        End With
    End Sub
#End Region

#Region " Oneshot timer "
    Private Sub OneshotTimer_Tick(ByVal stateinfo As Object)
        ' This runs on a thread-pool thread 80 ms after the first edge; clearing isBusy ends
        ' doPolling's inner loops and lets ComPort_PinChanged signal the next capture.
        Dim ThreadData As clsThreadData = stateinfo
        ThreadData.isBusy = False

        mDataCount = Index
        Index = 0

        ' Only captures of 34 pulses, decoded as a key code, or of 2 pulses, decoded as a repeat,
        ' are classified.
        If (mDataCount = 34) Or (mDataCount = 2) Then
            For i As Integer = 0 To mDataCount - 1
                getDigit(Pulses(i))
            Next
        Else
            isValid = False
            ' Their Types are left from an earlier capture, and getKeyCode must not decode them.
            Array.Clear(Pulses, 0, Pulses.Length)
        End If

        ' getKeyCode also sets isValid and clears RepeatCount when it finds a Header pulse.
        Dim CurrentKeyCode As DWORD = getKeyCode(Pulses, mDataCount)

        If isValid Then
            If Codes.ContainsKey(CurrentKeyCode.Value) Then
                RepeatFlag = False
                ' Restarting RepeatTimer here means no RepeatKey is raised until 500 ms after the
                ' key.
                RepeatTimer.Change(delay1, delay2)
                RaiseEventNewKey(Remotes(CurrentKeyCode.HiWord), Codes(CurrentKeyCode.Value), CurrentKeyCode.ToString)
                LastKeyCode = CurrentKeyCode
            Else
                LastKeyCode.clear()
                RepeatFlag = False

                RaiseEventUnknownKey(CurrentKeyCode.ToString)
            End If

            isValid = False
        ElseIf ((CurrentKeyCode.Repeats > 0) And (mDataCount = 2)) Then
            If LastKeyCode.Value() = 0 Then
                Exit Sub
            ElseIf CurrentKeyCode.Repeats > 1 Then
                LastKeyCode.clear()
                Exit Sub
            End If

            ' RepeatCount grows on every repeat capture but is only reported when RepeatTimer has
            ' set the flag, so Count is the total since the key and can skip values between
            ' events.
            RepeatCount += CurrentKeyCode.Repeats

            If RepeatFlag Then
                RepeatFlag = False
                RaiseEventRepeatKey(Remotes(LastKeyCode.HiWord), Codes(LastKeyCode.Value), RepeatCount, CurrentKeyCode.ToString)
            End If
        Else
            ' Any other capture ends the sequence, so later repeat captures are ignored until a
            ' new known key arrives.
            RepeatCount = 0
            LastKeyCode.clear()
        End If
    End Sub
#End Region

#Region " Repeat Timer "
    Private Sub RepeatTimerCallback(ByVal repeat_timer As Object)
        RepeatFlag = True
    End Sub

#End Region

#Region " Serial port stuff "
    Private Sub ComPort_PinChanged(ByVal sender As Object, ByVal e As System.IO.Ports.SerialPinChangedEventArgs) Handles ComPort.PinChanged
        ' While a capture runs, AR is not set again, because the polling thread follows the edges
        ' itself.
        If ThreadData.isBusy Then
            Exit Sub   ' don't interrupt an active pulse gathering
        End If

        If e.EventType = SerialPinChange.CDChanged Then
            If Not ComPort.CDHolding Then  ' on rising edge of DCD
                ThreadData.AR.Set()
            End If
        End If
    End Sub
#End Region

#Region "Code processing routines"

#Region " getKey "
    ''' <summary>
    ''' The function walks the pulses from last to first: each One or Zero is a bit whose weight
    ''' grows from the last one, Header and Repeat pulses add no bit, and none is skipped. The first
    ''' 16 bits go to loWord and the rest go to HiWord. For example, types ending One, Zero, One
    ''' read back as 1 + 4 = 5.
    ''' </summary>
    Private Function getKeyCode(ByVal PW() As PulseInfo, ByVal PulseCount As Integer) As DWORD

        Dim j As Integer = 0
        Dim lo As UInt16 = 0
        Dim isFilled As Boolean = False

        Try
            For i As Integer = PulseCount - 1 To 0 Step -1
                Select Case PW(i).Type
                    Case Digits.One
                        lo += CUShort(2 ^ j)
                        j += 1
                    Case Digits.Zero
                        j += 1
                    Case Digits.Header
                        isValid = True
                        RepeatCount = 0
                    Case Digits.Repeat
                        getKeyCode.Repeats += 1
                End Select

                If Not isFilled Then
                    If j = &H10 Then
                        getKeyCode.loWord = lo

                        lo = 0
                        j = 0
                        isFilled = True
                    End If
                End If
            Next

            getKeyCode.HiWord = lo

        Catch
            Return getKeyCode
        End Try
    End Function
#End Region

#Region " getDigit "
    ''' <summary>
    ''' For example, Lo 560 with Hi 560 is Zero, Lo 560 with Hi 1690 is One, Lo 9000 with Hi 4500 is
    ''' Header, Lo 9000 with Hi 2250 is Repeat, and Lo 560 with Hi 2000 is none.
    ''' </summary>
    Private Sub getDigit(ByRef Pulse As PulseInfo)
        If Pulse.Lo < MaxLoForDigit Then
            If Pulse.Hi < MaxHiForZero Then
                Pulse.Type = Digits.Zero
            ElseIf Pulse.Hi < MaxHiForOne Then
                Pulse.Type = Digits.One
            Else
                Pulse.Type = Digits.none
            End If
        ElseIf Pulse.Hi > MaxHiForRepeat Then
            If Pulse.Hi < MaxHiForHeader Then
                Pulse.Type = Digits.Header
            Else
                Pulse.Type = Digits.none   ' must be >>> 65400 (possibly a power-up code)
            End If
        Else
            Pulse.Type = Digits.Repeat
        End If

    End Sub
#End Region

#Region " ini file functions "
    ''' <summary>
    ''' A section becomes a remote only if it has pre_data, and each of its other entries maps a key
    ''' name to a code made by appending the hex value to pre_data. For example, pre_data=20DF with
    ''' Play=10EF gives Codes(&amp;H20DF10EF) = Play and Remotes(&amp;H20DF) = the section name. A
    ''' repeated code or pre_data makes Dictionary.Add throw, which is reported as an invalid ini
    ''' file.
    ''' </summary>
    Private Sub ReadCodes(ByVal strFileName As String)
        Try
            Codes.Clear()
            Remotes.Clear()

            ' first we read the section names
            Dim strData As String = ""
            Dim Sections() As String = clsIniFile.getAllSectionNames(strFileName)
            For Each section As String In Sections
                ' now we want the pre_data value
                strData = clsIniFile.GetString(strFileName, section, "pre_data", "NA")
                If strData = "NA" Then
                    ' not found in this section
                    Continue For
                End If

                Remotes.Add(HexToInt16(strData), section)

                For Each kvp As KeyValuePair(Of String, String) In clsIniFile.getSection(strFileName, section)
                    If kvp.Key = "pre_data" Then Continue For
                    Codes.Add(HexToInt32(strData & kvp.Value), kvp.Key)
                Next
            Next
        Catch ex As Exception
            Throw New Exception(String.Format("Invalid ini file: {0}", ex.Message))
        End Try
    End Sub

    Private Function HexToInt16(ByVal hexVal As String) As UInt16
        ' The string is parsed as hex through the &H prefix, e.g. "20DF" gives 8415.
        Return CUShort("&H" & hexVal)
    End Function

    Private Function HexToInt32(ByVal hexVal As String) As UInt32
        Return CUInt("&H" & hexVal)
    End Function
#End Region
#End Region

#Region " IDisposable Support "
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                [Stop]()
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#Region " private sub doPolling "
    ''' <summary>
    ''' The method waits on AR for the first edge, then for the whole capture samples the level and
    ''' counter, calls getData, and spins until the level changes or the one-shot timer clears
    ''' isBusy. The loop never sleeps, so each change is timestamped on the next pass, and it ends
    ''' only when the thread is aborted.
    ''' </summary>
    Private Sub doPolling(ByVal oData As Object)
        Static bState_Shared As Boolean

        Dim pData As clsThreadData = oData
        With pData
            Do While (True)
                .AR.WaitOne()     ' wait for it...
                .isBusy = True
                .isFirstPulse = True

                Do
                    'Retrieve the current state of DCD
                    bState_Shared = .cPort.CDHolding
                    pData.TimerValue = PerformanceTimer.CurrentCounts

                    getData(pData)

                    Do While .isBusy     ' code processing can take a lot of time
                        If .cPort.CDHolding <> bState_Shared Then
                            Exit Do
                        End If
                    Loop
                Loop While .isBusy
            Loop
        End With
    End Sub
#End Region
#End Region

End Class
