' Stand-in for the meter (an Arduino with two current channels) on the far end of the pty that
' stubs/with-device links to /dev/ttyUSB0 (the path in METER_PORT). Arguments: the period of a
' record in seconds (default 5) and the first record's number (default 1). A typed line "ch1,ch2"
' sets the load in watts; a typed line that begins with a letter is sent as it is, with "#".
' Prints each message that the program sends.
Imports System.Threading

Module Meter
    ' "ch1,ch2" a record, or "ch1,ch2,time" for a SYNC record.
    ReadOnly records As New List(Of String)
    Dim first As Long = 1
    Dim unsent As Integer
    Dim awake As Boolean
    Dim load As String = "0,0"
    Dim sync_time As String
    WithEvents link As MeterLink

    Sub Main(args As String())
        Dim period = If(args.Length > 0, Integer.Parse(args(0)), 5)
        If args.Length > 1 Then first = Long.Parse(args(1))
        link = New MeterLink(Environment.GetEnvironmentVariable("METER_PORT"))
        Dim clock As New Timer(AddressOf Take, Nothing, period * 1000, period * 1000)
        Dim line = Console.ReadLine()
        Do While line IsNot Nothing
            If line <> "" AndAlso Char.IsLetter(line(0)) Then
                link.Send(line & "#")
            ElseIf line <> "" Then
                SyncLock records
                    load = line.Trim()
                End SyncLock
            End If
            line = Console.ReadLine()
        Loop
        clock.Dispose()
    End Sub

    Private Sub Take(state As Object)
        SyncLock records
            records.Add(If(sync_time Is Nothing, load, load & "," & sync_time))
            sync_time = Nothing
            If awake Then SendUnsent()
        End SyncLock
    End Sub

    ' Up to 9 records a message; a SYNC record goes alone, with its time.
    Private Sub SendUnsent()
        Do While unsent < records.Count
            Dim number = first + unsent
            If records(unsent).Split(","c).Length = 3 Then
                link.Send("D1T" & number & "," & records(unsent) & "#")
                unsent += 1
            Else
                Dim count = 0
                Dim pairs = ""
                Do While unsent < records.Count AndAlso count < 9 AndAlso records(unsent).Split(","c).Length = 2
                    pairs &= "," & records(unsent)
                    unsent += 1
                    count += 1
                Loop
                link.Send("D" & count & "x" & number & pairs & "#")
            End If
        Loop
    End Sub

    Private Sub link_Heard(message As String) Handles link.Heard
        Console.WriteLine(message)
        SyncLock records
            If message = "S" Then
                link.Send("s#")
                awake = True
                SendUnsent()
            ElseIf message = "W" Then
                link.Send("w#")
                awake = False
            ElseIf message.StartsWith("d") Then
                unsent = CInt(Math.Min(Math.Max(Long.Parse(message.Substring(1)) - first, 0), records.Count))
                SendUnsent()
            ElseIf message.StartsWith("t") Then
                sync_time = message.Substring(1)
            End If
        End SyncLock
    End Sub
End Module
