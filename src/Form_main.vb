' Logs two-channel power readings sent over a serial port by an Arduino-based meter into a text
' file, and shows the latest values on the form. wattmeter_activate opens the log, loads the last
' record number and time from an ini file, and probes the serial ports with an S#S# handshake
' until the device answers with an s frame. SerialPort1_DataReceived then splits incoming bytes
' into #-terminated frames. It writes D records with computed timestamps, answers time and query
' requests, and checks the first record number of a session for a gap. wattmeter_deactivate asks
' the device to sleep, closes the log and saves the position through set_ini; it runs from the
' button, on form close and on system suspend. Timer1_Tick and the read error handler also save
' the position, so the next session can check its first record against it.
Imports System
Imports System.IO.Ports
Imports Microsoft.Win32
Imports System.Threading

Public Class Form_main
    ''' <summary>
    ''' Sizes the frame buffer and bounds the gap check: a first record this many or more past the
    ''' saved number is accepted without a resend request.
    ''' </summary>
    Const MAX_RECORD = 65536
    Dim file As System.IO.StreamWriter
    ''' <summary>
    ''' Set on each activation and deactivation, so the gap check in the D handler runs only on the
    ''' first data frame of a session.
    ''' </summary>
    Dim first_data As Boolean
    Dim server_connected As Boolean
    Dim file_opened As Boolean
    ''' <summary>
    ''' Holds the frame until its # arrives. Together with buf_read_index it persists across
    ''' DataReceived events, because one frame can arrive split over several of them.
    ''' </summary>
    Dim buf_read(MAX_RECORD + 5) As Char
    Dim buf_read_index As Integer
    ''' <summary>
    ''' Record number loaded from the ini file at activation. The first frame of a session is
    ''' compared with it, and nothing advances it as records arrive.
    ''' </summary>
    Dim last_seq_no As Long
    ''' <summary>
    ''' Time of the last processed record: each non-sync record adds interval to it, and a SYNC
    ''' record replaces it with the device's time.
    ''' </summary>
    Dim last_seq_datetime As DateTime
    Dim interval As TimeSpan = TimeSpan.FromMinutes(1)
    ''' <summary>
    ''' While True, D records are still processed and shown but not written; set when a resend is
    ''' requested, cleared by record last_seq_no + 1 or by a SYNC record.
    ''' </summary>
    Dim seq_error As Boolean
    ''' <summary>
    ''' Number of the last record handled, which set_ini saves; zero means none yet this run, and
    ''' then the ini file is left untouched.
    ''' </summary>
    Dim last_seq_no_current As Long
    Dim last_recieved_datetime As DateTime

    Delegate Sub WattTotalDelegate(ByVal str As String)
    Delegate Sub WattCH1Delegate(ByVal watt_total As String)
    Delegate Sub WattCH2Delegate(ByVal watt_total As String)
    Delegate Sub SeqDelegate(ByVal seq As String)

    ''' <summary>
    ''' Chooses by connection state: deactivating puts the meter to sleep and closes the log,
    ''' activating reopens the log and searches the ports again.
    ''' </summary>
    Private Sub Button_connect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_connect.Click
        'ソフトウェアsleepモードのON/OFF
        If server_connected Then
            wattmeter_deactivate()
        Else
            wattmeter_activate()
        End If
    End Sub

    Private Sub WattTotal(ByVal str As String)
        Label_watt.Text = str
    End Sub

    Private Sub Wattch1(ByVal str As String)
        Label_ch1.Text = "CH1=" & str & " W"
    End Sub

    Private Sub Wattch2(ByVal str As String)
        Label_ch2.Text = "CH2=" & str & " W"
    End Sub

    Private Sub seq(ByVal str As String)
        Label_seq.Text = "Record No=" & str
    End Sub

    ''' <summary>
    ''' On resume it holds the calling thread for 5 seconds before the port search starts; on
    ''' suspend it sends the sleep request and saves the position.
    ''' </summary>
    Private Sub SystemEvents_PowerModeChanged(ByVal sender As Object, ByVal PowerModeChangedEvent As PowerModeChangedEventArgs)
        'PCのスリープからのレジューム時にArduinoのsleep解除処理を救済
        If PowerModeChangedEvent.Mode = Microsoft.Win32.PowerModes.Resume Then
            Thread.Sleep(5000)
            wattmeter_activate()
        ElseIf PowerModeChangedEvent.Mode = Microsoft.Win32.PowerModes.Suspend Then
            wattmeter_deactivate()
        End If
    End Sub

    ''' <summary>
    ''' Raised by SerialPort on a worker thread, so label updates go through Invoke. The first
    ''' character of each frame picks the handler: s confirms the handshake, D carries readings, T
    ''' and Q ask for a reply, w reports sleep, and anything else is logged behind an @. Apart from
    ''' s, frames are acted on only while connected with the log open.
    ''' </summary>
    Private Sub SerialPort1_DataReceived(ByVal sender As System.Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles SerialPort1.DataReceived
        Dim controlThreadDelegate As New WattTotalDelegate(AddressOf Me.WattTotal)
        Dim controlThreadDelegatech1 As New WattTotalDelegate(AddressOf Me.Wattch1)
        Dim controlThreadDelegatech2 As New WattTotalDelegate(AddressOf Me.Wattch2)
        Dim controlThreadDelegate_seq As New SeqDelegate(AddressOf Me.seq)
        Dim pair_count As Integer
        Dim str_ch1 As String = ""
        Dim str_ch2 As String = ""
        Dim watt_total As String = ""

        Const MAX_STR_COUNT As Byte = 21

        Dim buf(MAX_STR_COUNT - 1) As Byte
        Dim str_buf() As String

        Dim s As String
        Dim i As Byte
        Dim data_count As Integer
        Dim rec As String

        Try
            last_recieved_datetime = DateTime.Now
            ' Only the bytes counted now are read; later bytes raise another event, and the frame
            ' continues through buf_read_index.
            data_count = SerialPort1.BytesToRead
            While data_count > 0 And SerialPort1.IsOpen
                buf_read(buf_read_index) = Chr(SerialPort1.ReadByte())
                data_count -= 1
                If buf_read(buf_read_index) = "#" Then
                    ' The # itself is excluded: for D2x100,10,20,30,40# s holds everything before
                    ' it.
                    s = New String(buf_read, 0, buf_read_index)
                    ' Setting server_connected ends the port search in wattmeter_activate; bytes
                    ' after the s frame are not read in this call.
                    If buf_read(0) = "s" Then
                        server_connected = True
                        buf_read_index = 0
                        Exit While
                    End If
                    If server_connected And file_opened Then
                        Select Case buf_read(0)
                            Case "D"c
                                'メール受信
                                str_buf = s.Split(",")
                                ' Header layout: the second character is a one-digit pair count,
                                ' the third marks a sync record when it is T, and the record
                                ' number starts at the fourth. So D2x100 means 2 pairs starting at
                                ' record 100.
                                pair_count = Integer.Parse(Mid(str_buf(0), 2, 1))
                                Dim seq_no As Long = Long.Parse(Mid(str_buf(0), 4))
                                ' With last_seq_no 100, a first record 105 sends d101# and drops
                                ' this frame, while 101 passes. A number at or below 100, or at or
                                ' above 65636, is accepted as it is.
                                If first_data Then
                                    first_data = False
                                    file.WriteLine("@seq=" & seq_no & " " & last_seq_no)
                                    If last_seq_no + MAX_RECORD > seq_no And seq_no > last_seq_no + 1 Then
                                        'Arduinoをリセットしたり、大きなデータを送ってきた場合
                                        'を想定して先頭のレコード送信要求を優先
                                        Dim seq_str As String = (last_seq_no + 1).ToString()
                                        file.WriteLine("@req=" & seq_str)
                                        'STRING型は送信できなかった
                                        SerialPort1.Write("d" & seq_str & "#")
                                        seq_error = True
                                        buf_read_index = 0
                                        Exit While
                                    End If
                                End If
                                ' Only the frame's first record number is compared here.
                                If seq_error And seq_no = last_seq_no + 1 Then
                                    file.WriteLine("@ " & seq_no & " " & last_seq_no & " seq err kaijyo")
                                    seq_error = False
                                End If
                                ' Fields 1 and 2 are the first pair, 3 and 4 the second, and so
                                ' on; D2x100,10,20,30,40 yields records 100,10,20 and 101,30,40.
                                For i = 1 To pair_count
                                    'デリミタでデータ分割
                                    str_ch1 = str_buf(i * 2 - 1)
                                    str_ch2 = str_buf(i * 2)
                                    Dim total As Integer = Integer.Parse(str_ch1) + Integer.Parse(str_ch2)
                                    ' Right-aligned in four characters: pair 10 and 20 gives a
                                    ' total of 30, shown as two spaces and 30.
                                    watt_total = Strings.Right("    " & total.ToString("0"), 4)
                                    rec = seq_no.ToString + "," + str_ch1 + "," + str_ch2
                                    ' A sync frame takes its timestamp from field 3, the field
                                    ' after the first pair, and resets the running clock to it.
                                    If buf_read(2) = "T" Then
                                        'Master同期をsyncモードで取得
                                        rec = rec & "," & str_buf(3) & ",SYNC"
                                        last_seq_datetime = DateTime.Parse(str_buf(3))
                                        seq_error = False
                                        'SYNCレコードを境目にフラッシュする
                                        file.Flush()
                                    Else
                                        '１分を仮定して時間を進める
                                        last_seq_datetime = last_seq_datetime + interval
                                        ' With the previous record at 12:00:00, the next two
                                        ' non-sync records are stamped 12:01:00 and 12:02:00.
                                        rec = rec & "," & last_seq_datetime.ToString("yyyy/MM/dd HH:mm:ss")
                                    End If
                                    If Not seq_error Then
                                        file.WriteLine(rec)
                                    End If
                                    last_seq_no_current = seq_no
                                    ' Each pair advances the number, so one message covers
                                    ' pair_count consecutive records. The label then shows the next
                                    ' expected number.
                                    seq_no = seq_no + 1
                                Next
                                ' Only the last pair's values reach the labels, and each Invoke
                                ' blocks this thread until the UI thread has run the update.
                                Label_watt.Invoke(controlThreadDelegate, New Object() {watt_total})
                                Label_ch1.Invoke(controlThreadDelegatech1, New Object() {str_ch1})
                                Label_ch2.Invoke(controlThreadDelegatech2, New Object() {str_ch2})
                                Label_seq.Invoke(controlThreadDelegate_seq, New Object() {seq_no.ToString()})
                            Case "T"c
                                'メール受信前のタイマーより時刻同期
                                SerialPort1.Write("t" + DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss") & "#")
                            Case "Q"c
                                'メール受信前のタイマーよりQuery
                                SerialPort1.Write("q#")
                            Case "w"c
                                'Arduinoがsleepモードになる時に送信される
                                server_connected = False
                                ' The port closes here on the device's w notice;
                                ' wattmeter_deactivate only sends the sleep request.
                                SerialPort1.Close()
                                Exit Sub
                            Case Else
                                file.WriteLine("@" & s)
                        End Select
                    End If
                    ' Reset after every complete frame, whether it was acted on or ignored.
                    buf_read_index = 0
                Else
                    buf_read_index = buf_read_index + 1
                End If
            End While
        Catch ex As Exception
            'シリアルポートが切れる、データ異常
            file.Flush()
            Call set_ini()
            MsgBox("Arduinoと通信エラー" & vbCr & vbCr & "プログラムを終了します", MsgBoxStyle.Exclamation, "ERROR")
            ' Closes the port, so that closing the form does not write to it when it is lost.
            SerialPort1.Close()
            System.Windows.Forms.Application.Exit()
        End Try
    End Sub

    ''' <summary>
    ''' The port search runs first, and last_recieved_datetime is set afterwards, so Timer1 measures
    ''' silence from the end of the search.
    ''' </summary>
    Private Sub Form_main_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Call wattmeter_activate()
        buf_read_index = 0
        last_recieved_datetime = DateTime.Now
        Timer1.Enabled = True
        AddHandler SystemEvents.PowerModeChanged, AddressOf SystemEvents_PowerModeChanged
    End Sub
    ''' <summary>
    ''' Reopens the log and reloads the saved position before searching, so each session starts with
    ''' a fresh gap check. The search runs up to 11 rounds over every port name, sending S#S# and
    ''' waiting a second for the s reply that SerialPort1_DataReceived turns into server_connected.
    ''' </summary>
    Private Sub wattmeter_activate()
        Dim i As Integer
        Dim pn As String

        ' Opened for append, so earlier sessions stay in the log. A log still open from before
        ' (the meter went to sleep, or was not found) is closed first.
        If file_opened Then file.Close()
        file = My.Computer.FileSystem.OpenTextFileWriter("C:\Users\seldavia\Documents\wattmeter\raw.txt", True)
        file_opened = True
        ' UInt32.Parse limits the saved number to the range 0 through 4294967295.
        last_seq_no = UInt32.Parse(get_ini("LAST_SEQ_NO"))
        last_seq_datetime = DateTime.Parse(get_ini("LAST_SEQ_TIME"))
        first_data = True

        If My.Computer.Ports.SerialPortNames.Count = 0 Then
            MsgBox("Arduinoが見つからない" & vbCr & "Arduinoを接続し直してプログラムを再起動", MsgBoxStyle.Exclamation, "ERROR")
            Exit Sub
        End If
        For i = 0 To 10
            For Each pn In My.Computer.Ports.SerialPortNames
                SerialPort1.PortName = pn
                Try
                    ' A port held by another program throws UnauthorizedAccessException and is
                    ' skipped; other exceptions from Open are not caught here.
                    SerialPort1.Open()
                Catch ex As UnauthorizedAccessException
                    Continue For
                End Try
                buf_read_index = 0
                ' Clears stale bytes and restarts framing, so a half-received frame cannot merge
                ' with the handshake reply.
                SerialPort1.DiscardInBuffer()
                SerialPort1.Write("S#S#")
                System.Threading.Thread.Sleep(1000)
                System.Windows.Forms.Application.DoEvents()
                If server_connected Then
                    Button_connect.BackColor = Color.LightGreen
                    Button_connect.Text = pn
                    Exit Sub
                Else
                    ' SerialPort1 is reused for every name, so it must be closed before the next
                    ' port is tried.
                    SerialPort1.Close()
                End If
            Next
        Next
        MsgBox("Wattmeterが見つからない" & vbCr & "Arduinoを接続し直してプログラムを再起動", MsgBoxStyle.Exclamation, "ERROR")

    End Sub
    ''' <summary>
    ''' Each part is guarded by its own flag: with the port closed, no sleep request is sent, and
    ''' with the log closed, no separator is written. The ini file is written on every call, and the
    ''' port stays open until the device answers with w.
    ''' </summary>
    Private Sub wattmeter_deactivate()
        If SerialPort1.IsOpen Then
            Button_connect.BackColor = Color.LightCoral
            Button_connect.Text = "----"
            SerialPort1.Write("W#W#")
            System.Windows.Forms.Application.DoEvents()
            System.Threading.Thread.Sleep(1000)
            System.Windows.Forms.Application.DoEvents()
        End If
        If file_opened Then
            file.WriteLine("@************************************************")
            file.Close()
            file_opened = False
        End If
        Call set_ini()
        first_data = True

    End Sub
    ''' <summary>
    ''' Reads comma-separated key,value lines from wattmeter.ini beside the executable and returns
    ''' the value of the first line whose key matches. When the file is absent, LAST_SEQ_NO defaults
    ''' to 1 and LAST_SEQ_TIME to the current time. A key not found in an existing file, or an
    ''' unknown keyword, returns an empty string.
    ''' </summary>
    Private Function get_ini(ByVal keyword As String) As String
        Dim s() As String = {"", ""}
        Dim str As String = ""
        Dim parser As Microsoft.VisualBasic.FileIO.TextFieldParser
        Dim filename As String
        filename = System.AppDomain.CurrentDomain.BaseDirectory & "\wattmeter.ini"
        'ファイルがあった時
        If System.IO.File.Exists(filename) = True Then
            parser = My.Computer.FileSystem.OpenTextFieldParser(filename, ",")
            Do Until parser.EndOfData
                s = parser.ReadFields()
                If s(0) = keyword Then
                    str = s(1)
                    Exit Do
                End If
            Loop
            parser.Close()

            'ファイルがない時はデフォルトと現在時刻
        Else
            Select Case keyword
                Case "LAST_SEQ_NO"
                    str = "1"
                Case "LAST_SEQ_TIME"
                    str = DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss")
            End Select
        End If
        get_ini = str
    End Function

    ''' <summary>
    ''' Overwrites wattmeter.ini in the format get_ini reads back. With last_seq_no_current 250, the
    ''' next session's gap check expects 251 as its first record.
    ''' </summary>
    Private Sub set_ini()
        Dim ini_file As System.IO.StreamWriter
        Dim path As String
        path = System.AppDomain.CurrentDomain.BaseDirectory
        If last_seq_no_current <> 0 Then
            ini_file = My.Computer.FileSystem.OpenTextFileWriter(path & "\wattmeter.ini", False)
            ini_file.WriteLine("LAST_SEQ_NO," & last_seq_no_current)
            ini_file.WriteLine("LAST_SEQ_TIME," & last_seq_datetime.ToString("yyyy/MM/dd HH:mm:ss"))
            ini_file.Close()
        End If
    End Sub

    ''' <summary>
    ''' Closing the form sends the sleep request, closes the log and saves the position.
    ''' </summary>
    Private Sub Form_main_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Call wattmeter_deactivate()
    End Sub

    ''' <summary>
    ''' Every tick that finds more than 10 seconds of silence flushes the log and saves the
    ''' position, whether or not the device is connected. last_recieved_datetime is not reset here,
    ''' so the alert returns on later ticks while the silence lasts.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        'Arduino異常監視
        Dim elaps As System.TimeSpan
        elaps = DateTime.Now - last_recieved_datetime
        ' Timer1 fires every 10 s. The alert shows when no bytes have arrived for over 10 s while
        ' the meter is connected, one box at a time.
        If elaps.TotalSeconds > 10 Then
            If file_opened Then
                file.Flush()
            End If
            Call set_ini()
            If server_connected Then
                Timer1.Enabled = False
                MsgBox("Arduinoが応答しなくなった" & vbCr & "Arduinoを接続し直してプログラムを再起動", MsgBoxStyle.Exclamation, "ERROR")
                Timer1.Enabled = True
            End If
        End If
    End Sub
End Class
