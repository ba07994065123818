''' <summary>
''' Checks the CSV storage of polled readings. Each test starts storage with btnStart, polls Meter5
''' through the simulator where one is needed, and reads Meter5.csv from the program folder. The
''' harness has deleted every .csv there first, so the file holds only this test's lines.
''' StartPolling selects RS485 and adds, ticks and polls Meter5 in one call.
''' </summary>
Public Class StorageTests

    Private Shared ReadOnly CsvFile As String = Path.Combine(FormHarness.Folder, "Meter5.csv")

    Private Shared Function StartPolling(ByVal h As FormHarness) As Boolean
        h.Form.rbtnRs485.Checked = True
        Return h.AddAndPoll("Meter5", "5")
    End Function

    <Fact>
    Public Sub StorageAtOnceWritesOneLinePerPoll()
        Using myLine As New SerialLine("5:4"), h As New FormHarness()
            ' Storage is started before polling, and its label changes at once.
            h.Click(h.Form.btnStart)
            Assert.Equal("Storage active", h.Form.lblStorageState.Text)
            Assert.True(StartPolling(h))
            ' Three lines means the header plus two value lines.
            Assert.True(h.WaitFor(Function() File.Exists(CsvFile) AndAlso File.ReadAllLines(CsvFile).Length >= 3, 10))
            h.Click(h.Form.btnStop)
            Assert.Equal("Storage inactive", h.Form.lblStorageState.Text)
            Dim sLines() As String = File.ReadAllLines(CsvFile)
            Assert.StartsWith("Date;Time;Fw version;Overflow;Tariff;Active energy T1,import L1 (kWh);", sLines(0))
            ' The field count of a line, less three, must equal the 13 rows the form shows for
            ' this counter.
            Assert.Equal(13, sLines(1).Split(";"c).Length - 3)
            ' Values are written with a decimal comma and three decimals even though the thread
            ' culture is en-US, and the date is day first.
            Assert.Matches("^\d\d/\d\d/\d{4};\d\d:\d\d:\d\d;15,000;0,000;2;5\d\d,000;", sLines(1))
            Assert.Contains(";5,250;", sLines(1))
        End Using
    End Sub

    <Fact>
    Public Sub OldRs485StorageWritesValueLinesWithoutHeaderAndPollingGoesOn()
        Using myLine As New SerialLine("5:4"), h As New FormHarness(bProduction:=True)
            h.Click(h.Form.btnStart)
            h.Form.rbtnRs485.Checked = True
            h.Form.rbtnProtOldRs485.Checked = True
            Assert.True(h.AddAndPoll("Meter5", "5"))
            ' This file has no header, so two lines are two polls.
            Assert.True(h.WaitFor(Function() File.Exists(CsvFile) AndAlso File.ReadAllLines(CsvFile).Length >= 2, 10))
            ' Polling is still running after lines are stored.
            Assert.Equal("Stop", h.Form.btnRead.Text)
            h.Click(h.Form.btnRead)
            Assert.Equal("Start", h.Form.btnRead.Text)
            ' Every line, the first included, must be date, time and 35 fields that each end with
            ' a semicolon.
            Assert.All(File.ReadAllLines(CsvFile), Sub(sLine) Assert.Matches("^\d\d/\d\d/\d{4};\d\d:\d\d:\d\d;([^;]*;){35}$", sLine))
        End Using
    End Sub

    <Fact>
    Public Sub AdvancedStorageWritesAtTheIntervalInsideItsWindowOnly()
        Using myLine As New SerialLine("5:4"), h As New FormHarness()
            h.Form.chkAdvancedStorage.Checked = True
            Assert.True(h.Form.txtSeconds.Enabled)
            ' A non-numeric, empty or zero interval is each refused with an "Invalid value"
            ' dialog.
            For Each sSeconds As String In {"x1", "", "0"}
                h.Form.txtSeconds.Text = sSeconds
                h.Click(h.Form.btnStart)
                Assert.StartsWith("Invalid value", h.LastMessage())
            Next
            h.Form.txtSeconds.Text = "3"
            ' A stop time earlier than the start time is refused.
            h.Form.pickerStartTime.Value = Now.AddSeconds(10)
            h.Form.pickerStopTime.Value = Now.AddSeconds(5)
            h.Click(h.Form.btnStart)
            Assert.StartsWith("The stop time must be later", h.LastMessage())
            ' The window opens 5 seconds from now and lasts 70 seconds.
            Dim dStart As DateTime = Now.AddSeconds(5)
            h.Form.pickerStartTime.Value = dStart
            h.Form.pickerStopTime.Value = dStart.AddSeconds(70)
            h.Click(h.Form.btnStart)
            ' btnStart stays disabled while the window is pending or open.
            Assert.False(h.Form.btnStart.Enabled)
            Assert.True(StartPolling(h))
            ' btnStart comes back when the window closes, so this waits past its end.
            Assert.True(h.WaitFor(Function() h.Form.btnStart.Enabled, 120))
            Assert.Equal("Storage inactive", h.Form.lblStorageState.Text)
            Assert.False(h.Form.btnStop.Enabled)
            ' The header is skipped, and the first 19 characters of each line are parsed as
            ' "dd/MM/yyyy;HH:mm:ss".
            Dim myTimes = File.ReadAllLines(CsvFile).Skip(1).Select(Function(s) DateTime.ParseExact(s.Substring(0, 19), "dd/MM/yyyy;HH:mm:ss", Nothing)).ToList()
            Assert.InRange(myTimes.Count, 2, 6)
            ' Each stored time must fall inside the window, with one second of slack at each end.
            Assert.All(myTimes, Sub(t) Assert.InRange(t, dStart.AddSeconds(-1), dStart.AddSeconds(71)))
            ' Zip pairs each time with the one before it, and every gap must be at least the
            ' 3-second interval.
            Assert.All(myTimes.Skip(1).Zip(myTimes, Function(a, b) (a - b).TotalSeconds), Sub(s) Assert.True(s >= 3))
        End Using
    End Sub

    <Fact>
    Public Sub StartRefusesWhileTheStorageFileIsHeldOpen()
        Using h As New FormHarness()
            h.Click(h.Form.btnStart)
            ' FileShare.None keeps the program from opening the CSV file while this stream is
            ' open.
            Using myHolder As New FileStream(CsvFile, FileMode.Create, FileAccess.ReadWrite, FileShare.None)
                h.Form.rbtnRs485.Checked = True
                h.AddCounter("Meter5", "5")
                h.Tick("Meter5")
                h.Click(h.Form.btnRead)
                Assert.StartsWith("A storage file is open in another program", h.LastMessage())
                ' Polling must not have started, so its start message is absent from lstStatus.
                Assert.DoesNotContain("Start Communication.", h.Form.lstStatus.Items.Cast(Of String))
            End Using
        End Using
    End Sub

End Class
