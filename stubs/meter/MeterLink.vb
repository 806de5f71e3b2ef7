' The meter's end of the pty that stubs/with-device links to /dev/ttyUSB0 (a stand-in for the
' meter's USB serial line): sends messages and hands on each one received, without its "#".
Imports System.IO
Imports System.Text
Imports System.Threading

Public Class MeterLink
    ReadOnly reader As FileStream
    ReadOnly writer As FileStream
    Public Event Heard(message As String)

    Public Sub New(path As String)
        reader = New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1)
        writer = New FileStream(path, FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1)
        Dim listener As New Thread(AddressOf Listen)
        listener.IsBackground = True
        listener.Start()
    End Sub

    Public Sub Send(text As String)
        Dim bytes = Encoding.ASCII.GetBytes(text)
        SyncLock writer
            writer.Write(bytes, 0, bytes.Length)
            writer.Flush()
        End SyncLock
    End Sub

    Private Sub Listen()
        Dim message As New StringBuilder()
        Try
            Dim b = reader.ReadByte()
            Do While b >= 0
                If b = AscW("#"c) Then
                    RaiseEvent Heard(message.ToString())
                    message.Clear()
                Else
                    message.Append(ChrW(b))
                End If
                b = reader.ReadByte()
            Loop
        Catch ex As IOException
            ' The link is gone.
        End Try
    End Sub
End Class
