''' <summary>
''' Drives the counter commands on the settings tab through FormHarness by choosing an alias in
''' listCmdCounters and clicking buttons. The SerialLine is built from address:type pairs in the
''' form the counter simulator takes, and the readings checked match that simulator's formulas for
''' those addresses. Each test checks a message or label first. It then ticks and polls the counter
''' and checks the readings the last command left.
''' </summary>
Public Class CommandsTests

    Private Shared Sub Choose(ByVal h As FormHarness, ByVal sAlias As String)
        h.Form.TabControl1.SelectedTab = h.Form.tabSettings
        h.Form.listCmdCounters.SelectedItem = sAlias
    End Sub

    <Fact>
    Public Sub ChoosingACounterEnablesTheBoxesThatFitItsProtocol()
        Using h As New FormHarness()
            h.AddCounter("Meter5", "5")
            Choose(h, "Meter5")
            Assert.Equal("Modbus address: 5", h.Form.lblSettingsID.Text)
            ' With the default boxes, Reset is disabled. Ticking chkReactive enables it, and
            ' unticking it disables it again.
            Assert.True(h.Form.boxEnergy.Enabled And h.Form.boxChip.Enabled And h.Form.boxSetModbus.Enabled)
            Assert.False(h.Form.btnResetEnergy.Enabled)
            h.Form.chkReactive.Checked = True
            Assert.True(h.Form.btnResetEnergy.Enabled)
            h.Form.chkReactive.Checked = False
            Assert.False(h.Form.btnResetEnergy.Enabled)
            ' After switching to RS485, the label names a counter ID instead of a Modbus address.
            ' The Modbus settings box is disabled, while the energy box stays enabled.
            h.Form.rbtnRs485.Checked = True
            h.AddCounter("Meter7", "7")
            Choose(h, "Meter7")
            Assert.Equal("Counter ID: 7", h.Form.lblSettingsID.Text)
            Assert.True(h.Form.boxEnergy.Enabled)
            Assert.False(h.Form.boxSetModbus.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub ResetZeroesTheChosenEnergiesOnly()
        ' Device 12 is a three-phase multi (type 1) and device 5 a single-phase energy counter
        ' (type 4).
        Using myLine As New SerialLine("5:4", "12:1"), h As New FormHarness()
            h.AddCounter("Meter12", "12")
            Choose(h, "Meter12")
            h.Form.chkReactive.Checked = True
            h.Click(h.Form.btnResetEnergy)
            ' Skips the first message, which adding the counter leaves. Keeps only the text before
            ' the first | of the confirmation and of the result.
            Assert.Equal({"Reset the energy counters?", "Energy counters reset"}, h.Messages.Skip(1).Select(Function(m) m.Split("|"c)(0)))
            h.Tick("Meter12")
            Assert.True(h.PollOnce("Meter12"))
            ' Reset energies restart from 0 and grow only by whole minutes since the reset, so
            ' right after it they read 0.
            Assert.Equal({0.0, 0}, {CDbl(h.Reading("Reactive energy T1,import L1 (kVARh)")), CDbl(h.Reading("Reactive energy T2,export Total (kVARh)"))})
            ' Active energy was not reset: 12 * 100 + 3 = 1203 plus one per minute since start, so
            ' the range allows up to 17 minutes.
            Assert.InRange(CDbl(h.Reading("Active energy T1,import L1 (kWh)")), 1203, 1220)
            h.Click(h.Form.btnRead)

            ' Same check over RS485 with device 5, now resetting only the active energies.
            h.Form.rbtnRs485.Checked = True
            h.AddCounter("Meter5", "5")
            Choose(h, "Meter5")
            h.Form.chkReactive.Checked = False
            h.Form.chkActive.Checked = True
            h.Click(h.Form.btnResetEnergy)
            Assert.StartsWith("Energy counters reset", h.LastMessage())
            h.Tick("Meter5")
            Assert.True(h.PollOnce("Meter5"))
            Assert.Equal({0.0, 0}, {CDbl(h.Reading("Active energy T1,import L1 (kWh)")), CDbl(h.Reading("Active energy T2,export L1 (kWh)"))})
            ' Reactive energy was kept: 5 * 100 + 23 = 523 plus elapsed minutes.
            Assert.InRange(CDbl(h.Reading("Reactive energy T1,import L1 (kVARh)")), 523, 540)
        End Using
    End Sub

    <Fact>
    Public Sub ConfigurationCommandsReachTheInterface()
        Using myLine As New SerialLine("5:4"), h As New FormHarness(bProduction:=True)
            h.AddCounter("Meter5", "5")
            h.Tick("Meter5")
            Choose(h, "Meter5")
            ' 300 is outside the 1 to 247 Modbus address range, and the form refuses it before
            ' sending.
            h.Form.txtSetAddress.Text = "300"
            h.Click(h.Form.btnSetSend)
            Assert.StartsWith("Invalid Modbus address", h.LastMessage())
            h.Form.txtSetAddress.Text = "9"
            h.Form.listSetParity.SelectedItem = "Even"
            h.Click(h.Form.btnSetSend)
            Assert.StartsWith("Modbus configuration sent", h.LastMessage())
            ' The status list logs the command sent: mode 0, speed 19200, parity E, one stop bit,
            ' and the address padded to three digits.
            Assert.Contains("*MOD,0,19200,E,1,009<CR>", h.Form.lstStatus.Items.Cast(Of String))

            For Each sProtocol As String In {"Rs485", "Trasparente"}
                h.Form.listProdProtocollo.SelectedItem = sProtocol
                h.Click(h.Form.btnProdConfigura)
                Assert.StartsWith("Product configuration done", h.LastMessage())
            Next
            ' An empty watchdog and a four-digit one are both refused.
            For Each sWatchDog As String In {"", "1000"}
                h.Form.txtProdWatchDog.Text = sWatchDog
                h.Click(h.Form.btnProdConfigura)
                Assert.StartsWith("Invalid value", h.LastMessage())
            Next

            ' Changing the interface protocol empties all four counter lists and drops the counter
            ' from counters.xml too.
            h.Click(h.Form.btnChip)
            Assert.StartsWith("Interface protocol changed", h.LastMessage())
            For Each myList As IList In {h.Form.listCounters.Items, h.Form.listCmdCounters.Items, h.Form.listPoll.Items, h.Form.listDisplayReadings.Items}
                Assert.Empty(myList)
            Next
            Assert.DoesNotContain("Meter5", File.ReadAllText(Path.Combine(FormHarness.Folder, "counters.xml")))
        End Using
    End Sub

    <Fact>
    Public Sub TestModbusChangesTheValueFormatAndWritesARegister()
        Using myLine As New SerialLine("12:1"), h As New FormHarness(bProduction:=True)
            h.AddCounter("Meter12", "12")
            Choose(h, "Meter12")
            h.Form.listTestProtocol.SelectedItem = "Modbus ASCII"
            ' Integer format sends each value times 10000 as an integer, which is why the polled
            ' values below come out exact.
            h.Form.rbtnTestInteger.Checked = True
            h.Click(h.Form.btnTestChangeDataFormat)
            Assert.StartsWith("Value format changed", h.LastMessage())
            h.Form.listWriteRegister.SelectedItem = "4118"
            Assert.StartsWith("Energy reset", h.Form.lblWriteRegisterDescription.Text)
            ' 70000 is above 65535, the largest value a 16-bit register holds.
            h.Form.txtWriteValue.Text = "70000"
            h.Click(h.Form.btnWriteSingleRegister)
            Assert.StartsWith("Invalid value", h.LastMessage())
            ' Writing 1 to register 4118 sets only bit 0 of the reset mask, which zeroes the
            ' active energies and leaves the reactive ones.
            h.Form.txtWriteValue.Text = "1"
            h.Form.listTestProtocol.SelectedItem = "Modbus RTU"
            h.Click(h.Form.btnWriteSingleRegister)
            Assert.StartsWith("Register written", h.LastMessage())
            h.Tick("Meter12")
            Assert.True(h.PollOnce("Meter12"))
            ' For address 12 the expected values trace as follows. Tariff is 12 Mod 2 = 0, read as
            ' 1. Active power total is 12 + 4 / 4 = 13, voltage L1-N is 230 + 1 / 2 = 230.5, and
            ' current L1 is 12 / 4 + 1 = 4. Power factor total is 0.75 + 4 / 20 = 0.95 and
            ' frequency is 50. Active energy is 0 after the reset and reactive energy is 12 * 100
            ' + 23 = 1223, exact only within a minute of the simulator's start.
            Assert.Equal({1.0, 13, 230.5, 4, 0.95, 50, 0, 1223}, {CDbl(h.Reading("Tariff")), CDbl(h.Reading("Active power Total (kW)")), _
                CDbl(h.Reading("Voltage L1-N (V)")), CDbl(h.Reading("Current L1 (A)")), CDbl(h.Reading("Power factor cos phi Total")), _
                CDbl(h.Reading("Frequency (Hz)")), CDbl(h.Reading("Active energy T1,import L1 (kWh)")), CDbl(h.Reading("Reactive energy T1,import L1 (kVARh)"))})
        End Using
    End Sub

End Class
