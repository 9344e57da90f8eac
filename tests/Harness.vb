Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports NUnit.Framework

''' <summary>
''' Runs the tests in a folder of their own, laid out as the Server expects: ..\..\..\ClassLibrary\remotes.ini
''' holds the test key table and com4 is a pseudo-terminal (the stand-in for the IR receiver).
''' </summary>
<SetUpFixture>
Public Class Harness

    Public Const TestIni As String = "[TestRemote]" & vbLf & "pre_data=10EF" & vbLf & "Play=807F" & vbLf & _
        "[OtherRemote]" & vbLf & "pre_data=20DF" & vbLf & "Power=10EF" & vbLf

    Private Shared ServerForm As Global.Server.Server

    <OneTimeSetUp>
    Public Sub Prepare()
        Dim root As String = Path.Combine(Path.GetTempPath(), "lirc-tests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(root, "ClassLibrary"))
        File.WriteAllText(Path.Combine(root, "ClassLibrary", "remotes.ini"), TestIni)
        Dim work As String = Path.Combine(root, "bin", "Debug", "net48")
        Directory.CreateDirectory(work)
        Process.Start("ln", "-s /dev/ptmx " & Path.Combine(work, "com4")).WaitForExit()
        Environment.CurrentDirectory = work
    End Sub

    ''' <summary>
    ''' The Server window, started once on a thread of its own as the program runs it; its Load starts
    ''' the one listener on 127.0.0.1:8765 that the whole run shares.
    ''' </summary>
    Public Shared Function Server() As Global.Server.Server
        If ServerForm Is Nothing Then
            Dim loaded As New ManualResetEvent(False)
            Dim ui As New Thread(Sub()
                                     Dim form As New Global.Server.Server
                                     AddHandler form.Shown, Sub() loaded.Set()
                                     ServerForm = form
                                     System.Windows.Forms.Application.Run(form)
                                 End Sub)
            ui.IsBackground = True
            ui.SetApartmentState(ApartmentState.STA)
            ui.Start()
            Assert.IsTrue(loaded.WaitOne(20000), "the Server window did not show")
        End If
        Return ServerForm
    End Function

    Public Shared Function Member(ByVal target As Object, ByVal name As String) As Object
        Dim flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
        Dim field As FieldInfo = target.GetType().GetField(name, flags)
        If field IsNot Nothing Then Return field.GetValue(target)
        Return target.GetType().GetProperty(name, flags).GetValue(target, Nothing)
    End Function

    ''' <summary>
    ''' Puts one capture's Lo/Hi widths (microseconds, in pairs) into Pulses and Index and calls
    ''' OneshotTimer_Tick with ThreadData, as the one-shot timer does at the end of a capture.
    ''' </summary>
    Public Shared Sub Capture(ByVal receiver As ClassLibrary.clsLIRCServer, ByVal widths As Long())
        Dim pulses As Array = Member(receiver, "Pulses")
        For i As Integer = 0 To widths.Length \ 2 - 1
            ' As getData does, only Lo and Hi are written: Type keeps what the last capture left. A
            ' ValueType, not an Object, so that Visual Basic does not copy the boxed structure.
            Dim pulse As ValueType = pulses.GetValue(i)
            pulse.GetType().GetField("Lo").SetValue(pulse, widths(2 * i))
            pulse.GetType().GetField("Hi").SetValue(pulse, widths(2 * i + 1))
            pulses.SetValue(pulse, i)
        Next
        GetType(ClassLibrary.clsLIRCServer).GetField("Index", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(receiver, widths.Length \ 2)
        GetType(ClassLibrary.clsLIRCServer).GetMethod("OneshotTimer_Tick", BindingFlags.NonPublic Or BindingFlags.Instance) _
            .Invoke(receiver, New Object() {Member(receiver, "ThreadData")})
    End Sub

    ''' <summary>
    ''' A key's 34 pulses: the header, 32 data bits sent high bit first, and the end pulse.
    ''' </summary>
    Public Shared Function KeyPulses(ByVal code As UInteger) As Long()
        Dim widths As New List(Of Long)(New Long() {9000, 4500})
        For bit As Integer = 31 To 0 Step -1
            widths.Add(560)
            widths.Add(If(((code >> bit) And 1UI) = 1UI, 1690, 560))
        Next
        widths.AddRange(New Long() {560, 40000})
        Return widths.ToArray()
    End Function

    ''' <summary>
    ''' The 2 pulses of a held key's repeat capture.
    ''' </summary>
    Public Shared ReadOnly RepeatPulses As Long() = {9000, 2250, 560, 40000}

    Public Shared Function WaitFor(ByVal condition As Func(Of Boolean)) As Boolean
        Dim until As Date = Date.Now.AddSeconds(5)
        Do Until condition()
            If Date.Now > until Then Return False
            Thread.Sleep(20)
        Loop
        Return True
    End Function
End Class
