Imports Microsoft.Win32

Public Class StartTests

    <Fact>
    Public Sub FirstStartWritesTheFilesAndShowsTheUsersLanguage()
        ' The harness cleans the folder first, so settings.xml and counters.xml must be written by
        ' this start alone.
        Using h As New FormHarness()
            Assert.Contains("<protocol>Modbus</protocol>", File.ReadAllText(Path.Combine(FormHarness.Folder, "settings.xml")))
            Assert.Contains("<counters>", File.ReadAllText(Path.Combine(FormHarness.Folder, "counters.xml")))
            Assert.Equal({"Counters", "Communication", "Settings", "Start"}, {h.Form.tabCounters.Text, h.Form.tabCommunication.Text, h.Form.tabSettings.Text, h.Form.btnRead.Text})
            Assert.Equal("COM1", h.Form.listCOMPort.Text)
            Assert.True(h.Form.rbtnProtModbusRTU.Checked)
            ' The tab is selected first because a control on a hidden tab page always reports
            ' Visible as False.
            h.Form.TabControl1.SelectedTab = h.Form.tabSettings
            Assert.False(h.Form.boxTestModbus.Visible)
            Assert.False(h.Form.boxChip.Visible)
            h.Form.TabControl1.SelectedTab = h.Form.tabCommunication
            Assert.False(h.Form.rbtnProtOldRs485.Visible)
        End Using
        ' bClean False keeps the files just written, while it-IT changes the UI language and
        ' production.txt turns on the production controls.
        Using h As New FormHarness(False, "it-IT", True)
            Assert.Equal({"Contatori", "Comunicazione", "Impostazioni", "Avvia"}, {h.Form.tabCounters.Text, h.Form.tabCommunication.Text, h.Form.tabSettings.Text, h.Form.btnRead.Text})
            h.Form.TabControl1.SelectedTab = h.Form.tabSettings
            Assert.True(h.Form.boxTestModbus.Visible)
            Assert.True(h.Form.boxChip.Visible)
            h.Form.TabControl1.SelectedTab = h.Form.tabCommunication
            Assert.True(h.Form.rbtnProtOldRs485.Visible)
            h.Form.TabControl1.SelectedTab = h.Form.tabProduction
            Assert.True(h.Form.boxProduction.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub RegistryKeyMovesTheDataFolderAndShowsTheCustomerLogo()
        Dim sData As String = Path.Combine(Path.GetTempPath(), "ModbusMasterData")
        Directory.CreateDirectory(sData)
        ' Writing under HKLM needs administrator rights.
        Dim myKey As RegistryKey = Registry.LocalMachine.CreateSubKey("Software\\Dordanor\\Modbus Master")
        Try
            myKey.SetValue("Path", sData)
            ' The Customer value decides which logo picture is shown and which is hidden.
            myKey.SetValue("Customer", "Siemens")
            myKey.Close()
            Using h As New FormHarness()
                Assert.True(File.Exists(Path.Combine(sData, "counters.xml")))
                Assert.True(h.Form.picSiemens.Visible)
                Assert.False(h.Form.picDordanor.Visible)
            End Using
        Finally
            ' Deleting the subkey and then the tree also removes the parent key, and the Finally
            ' block runs even when an assertion fails.
            Registry.LocalMachine.DeleteSubKey("Software\\Dordanor\\Modbus Master")
            Registry.LocalMachine.DeleteSubKeyTree("Software\\Dordanor")
            Directory.Delete(sData, True)
        End Try
    End Sub

End Class
