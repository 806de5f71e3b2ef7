' Stand-in for the event thread of a Windows serial port, which Mono's SerialPort lacks: raises
' DataReceived on each open SerialPort of the open forms whenever bytes wait, or once when the
' port is lost, from a thread of its own and one call at a time.
Imports System.IO
Imports System.IO.Ports
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms

Public Class DataReceivedPump
    Inherits MarshalByRefObject

    Const Members As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic
    Shared ReadOnly OnDataReceived As MethodInfo = GetType(SerialPort).GetMethod("OnDataReceived", Members, Nothing, {GetType(SerialDataReceivedEventArgs)}, Nothing)
    ReadOnly lost As New HashSet(Of SerialPort)

    Public Sub Start()
        Dim pump As New Thread(AddressOf Run)
        pump.IsBackground = True
        pump.Start()
    End Sub

    ' Closes the open forms as a user would, which ends the program.
    Public Sub CloseForms()
        For Each form In Application.OpenForms.Cast(Of Form)().ToArray()
            form.Invoke(New MethodInvoker(AddressOf form.Close))
        Next
    End Sub

    Private Sub Run()
        Do
            Dim forms As Form()
            Try
                forms = Application.OpenForms.Cast(Of Form)().ToArray()
            Catch ex As InvalidOperationException
                ' The forms changed while they were listed.
                forms = {}
            End Try
            For Each form In forms
                For Each field In form.GetType().GetFields(Members)
                    Dim port = TryCast(field.GetValue(form), SerialPort)
                    If port IsNot Nothing AndAlso port.IsOpen AndAlso Waiting(port) Then Raise(port)
                Next
            Next
            Thread.Sleep(20)
        Loop
    End Sub

    Private Function Waiting(port As SerialPort) As Boolean
        Try
            Return port.BytesToRead > 0
        Catch ex As IOException
            Return lost.Add(port)
        Catch ex As InvalidOperationException
            ' Closed since IsOpen was read.
            Return False
        End Try
    End Function

    Private Shared Sub Raise(port As SerialPort)
        Dim args = Activator.CreateInstance(GetType(SerialDataReceivedEventArgs), Members, Nothing, {SerialData.Chars}, Nothing)
        Try
            OnDataReceived.Invoke(port, {args})
        Catch ex As TargetInvocationException
            Console.Error.WriteLine(ex.InnerException)
        End Try
    End Sub
End Class
