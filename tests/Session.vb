' Runs the program in the test's own process as a user runs it: its Main on an STA thread of its
' own, DataReceived raised by the stubs' DataReceivedPump, and the test as the meter on the far
' end of the pty that stubs/with-device links to /dev/ttyUSB0.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports stubs
Imports wattmeter
Imports Xunit

Public Class Session
    Implements IDisposable

    Public Const Port = "/dev/ttyUSB0"
    Public Const LogName = "C:\Users\seldavia\Documents\wattmeter\raw.txt"
    Public Shared ReadOnly IniName As String = AppDomain.CurrentDomain.BaseDirectory & "\wattmeter.ini"
    Shared ReadOnly MeterPort As String = Environment.GetEnvironmentVariable("METER_PORT")
    Shared ReadOnly heard As New BlockingCollection(Of String)
    Shared WithEvents link As MeterLink
    ReadOnly program As Thread
    ReadOnly shown As New ManualResetEventSlim()
    Public ReadOnly Form As Form_main

    Shared Sub New()
        Call New DataReceivedPump().Start()
        link = New MeterLink(MeterPort)
    End Sub

    ' Starts the program; the meter answers its probe when answer is set.
    Public Sub New(Optional answer As Boolean = True)
        Drain()
        Dim before = Application.OpenForms.OfType(Of Form_main)().ToArray()
        program = New Thread(Sub()
                                 Try
                                     GetType(Form_main).Assembly.EntryPoint.Invoke(Nothing, {New String() {}})
                                 Catch ex As TargetInvocationException When Form IsNot Nothing AndAlso Form.IsDisposed
                                     ' Under Mono, Application.Exit from the event thread (on a serial error) disposes
                                     ' the window from there, and its own thread can then fail: the program has ended.
                                 End Try
                             End Sub)
        program.SetApartmentState(ApartmentState.STA)
        program.IsBackground = True
        program.Start()
        If answer Then
            Expect("S")
            Send("s#")
        End If
        Dim found As Form_main = Nothing
        Until(Function()
                  found = Application.OpenForms.OfType(Of Form_main)().Except(before).FirstOrDefault()
                  Return found IsNot Nothing
              End Function)
        Form = found
        AddHandler Form.Shown, Sub() shown.Set()
        If answer Then
            WaitForShown()
            Assert.Equal(Port, Text("Button_connect"))
            ' The second "S" of the probe.
            Drain()
        End If
    End Sub

    ' Waits until Form_main_Load has ended and the window is shown, as a user sees it.
    Private Sub WaitForShown()
        Assert.True(shown.Wait(30000), "the window was not shown")
    End Sub

    Private Shared Sub Drain()
        Dim message As String = Nothing
        Do While heard.TryTake(message)
        Loop
    End Sub

    Public Function Text(control As String) As String
        Return Form.Controls(control).Text
    End Function

    Public Sub Click()
        Dim button = CType(Form.Controls("Button_connect"), Button)
        Form.BeginInvoke(New MethodInvoker(AddressOf button.PerformClick))
    End Sub

    ' Calls the program's handler for a power mode change from a thread of its own.
    Public Sub PowerModeChanged(mode As Microsoft.Win32.PowerModes)
        Dim handler = GetType(Form_main).GetMethod("SystemEvents_PowerModeChanged", BindingFlags.Instance Or BindingFlags.NonPublic)
        Call New Thread(Sub() handler.Invoke(Form, {Nothing, New Microsoft.Win32.PowerModeChangedEventArgs(mode)})).Start()
    End Sub

    ' The open "ERROR" box, or Nothing.
    Public Shared Function Box() As Form
        Return Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Text = "ERROR")
    End Function

    ' Waits for the "ERROR" box, checks that it says message and closes it as OK would.
    Public Sub CloseBox(message As String)
        Dim box As Form = Nothing
        Until(Function()
                  box = Session.Box()
                  Return box IsNot Nothing
              End Function)
        Dim texts = box.GetType().GetFields(BindingFlags.Instance Or BindingFlags.NonPublic).Select(Function(f) TryCast(f.GetValue(box), String))
        Assert.Contains(texts, Function(t) t IsNot Nothing AndAlso t.Contains(message))
        box.BeginInvoke(New MethodInvoker(AddressOf box.Close))
        Until(Function() Not Application.OpenForms.Cast(Of Form)().Contains(box))
    End Sub

    ' Waits for the program to close its window by itself.
    Public Sub WaitForClosed()
        Until(Function() Form.IsDisposed)
    End Sub

    ' Closes the window as a user would, answering "W#" as the meter does unless answer is False;
    ' tells whether the program told the meter to sleep.
    Public Function Close(Optional answer As Boolean = True) As Boolean
        Dim told = False
        Dim message As String = Nothing
        WaitForShown()
        For i = 0 To 199
            ' Again now and then, in case the first came while a message box was closing.
            If i Mod 50 = 0 AndAlso Not Form.IsDisposed Then Form.BeginInvoke(New MethodInvoker(AddressOf Form.Close))
            If program.Join(100) Then Return told
            If heard.TryTake(message) AndAlso message = "W" AndAlso Not told Then
                told = True
                If answer Then Send("w#")
            End If
        Next
        Throw New TimeoutException("the program did not close")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Form.IsDisposed Then Close()
    End Sub

    Public Shared Sub Send(message As String)
        link.Send(message)
    End Sub

    ' The next message that the meter hears starting with start, passing over others.
    Public Shared Function Expect(start As String) As String
        Dim message As String = Nothing
        Do
            Assert.True(heard.TryTake(message, 30000), "the meter heard no " & start)
        Loop Until message.StartsWith(start)
        Return message
    End Function

    Private Shared Sub link_Heard(message As String) Handles link.Heard
        heard.Add(message)
    End Sub

    ' Ends the link as a lost port does; stubs/with-device links it again.
    Public Shared Sub CutLink()
        Dim pidFile = Environment.GetEnvironmentVariable("WMON_LINK_PID")
        Dim pid = File.ReadAllText(pidFile).Trim()
        Process.Start("kill", pid).WaitForExit()
        Until(Function() File.Exists(pidFile) AndAlso File.ReadAllText(pidFile).Trim() <> pid AndAlso File.Exists(MeterPort))
        link = New MeterLink(MeterPort)
    End Sub

    ' Sets the log and wattmeter.ini that the program finds (none where Nothing).
    Public Shared Sub Reset(Optional ini As String = Nothing, Optional log As String = Nothing)
        File.Delete(LogName)
        File.Delete(IniName)
        If ini IsNot Nothing Then File.WriteAllText(IniName, ini)
        If log IsNot Nothing Then File.WriteAllText(LogName, log)
    End Sub

    Public Shared Function Log() As String()
        Using reader As New StreamReader(New FileStream(LogName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Return reader.ReadToEnd().Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        End Using
    End Function

    Public Shared Function Ini() As String()
        Return File.ReadAllLines(IniName)
    End Function

    Public Shared Sub Until(check As Func(Of Boolean), Optional seconds As Integer = 30)
        Dim deadline = DateTime.Now.AddSeconds(seconds)
        Do Until DateTime.Now > deadline
            Try
                If check() Then Return
            Catch ex As InvalidOperationException
                ' The forms changed while they were listed.
            End Try
            Thread.Sleep(50)
        Loop
        Assert.Fail("timed out")
    End Sub
End Class
