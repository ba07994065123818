''' <summary>
''' Checks polling end to end through the form: each test opens a SerialLine played by the counter
''' simulator, or none to leave the port missing, then a FormHarness. It picks the protocol with the
''' radio buttons, adds and ticks counters, and checks lblCurCounter, the row count of lstReadings
''' and chosen values read through Reading. The line is declared first in each Using, so it is
''' disposed last, after the harness has stopped polling and closed the form.
''' </summary>
Public Class PollingTests

    <Fact>
    Public Sub Rs485PollsTheTickedCountersInTurn()
        ' The simulator plays address 5 as type 4 and address 12 as type 1, which the checks below
        ' expect to show as a single phase energy counter and a three phase multicounter.
        Using myLine As New SerialLine("5:4", "12:1"), h As New FormHarness()
            h.Form.rbtnRs485.Checked = True
            h.AddCounter("Meter5", "5")
            h.AddCounter("Meter12", "12")
            h.Tick("Meter5")
            h.Tick("Meter12")
            ' PollOnce sets a one-second interval, starts polling and waits up to 20 seconds for
            ' Meter5 in the label and at least one reading.
            Assert.True(h.PollOnce("Meter5"))
            Assert.Equal("Counter: Meter5 - Single phase energy counter", h.Form.lblCurCounter.Text)
            Assert.Equal(13, h.Form.lstReadings.Items.Count)
            ' CDbl reads the text after the 46-column name with the en-US culture the harness set
            ' on this thread.
            Assert.Equal({15.0, 2, 5.25}, {CDbl(h.Reading("Fw version")), CDbl(h.Reading("Tariff")), CDbl(h.Reading("Active power L1 (kW)"))})
            ' No further click is needed, because polling moves on to the next ticked counter by
            ' itself.
            Assert.True(h.WaitFor(Function() h.Form.lblCurCounter.Text.Contains("Meter12"), 10))
            Assert.Equal("Counter: Meter12 - Three phase multicounter", h.Form.lblCurCounter.Text)
            ' The count goes from 13 to 61, not to 74, so the list holds only the current
            ' counter's readings.
            Assert.Equal(61, h.Form.lstReadings.Items.Count)
            Assert.Equal({1.0, 230.5, 4, 50}, {CDbl(h.Reading("Tariff")), CDbl(h.Reading("Voltage L1-N (V)")), CDbl(h.Reading("Current L1 (A)")), CDbl(h.Reading("Frequency (Hz)"))})

            ' Meter12, due next, is unticked while stopped, then removed while polling.
            Assert.True(h.WaitFor(Function() h.Form.lblCurCounter.Text.Contains("Meter5"), 10))
            ' While polling, btnRead shows "Stop", so this click stops it before the counter list
            ' is changed.
            h.Click(h.Form.btnRead)
            h.Form.listPoll.SelectedItem = "Meter12"
            h.Form.listPoll.SetItemChecked(h.Form.listPoll.SelectedIndex, False)
            ' Clearing the readings makes PollOnce's Count > 0 condition wait for fresh readings.
            h.Form.lstReadings.Items.Clear()
            Assert.True(h.PollOnce("Meter5"))
            h.Click(h.Form.btnRead)
            h.Tick("Meter12")
            h.Form.lstReadings.Items.Clear()
            Assert.True(h.PollOnce("Meter5"))
            ' Meter12 is deleted from listCounters while polling runs.
            h.Form.listCounters.SelectedItem = "Meter12"
            h.Click(h.Form.btnDeleteCounter)
            h.Form.lstReadings.Items.Clear()
            ' Readings must still arrive after the deletion.
            Assert.True(h.WaitFor(Function() h.Form.lstReadings.Items.Count > 0, 10))
        End Using
    End Sub

    <Fact>
    Public Sub OldRs485PollShowsTheOldTypesValues()
        ' bProduction writes production.txt, which makes the old RS485 protocol available on the
        ' form.
        Using myLine As New SerialLine("12:1"), h As New FormHarness(bProduction:=True)
            h.Form.rbtnRs485.Checked = True
            h.Form.rbtnProtOldRs485.Checked = True
            Assert.True(h.AddAndPoll("Old12", "12"))
            ' The same type 1 device shows 35 rows under the old protocol, against 61 under Modbus
            ' ASCII.
            Assert.Equal(35, h.Form.lstReadings.Items.Count)
            Assert.Equal({12.25, 230.5, 400.5, 50}, {CDbl(h.Reading("Active power L1 (kW)")), CDbl(h.Reading("Voltage L1-N (V)")), CDbl(h.Reading("Voltage L1-L2 (V)")), CDbl(h.Reading("Frequency (Hz)"))})
        End Using
    End Sub

    <Fact>
    Public Sub ModbusRtuPollShowsTheValuesOfASinglePhaseEnergyCounter()
        Using myLine As New SerialLine("5:4"), h As New FormHarness()
            ' Modbus RTU is selected on a first start, so no protocol radio is touched here.
            Assert.True(h.AddAndPoll("Meter5", "5"))
            Assert.Equal("Counter: Meter5 - Single phase energy counter", h.Form.lblCurCounter.Text)
            Assert.Equal(13, h.Form.lstReadings.Items.Count)
            Assert.Equal({15.0, 2, 5.25, 2.75}, {CDbl(h.Reading("Fw version")), CDbl(h.Reading("Tariff")), CDbl(h.Reading("Active power L1 (kW)")), CDbl(h.Reading("Reactive power L1 (kVAR)"))})
            Assert.InRange(CDbl(h.Reading("Active energy T1,import L1 (kWh)")), 503, 520)
        End Using
    End Sub

    <Fact>
    Public Sub ModbusAsciiPollShowsTheValuesOfAThreePhaseMulticounter()
        Using myLine As New SerialLine("12:1"), h As New FormHarness()
            h.Form.rbtnProtModbusAscii.Checked = True
            Assert.True(h.AddAndPoll("Meter12", "12"))
            Assert.Equal("Counter: Meter12 - Three phase multicounter", h.Form.lblCurCounter.Text)
            Assert.Equal(61, h.Form.lstReadings.Items.Count)
            Assert.Equal({1.0, 13, 7, 230.5, 4, 0.95, 50}, {CDbl(h.Reading("Tariff")), CDbl(h.Reading("Active power Total (kW)")), _
                CDbl(h.Reading("Reactive power Total (kVAR)")), CDbl(h.Reading("Voltage L1-N (V)")), CDbl(h.Reading("Current L1 (A)")), _
                CDbl(h.Reading("Power factor cos phi Total")), CDbl(h.Reading("Frequency (Hz)"))})
        End Using
    End Sub

    <Fact>
    Public Sub MissingPortAndSilentCounterAreReported()
        Using h As New FormHarness()
            h.Form.rbtnRs485.Checked = True
            h.AddCounter("Nobody", "9")
            h.Tick("Nobody")
            ' An empty timeout is refused with an "Invalid value" dialog that the harness answers,
            ' and polling stays stopped.
            h.Form.txtPollTimeout.Text = ""
            h.Click(h.Form.btnRead)
            Assert.StartsWith("Invalid value", h.LastMessage())
            Assert.Equal("Start", h.Form.btnRead.Text)
            h.Form.txtPollTimeout.Text = "1"
            ' COM1 does not exist yet, so opening the port fails.
            h.Click(h.Form.btnRead)
            Assert.Equal("COM1 port opening failed!", h.Form.lblComState.Text)
            Assert.Equal("Start", h.Form.btnRead.Text)
            ' The simulator answers only address 5, so counter 9 gets no answer.
            Using myLine As New SerialLine("5:4")
                h.Click(h.Form.btnRead)
                Assert.True(h.WaitFor(Function() h.Form.lstStatus.Items.Contains("No Answer"), 10))
                Assert.Equal("No answer from the counter", h.Form.lblComState.Text)
                ' Polling is stopped before the line is disposed.
                h.Click(h.Form.btnRead)
            End Using
        End Using
    End Sub

End Class
