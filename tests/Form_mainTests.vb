' The program's work, driven through its window and the meter's line, then the rules it rests on.
Imports System.Drawing
Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports Microsoft.Win32
Imports Xunit

''' <summary>
''' Drives the program end to end: each test starts a Session, plays the meter by writing "#"-ended
''' messages to the pty, and waits on the window's labels or on the meter's replies before it checks
''' the log and wattmeter.ini that the program wrote. Record messages take the forms
''' "D&lt;count&gt;x&lt;first number&gt;,ch1,ch2,…" and "D1T&lt;number&gt;,ch1,ch2,time" for a SYNC
''' record. The constructor runs before every test, so each test begins with neither file unless it
''' calls Reset again with contents of its own.
''' </summary>
Public Class Form_mainTests
    ''' <summary>
    ''' The line that the log ends with once the program disconnects or closes, as three of the
    ''' tests below check.
    ''' </summary>
    Const Separator = "@************************************************"
    ' A wattmeter.ini whose last record is 100.
    Const Saved100 = "LAST_SEQ_NO,100" & vbLf & "LAST_SEQ_TIME,2026/12/15 12:00:00" & vbLf

    Public Sub New()
        ' With no arguments, Reset deletes both files: no saved place and no log.
        Session.Reset()
    End Sub

    Private Shared Function Records() As String()
        ' Data lines only; lines starting with "@" are the program's notes, such as "@seq=",
        ' "@req=" and Separator.
        Return Session.Log().Where(Function(line) Not line.StartsWith("@")).ToArray()
    End Function

    <Fact>
    Public Sub Start_ShowsWmonAndAppendsToLogFromSeqOne()
        ' An existing log line must survive, showing that the program appends.
        Session.Reset(log:="earlier" & vbLf)
        Using s As New Session()
            Assert.Equal("Wmon", s.Form.Text)
            Session.Send("D1x1,1,1#")
            ' Label_seq shows the next number expected, so "Record No=2" means that record 1 was
            ' taken.
            Session.Until(Function() s.Text("Label_seq") = "Record No=2")
        End Using
        Dim log = Session.Log()
        Assert.Equal({"earlier", "@seq=1 1"}, log.Take(2))
        ' Substring(6) skips "1,1,1," (number and channels) to leave the record's time.
        Dim time = DateTime.ParseExact(log(2).Substring(6), "yyyy/MM/dd HH:mm:ss", CultureInfo.InvariantCulture)
        Assert.InRange(time, DateTime.Now.AddSeconds(30), DateTime.Now.AddSeconds(61))
    End Sub

    <Fact>
    Public Sub FindMeter_AnswerTurnsButtonGreen_SilenceShowsError()
        Using s As New Session()
            Assert.Equal(Color.LightGreen, s.Form.Controls("Button_connect").BackColor)
        End Using
        Using s As New Session(answer:=False)
            ' With the probe unanswered, the program shows this error and the button keeps "----".
            s.CloseBox("Wattmeterが見つからない")
            Assert.Equal("----", s.Text("Button_connect"))
        End Using
    End Sub

    <Fact>
    Public Sub Records_LoggedAndLastPairShown()
        Using s As New Session()
            Session.Send("D1x1,1")
            Thread.Sleep(200)
            ' Together with the write above this forms "D1x1,10,20": the program must join bytes
            ' across reads until "#".
            Session.Send("0,20#")
            Session.Until(Function() s.Text("Label_seq") = "Record No=2")
            ' The two channels summed, 10 + 20 = 30, padded to four characters.
            Assert.Equal("  30", s.Text("Label_watt"))
            Session.Send("D2x2,30,40,9000,3345#")
            Session.Until(Function() s.Text("Label_seq") = "Record No=4")
            ' 9000 + 3345 = 12345 shows as its last four digits, "2345".
            Assert.Equal({"2345", "CH1=9000 W", "CH2=3345 W"}, {s.Text("Label_watt"), s.Text("Label_ch1"), s.Text("Label_ch2")})
        End Using
        ' Each data line ends with ",time"; cutting it off leaves number and channels.
        Assert.Equal({"1,10,20", "2,30,40", "3,9000,3345"}, Records().Select(Function(r) r.Substring(0, r.LastIndexOf(","c))))
    End Sub

    <Fact>
    Public Sub Gap_RequestsResendAndDropsUntilItOrSyncArrives()
        Session.Reset(ini:=Saved100)
        Using s As New Session()
            ' Saved place 100 makes 101 the next number, so 105 is a gap and the program asks for
            ' 101.
            Session.Send("D1x105,1,1#")
            Assert.Equal("d101", Session.Expect("d"))
            Session.Send("D1x102,2,2#")
            ' 102 came before 101 and is dropped; 101 closes the gap, so only it is logged.
            Session.Send("D1x101,3,3#")
            Session.Until(Function() s.Text("Label_seq") = "Record No=102")
        End Using
        Dim log = Session.Log()
        Assert.Equal({"@seq=105 100", "@req=101", "@ 101 100 seq err kaijyo"}, log.Take(3))
        Assert.Equal({"101,3,3"}, Records().Select(Function(r) r.Substring(0, r.LastIndexOf(","c))))

        Session.Reset(ini:=Saved100)
        Using s As New Session()
            Session.Send("D1x105,1,1#")
            Session.Expect("d")
            ' A SYNC record ends the gap even though its number is 103 rather than 101.
            Session.Send("D1T103,4,4,2026/12/15 13:00:00#")
            Session.Until(Function() s.Text("Label_seq") = "Record No=104")
        End Using
        Assert.Equal({"103,4,4,2026/12/15 13:00:00,SYNC"}, Records())
    End Sub

    <Fact>
    Public Sub Sync_SetsClockAndLaterRecordsFollowAMinuteApart()
        Using s As New Session()
            Session.Send("D1T1,5,5,2026/12/15 12:00:00#")
            Session.Send("D2x2,1,1,2,2#")
            Session.Until(Function() s.Text("Label_seq") = "Record No=4")
        End Using
        ' After the SYNC at 12:00:00, each later record is dated one minute after the one before
        ' it.
        Assert.Equal({"1,5,5,2026/12/15 12:00:00,SYNC", "2,1,1,2026/12/15 12:01:00", "3,2,2,2026/12/15 12:02:00"}, Records())
        Assert.Equal({"LAST_SEQ_NO,3", "LAST_SEQ_TIME,2026/12/15 12:02:00"}, Session.Ini())
    End Sub

    <Fact>
    Public Sub TimeAndQueryRequests_Answered()
        Using s As New Session()
            Session.Send("T#")
            ' "T#" asks for the time; the reply is "t" and the PC's clock, at most 10 seconds old.
            Dim time = DateTime.ParseExact(Session.Expect("t").Substring(1), "yyyy/MM/dd HH:mm:ss", CultureInfo.InvariantCulture)
            Assert.InRange(time, DateTime.Now.AddSeconds(-10), DateTime.Now)
            Session.Send("Q#")
            Assert.Equal("q", Session.Expect("q"))
        End Using
    End Sub

    <Fact>
    Public Sub MeterSleeps_PortClosedAndClickReconnects()
        Using s As New Session()
            ' The meter goes to sleep by itself; clicking afterwards must wake it with "S".
            Session.Send("w#")
            Thread.Sleep(500)
            s.Click()
            Session.Expect("S")
            Session.Send("s#")
            Session.Send("T#")
            Session.Expect("t")
            ' The button already shows the port: wait out the probe's second before closing.
            Thread.Sleep(1500)
        End Using
    End Sub

    <Fact>
    Public Sub OtherMessage_LoggedWithAt()
        Using s As New Session()
            ' A message of no known kind is logged with "@" before it, between no other lines.
            Session.Send("X12#")
        End Using
        Assert.Equal({"@X12", Separator}, Session.Log())
    End Sub

    <Fact>
    Public Sub ConnectButton_DisconnectsSavesThenReconnects()
        Using s As New Session()
            Session.Send("D1x1,1,1#")
            Session.Until(Function() s.Text("Label_seq") = "Record No=2")
            ' A click while connected sends "W", and the program saves and disconnects once "w#"
            ' comes back.
            s.Click()
            Session.Expect("W")
            Session.Send("w#")
            Session.Until(Function() File.Exists(Session.IniName))
            Assert.Equal("----", s.Text("Button_connect"))
            Assert.Equal(Color.LightCoral, s.Form.Controls("Button_connect").BackColor)
            Assert.Equal(Separator, Session.Log().Last())
            Assert.Equal("LAST_SEQ_NO,1", Session.Ini()(0))
            ' The meter sleeps as told: past two ticks of the silent meter alert, no box.
            Thread.Sleep(22000)
            Assert.Null(Session.Box())
            s.Click()
            Session.Expect("S")
            Session.Send("s#")
            Session.Until(Function() s.Text("Button_connect") = Session.Port)
        End Using
    End Sub

    <Fact>
    Public Sub SavedPlace_UsedByNextGapCheck_NotWrittenWithoutRecords()
        Using s As New Session()
        End Using
        Assert.False(File.Exists(Session.IniName))
        Using s As New Session()
            ' Records 1 and 2 arrive in one message, so the saved place becomes 2.
            Session.Send("D2x1,1,1,2,2#")
            Session.Until(Function() s.Text("Label_seq") = "Record No=3")
        End Using
        Using s As New Session()
            Session.Send("D1x9,1,1#")
            ' The saved place 2 makes 3 the next number, so 9 is a gap.
            Assert.Equal("d3", Session.Expect("d"))
        End Using
        Assert.Contains("@seq=9 2", Session.Log())
    End Sub

    <Fact>
    Public Sub SilentMeter_FlushesSavesAndAlerts()
        Using s As New Session()
            Session.Send("D1x1,1,1#")
            ' With no further records, the alert comes after the log has been flushed and the
            ' place saved.
            s.CloseBox("Arduinoが応答しなくなった")
            Assert.StartsWith("1,1,1,", Session.Log().Last())
            Assert.Equal("LAST_SEQ_NO,1", Session.Ini()(0))
            ' The program still tells the meter to sleep, even with no "w#" in reply.
            Assert.True(s.Close(answer:=False))
        End Using
        ' Closed while the meter was silent, the program left no read waiting on the port: the
        ' next start finds the meter.
        Using s As New Session()
        End Using
    End Sub

    <Fact>
    Public Sub LostPortOrBadRecord_SavesShowsErrorAndEnds()
        Using s As New Session()
            Session.Send("D1x1,1,1#")
            Session.Until(Function() s.Text("Label_seq") = "Record No=2")
            ' Losing the port makes the program save, show an error and close by itself.
            Session.CutLink()
            s.CloseBox("Arduinoと通信エラー")
            s.WaitForClosed()
        End Using
        Assert.Equal("LAST_SEQ_NO,1", Session.Ini()(0))
        ' A record short of its second channel.
        Using s As New Session()
            Session.Send("D1x2,1,1#")
            Session.Until(Function() s.Text("Label_seq") = "Record No=3")
            ' Count 1 but only one channel: a bad record, so the saved place stays at the last
            ' good record, 2.
            Session.Send("D1x3,1#")
            s.CloseBox("Arduinoと通信エラー")
            s.WaitForClosed()
        End Using
        Assert.Equal("LAST_SEQ_NO,2", Session.Ini()(0))
    End Sub

    <Fact>
    Public Sub PowerSuspendAndResume_DisconnectThenReconnectFiveSecondsLater()
        Using s As New Session()
            ' Suspend disconnects as the button does; Resume reconnects, but not sooner than five
            ' seconds later.
            s.PowerModeChanged(PowerModes.Suspend)
            Session.Expect("W")
            Session.Send("w#")
            Session.Until(Function() s.Text("Button_connect") = "----")
            Dim resumed = DateTime.Now
            s.PowerModeChanged(PowerModes.Resume)
            Session.Expect("S")
            Assert.True(DateTime.Now - resumed >= TimeSpan.FromSeconds(5))
            Session.Send("s#")
            Session.Until(Function() s.Text("Button_connect") = Session.Port)
        End Using
    End Sub

    <Fact>
    Public Sub ClosingWindow_TellsMeterToSleepAndSavesPlace()
        Using s As New Session()
            Session.Send("D1x1,1,1#")
            Session.Until(Function() s.Text("Label_seq") = "Record No=2")
            ' Close returns True only when the program sent "W" before it ended.
            Assert.True(s.Close())
        End Using
        Assert.Equal(Separator, Session.Log().Last())
        Assert.Equal("LAST_SEQ_NO,1", Session.Ini()(0))
    End Sub

    ' A first record 2 to 65535 ahead of the saved one is a gap; 1 or 65536 ahead is not.
    <Theory>
    <InlineData(101, False)>
    <InlineData(102, True)>
    <InlineData(65635, True)>
    <InlineData(65636, False)>
    Public Sub GapWindow(first As Long, gap As Boolean)
        ' Next expected number is 101: 101 is 1 ahead (no gap), 102 is 2 ahead, 65635 is 65535
        ' ahead (both gaps), and 65636 is 65536 ahead (no gap).
        Session.Reset(ini:=Saved100)
        Using s As New Session()
            Session.Send("D1x" & first & ",1,1#")
            If gap Then
                Assert.Equal("d101", Session.Expect("d"))
            Else
                ' No gap: the record is taken, and Label_seq moves to the number after it.
                Session.Until(Function() s.Text("Label_seq") = "Record No=" & (first + 1))
            End If
        End Using
        ' The "@req=101" note is logged only when a gap was found.
        Assert.Equal(gap, Session.Log().Contains("@req=101"))
    End Sub
End Class
