Imports System.Xml

''' <summary>
''' Exercises adding, changing, removing, exporting and importing counters through FormHarness.
''' Results are checked both in the form's lists and in counters.xml under FormHarness.Folder. A
''' FormHarness opened with False finds what the previous block saved, so these tests depend on the
''' order of their Using blocks.
''' </summary>
Public Class CountersTests

    ''' <summary>
    ''' Reloads counters.xml on each call and finds the counter element whose ID attribute equals
    ''' the alias. It gives Nothing when none matches, which the removal check relies on.
    ''' </summary>
    Private Shared Function Counter(ByVal sAlias As String) As XmlNode
        Dim myDoc As New XmlDocument
        myDoc.Load(Path.Combine(FormHarness.Folder, "counters.xml"))
        Return myDoc.SelectSingleNode("counters/counter[@ID='" & sAlias & "']")
    End Function

    <Fact>
    Public Sub AddRefusesWhatTheRulesForbidAndCancelAddsNothing()
        Using h As New FormHarness()
            h.AddCounter("", "5")
            ' Only the message text before the first | is compared.
            Assert.Equal("Alias and ID must be filled in", h.LastMessage().Split("|"c)(0))
            h.Form.txtAliasName.Text = "Meter"
            h.Form.txtCounterID.Text = "300"
            h.Click(h.Form.btnNewCounter)
            ' 300 is outside the 1 to 247 Modbus address range.
            Assert.StartsWith("Invalid Modbus address", h.LastMessage())
            h.Form.txtCounterID.Text = "5"
            h.Click(h.Form.btnNewCounter)
            Assert.StartsWith("Counter added", h.LastMessage())
            ' One add puts the alias in all three lists.
            Assert.Equal({"Meter"}, h.Form.listCounters.Items.Cast(Of String))
            Assert.Equal({"Meter"}, h.Form.listCmdCounters.Items.Cast(Of String))
            Assert.Equal({"Meter"}, h.Form.listPoll.Items.Cast(Of String))
            ' The element's children read ID, protocol and poll tick; the tick is No because Meter
            ' is not ticked yet.
            Assert.Equal("5|Modbus|No", String.Join("|", Counter("Meter").ChildNodes.Cast(Of XmlNode).Select(Function(n) n.InnerText)))
            h.AddCounter("Meter", "6")
            Assert.StartsWith("Alias already in the list", h.LastMessage())
            ' With the refused add pending, the delete button cancels it: the button reads New
            ' again and the list still holds one counter.
            h.Click(h.Form.btnDeleteCounter)
            Assert.Equal("New", h.Form.btnNewCounter.Text)
            Assert.Equal(1, h.Form.listCounters.Items.Count)
        End Using
    End Sub

    <Fact>
    Public Sub ChangeKeepsThePollTickAndRemoveAsksFirst()
        Using h As New FormHarness()
            h.AddCounter("Meter", "5")
            h.Tick("Meter")
        End Using
        ' A second start, which finds the counter and poll tick saved by the first block.
        Using h As New FormHarness(False)
            h.Form.listCounters.SelectedItem = "Meter"
            h.Click(h.Form.btnChangeCounter)
            Assert.Equal("Confirm", h.Form.btnChangeCounter.Text)
            h.Form.txtCounterID.Text = "0"
            h.Click(h.Form.btnChangeCounter)
            Assert.StartsWith("Invalid counter ID", h.LastMessage())
            h.Form.txtCounterID.Text = "7"
            h.Click(h.Form.btnChangeCounter)
            Assert.StartsWith("Counter changed", h.LastMessage())
            ' The ID becomes 7 and the poll tick set before the restart is kept as Yes.
            Assert.Equal("7|Modbus|Yes", String.Join("|", Counter("Meter").ChildNodes.Cast(Of XmlNode).Select(Function(n) n.InnerText)))
            h.AddCounter("Other", "8")
            ' Adding another counter leaves Meter's poll tick in place.
            Assert.True(h.Form.listPoll.GetItemChecked(h.Form.listPoll.Items.IndexOf("Meter")))

            h.Form.listCounters.SelectedItem = "Meter"
            ' The queued Cancel answers the removal question, so Meter stays in counters.xml.
            h.Answers.Enqueue(DialogResult.Cancel)
            h.Click(h.Form.btnDeleteCounter)
            Assert.StartsWith("Remove the selected counter?", h.LastMessage())
            Assert.NotNull(Counter("Meter"))
            ' Clearing the selection first makes choosing Meter again a real selection change.
            h.Form.listCounters.SelectedIndex = -1
            h.Form.listCounters.SelectedItem = "Meter"
            ' With no answer queued, the removal goes through, from the file and from both lists.
            h.Click(h.Form.btnDeleteCounter)
            Assert.Null(Counter("Meter"))
            Assert.Equal({"Other"}, h.Form.listCounters.Items.Cast(Of String))
            Assert.Equal({"Other"}, h.Form.listPoll.Items.Cast(Of String))
        End Using
    End Sub

    <Fact>
    Public Sub ExportAndImportGoThroughTheChosenFolder()
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "ModbusMasterExport")
        Directory.CreateDirectory(sFolder)
        ' File.Delete does nothing when the file is missing, so only a leftover from an earlier
        ' run is removed and the first import finds no file.
        File.Delete(Path.Combine(sFolder, "counters.xml"))
        Try
            Using h As New FormHarness()
                h.Form.FolderBrowserDialog1.SelectedPath = sFolder
                h.Click(h.Form.btnImport)
                Assert.StartsWith("File counters.xml not found", h.LastMessage())
                h.AddCounter("Meter", "5")
                h.Click(h.Form.btnExport)
                Assert.StartsWith("Counters list exported to" & vbCrLf & sFolder, h.LastMessage())
                Assert.Contains("Meter", File.ReadAllText(Path.Combine(sFolder, "counters.xml")))
                ' Renaming the alias in the exported file shows that import reads the file rather
                ' than keeping the current list.
                File.WriteAllText(Path.Combine(sFolder, "counters.xml"), File.ReadAllText(Path.Combine(sFolder, "counters.xml")).Replace("Meter", "Imported"))
                h.Click(h.Form.btnImport)
                Assert.StartsWith("Counters list imported", h.LastMessage())
                Assert.Equal({"Imported"}, h.Form.listCounters.Items.Cast(Of String))
            End Using
        Finally
            ' Removes the folder even when an assertion fails.
            Directory.Delete(sFolder, True)
        End Try
    End Sub

    <Fact>
    Public Sub ProtocolAndComSettingsAreKeptAcrossStarts()
        Using h As New FormHarness()
            h.AddCounter("Modbus5", "5")
            h.Form.rbtnRs485.Checked = True
            ' The RS485 list starts empty because Modbus5 belongs to the Modbus list. The protocol
            ' choice follows to RS485, with the baud rate box disabled.
            Assert.Empty(h.Form.listCounters.Items)
            Assert.True(h.Form.rbtnProtRs485.Checked)
            Assert.False(h.Form.listCOMBaudRate.Enabled)
            ' An RS485 counter ID may contain letters, as A1 is accepted.
            h.AddCounter("Rs485A", "A1")
            h.Tick("Rs485A")
            h.Form.rbtnModbus.Checked = True
            Assert.Equal({"Modbus5"}, h.Form.listCounters.Items.Cast(Of String))
            h.Tick("Modbus5")
            h.Form.listCOMPort.Text = "COM2"
            h.Form.listCOMBaudRate.Text = "9600"
            h.Form.listCOMParity.Text = "Even"
            h.Form.listCOMStopBits.Text = "2"
            h.Form.rbtnProtModbusAscii.Checked = True
        End Using
        ' The second start restores the Modbus list, ASCII framing, the four COM settings and
        ' Modbus5's poll tick.
        Using h As New FormHarness(False)
            Assert.True(h.Form.rbtnModbus.Checked)
            Assert.True(h.Form.rbtnProtModbusAscii.Checked)
            Assert.Equal({"COM2", "9600", "Even", "2"}, {h.Form.listCOMPort.Text, h.Form.listCOMBaudRate.Text, h.Form.listCOMParity.Text, h.Form.listCOMStopBits.Text})
            Assert.True(h.Form.listPoll.GetItemChecked(0))
            h.Form.rbtnRs485.Checked = True
        End Using
        ' The third start restores RS485 with its own poll list, which holds only Rs485A, still
        ' ticked.
        Using h As New FormHarness(False)
            Assert.True(h.Form.rbtnRs485.Checked)
            Assert.Equal({"Rs485A"}, h.Form.listPoll.Items.Cast(Of String))
            Assert.True(h.Form.listPoll.GetItemChecked(0))
        End Using
    End Sub

End Class
