' Manages a list of counters kept in an XML file, polls them over a serial port, stores readings
' to CSV and sends configuration commands to the devices. Counters are added, changed and removed
' through UpdateCountersXml, and FillInCounterLists then reloads the lists from the file. Polling
' runs as a loop: btnRead_Click opens the port and arms myReadingTimer, and each ReadingTimeout
' tick reads one counter from listDisplayReadings at nPollIndex, using the ID that
' listPoll_ItemCheck stored in myHashPoll. The counter panel's mode lives in nCPanelState, which
' SetCPanelControls sets, and the poll tab's run state is carried by the text of btnRead. Each
' command handler opens the port, sets myRMP.Protocol, sends one command and closes the port
' again.
Imports System.Threading
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.Xml
Imports System.Security.Cryptography
Imports System.IO

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region " Button handlers "

    ''' <summary>
    ''' Works in two steps. In the normal state this press only switches the panel to change mode
    ''' with the fields editable. In change mode the same button, now labelled Confirm, validates
    ''' and writes the record. In add mode it does nothing.
    ''' </summary>
    Private Sub btnChange_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnChangeCounter.Click

        If nCPanelState = CPANEL_NEW Then
            SetCPanelControls(CPANEL_CHANGE, True, False, True, True)
        ElseIf nCPanelState = CPANEL_CHANGE Then
            ' Both fields must be filled. The record keeps the alias selected in listCounters,
            ' because that item is passed to UpdateCountersXml both as the lookup key and as the
            ' new ID attribute.
            If (txtAliasName.Text = "") Or (txtCounterID.Text = "") Then
                MsgBox(myMsg.GetString(11), MsgBoxStyle.Critical)
            Else
                'test counter id if protocol = Modbus
                If rbtnModbus.Checked Then
                    ' Every character must be a digit before CInt runs, so text such as "12a" is
                    ' refused here rather than failing the conversion.
                    For i As Integer = 0 To txtCounterID.Text.Length - 1
                        If Not (Char.IsNumber(txtCounterID.Text.Chars(i))) Then
                            MsgBox(myMsg.GetString(4), MsgBoxStyle.Critical)
                            Return
                        End If
                    Next
                    ' A Modbus address must lie in 1..254. "000" gives 0 and "255" gives 255, and
                    ' both are refused; "017" passes as 17 and is written as typed, leading zeros
                    ' included.
                    If CInt(txtCounterID.Text) = 0 Or CInt(txtCounterID.Text) > 254 Then
                        MsgBox(myMsg.GetString(4), MsgBoxStyle.Critical)
                        Return
                    End If
                End If
                'update xml
                If Not UpdateCountersXml(XML_CHANGE, CType(listCounters.SelectedItem, String), txtCounterID.Text, rbtnRs485.Checked, sCounterPoll) Then
                    ' Every False result from UpdateCountersXml has already shown its own message,
                    ' so the panel stays in change mode for another try or a cancel.
                    Return
                End If
                MsgBox(myMsg.GetString(10), MsgBoxStyle.Information)
                ' The panel goes back to the normal state only after a successful write.
                CleanUpCounterPage()
                Call SetCPanelControls(CPANEL_NEW, False, True, False, False)
                'Read COnfiguration file for maybe poll tab updates
                FillInCounterLists()
            End If
        End If

    End Sub
    ''' <summary>
    ''' In the normal state this removes the selected counter after confirmation. In add or change
    ''' mode the button reads Cancel or Remove, and only the reset at the end runs, which abandons
    ''' the edit.
    ''' </summary>
    Private Sub btnDeleteCounter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDeleteCounter.Click

        If nCPanelState = CPANEL_NEW Then
            ' Choosing Cancel skips the removal, but the reset below still runs.
            If vbOK = MsgBox(myMsg.GetString(14), MsgBoxStyle.Information + MsgBoxStyle.OkCancel) Then
                'update xml
                If Not UpdateCountersXml(XML_REMOVE, CType(listCounters.SelectedItem, String), "", rbtnRs485.Checked, "") Then
                    ' The file is changed first. If that fails, the lists still hold the counter,
                    ' so the screen and the file stay in step.
                    Return
                End If
                'poll tab:
                listPoll.Items.Remove(listCounters.SelectedItem)
                ' The counter is in myHashPoll only if it was ticked for polling. In that case it
                ' is also dropped from the readings list, and the read button is disabled when no
                ' counter is left to poll.
                If myHashPoll.ContainsKey(listCounters.SelectedItem) Then
                    myHashPoll.Remove(listCounters.SelectedItem)
                    If myHashPoll.Count = 0 Then btnRead.Enabled = False
                    listDisplayReadings.Items.Remove(listCounters.SelectedItem)
                    ' If the removed counter was the one on show, the combo text falls back to the
                    ' select prompt.
                    If listDisplayReadings.Text = listCounters.SelectedItem Then
                        listDisplayReadings.Text = myMsg.sSelect
                        listDisplayReadings.Refresh()
                    End If
                End If

                'change listCounters
                listCounters.Items.Remove(listCounters.SelectedItem)
                FillInCounterLists()
            End If
        End If
        ' Runs in every state, so it also ends add and change mode.
        SetCPanelControls(CPANEL_NEW, False, True, False, False)
        CleanUpCounterPage()

    End Sub
    ''' <summary>
    ''' Copies the active counters file into a chosen folder as counters.xml and overwrites any copy
    ''' already there.
    ''' </summary>
    Private Sub btnExport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExport.Click

        Dim retFolder As DialogResult = Me.FolderBrowserDialog1.ShowDialog
        If retFolder = Windows.Forms.DialogResult.OK Then
            Dim selPath As String = Me.FolderBrowserDialog1.SelectedPath
            File.Copy(CountersXml, selPath & "\counters.xml", True)
            ' Setting the attributes to Normal leaves the copy writable even if File.Copy carried
            ' over a read-only flag from the source.
            File.SetAttributes(selPath & "\counters.xml", FileAttributes.Normal)
            MsgBox(myMsg.GetString(15) & vbNewLine & selPath, MsgBoxStyle.Information)
        End If

    End Sub
    Private Sub btnImport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnImport.Click

        Dim retFolder As DialogResult = Me.FolderBrowserDialog1.ShowDialog
        If retFolder = Windows.Forms.DialogResult.OK Then
            Dim selPath As String = Me.FolderBrowserDialog1.SelectedPath
            ' Import needs a file named exactly counters.xml in the chosen folder. It replaces the
            ' active file as a whole, and the lists are then reloaded from it.
            If File.Exists(selPath & "\counters.xml") Then
                File.Copy(selPath & "\counters.xml", CountersXml, True)
                File.SetAttributes(CountersXml, FileAttributes.Normal)
                MsgBox(myMsg.GetString(16), MsgBoxStyle.Information)
                Call FillInCounterLists()
                Call CleanUpCounterPage()
            Else
                MsgBox(myMsg.GetString(17), MsgBoxStyle.Information)
            End If
        End If

    End Sub
    ''' <summary>
    ''' Uses the same two-step pattern as btnChange_Click. The first press enters add mode with
    ''' empty fields; the second press, labelled Add, validates and appends the record.
    ''' </summary>
    Private Sub btnNewCounter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNewCounter.Click

        If nCPanelState = CPANEL_NEW Then
            SetCPanelControls(CPANEL_ADD, True, True, True, False)
            CleanUpCounterPage()
            If rbtnModbus.Checked Then
                ' For Modbus the ID field is prefilled with "001" as a starting address.
                txtCounterID.Text = "001"
            End If
        Else 'nCPanelState = add
            If (txtAliasName.Text = "") Or (txtCounterID.Text = "") Then
                MsgBox(myMsg.GetString(11), MsgBoxStyle.Critical)
            Else
                If rbtnModbus.Checked Then
                    ' Modbus addresses are checked by myRMP here, not by the inline digit and
                    ' 1..254 test used in btnChange_Click.
                    If Not myRMP.CheckModbusAddress(txtCounterID.Text) Then
                        MsgBox(myRMP.GetErrorMessage, MsgBoxStyle.Critical)
                        Return
                    End If
                End If
                'update xml
                If Not UpdateCountersXml(XML_ADD, txtAliasName.Text, txtCounterID.Text, rbtnRs485.Checked, "No") Then
                    ' A duplicate alias or a file error has already been reported, and the panel
                    ' stays in add mode.
                    Return
                End If
                MsgBox(myMsg.GetString(13), MsgBoxStyle.Information)
                Call CleanUpCounterPage()
                Call SetCPanelControls(CPANEL_NEW, False, True, False, False)
                'Read COnfiguration file for better Tab updating
                FillInCounterLists()
                ' The poll list is refilled too, so the new counter can be ticked for polling at
                ' once.
                FillInPollList()
            End If
        End If

    End Sub
    ''' <summary>
    ''' Shows the select prompt in listCounters and empties both fields, leaving the panel state to
    ''' the caller.
    ''' </summary>
    Private Sub CleanUpCounterPage()

        'used both in btnDeleteCounter_Click and btnChange_Click
        listCounters.Text = myMsg.sSelect
        txtAliasName.Text = ""
        txtCounterID.Text = ""

    End Sub
    ''' <summary>
    ''' Selecting a counter loads its record into the panel and enables remove and change. The alias
    ''' shown is the list item itself.
    ''' </summary>
    Private Sub listCounters_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles listCounters.SelectedIndexChanged

        txtAliasName.Text = CType(listCounters.SelectedItem, String)
        ' sCounterPoll, passed here, is the value btnChange_Click later passes back, so a change
        ' keeps the counter's poll flag.
        GetCounterRecord(CType(listCounters.SelectedItem, String), txtCounterID.Text, sCounterType, sCounterPoll)
        Call SetCPanelControls(CPANEL_NEW, False, True, True, True)

    End Sub
    ''' <summary>
    ''' The normal state (NEW) labels the buttons New, Remove and Change. ADD labels them Add,
    ''' Cancel and Change, and CHANGE labels them New, Remove and Confirm. Each caller chooses the
    ''' Enabled flags itself.
    ''' </summary>
    Private Sub SetCPanelControls(ByVal nState As Integer, ByVal bFieldsState As Boolean, ByVal bAddState As Boolean, _
                                  ByVal bRemoveState As Boolean, ByVal bChangeState As Boolean)
        'This is to avoid user modifications in counters panel when one function is performed

        lblAliasName.Enabled = bFieldsState
        lblCounterID.Enabled = bFieldsState
        txtAliasName.Enabled = bFieldsState
        txtCounterID.Enabled = bFieldsState
        btnNewCounter.Enabled = bAddState
        btnDeleteCounter.Enabled = bRemoveState
        btnChangeCounter.Enabled = bChangeState
        ' The New, Remove and Change handlers branch on nCPanelState, so it is set here together
        ' with the labels.
        nCPanelState = nState
        If nState = CPANEL_ADD Then
            btnNewCounter.Text = myMsg.btnAdd
            btnDeleteCounter.Text = myMsg.btnCancel
            btnChangeCounter.Text = myMsg.btnChange
        ElseIf nState = CPANEL_CHANGE Then
            btnNewCounter.Text = myMsg.btnNew
            btnDeleteCounter.Text = myMsg.btnRemove
            btnChangeCounter.Text = myMsg.btnConfirm
        Else
            btnNewCounter.Text = myMsg.btnNew
            btnDeleteCounter.Text = myMsg.btnRemove
            btnChangeCounter.Text = myMsg.btnChange
        End If

    End Sub
    ''' <summary>
    ''' Loads the counters file, applies one action and saves it. REMOVE deletes the counter element
    ''' whose ID attribute equals sAlias. CHANGE deletes it and appends a rebuilt one, so a changed
    ''' counter moves to the end of the file. ADD refuses an alias already present, then appends.
    ''' Returns True only after Save.
    ''' </summary>
    Private Function UpdateCountersXml(ByVal nAction As Integer, ByVal sAlias As String, ByVal sID As String, ByVal bRs485 As Boolean, ByVal sPoll As String) As Boolean

        Dim Doc As New XmlDocument
        Dim root, node As XmlNode
        Dim element, innerElement As XmlElement
        Dim attr As XmlNode
        Dim sNameSpace As String

        Try
            ' When CheckCountersXml is False, nothing is loaded and the code falls through to the
            ' generic error message below.
            If CheckCountersXml() Then
                Doc.Load(CountersXml)
                root = Doc.DocumentElement
                'remove both for update and remove
                If nAction = XML_REMOVE Or nAction = XML_CHANGE Then
                    node = Nothing
                    ' Only counter elements directly under the root are searched, and the first
                    ' match wins.
                    For Each counterNode As XmlNode In root.SelectNodes("counter")
                        If counterNode.Attributes("ID") IsNot Nothing AndAlso counterNode.Attributes("ID").Value = sAlias Then
                            node = counterNode
                            Exit For
                        End If
                    Next
                    ' If no element matched, node is still Nothing. RemoveChild then throws, and
                    ' the Catch leads to the error message with the file left unsaved.
                    root.RemoveChild(node)
                End If

                'only for add action
                If nAction = XML_ADD Then
                    For Each node In root.ChildNodes
                        ' The check compares the first attribute of each child with sAlias. A
                        ' match shows message 12 and returns before anything is saved.
                        If node.Attributes(0).Value = sAlias Then
                            MsgBox(myMsg.GetString(12), MsgBoxStyle.Critical)
                            Return False
                        End If
                    Next
                End If

                If nAction = XML_CHANGE Or nAction = XML_ADD Then
                    element = Doc.CreateElement("counter")
                    root.AppendChild(element)
                    sNameSpace = element.GetNamespaceOfPrefix("ID")
                    attr = Doc.CreateNode(XmlNodeType.Attribute, "ID", sNameSpace)
                    attr.Value = sAlias
                    element.Attributes.SetNamedItem(attr)
                    innerElement = Doc.CreateElement("id")
                    innerElement.InnerXml = sID
                    element.AppendChild(innerElement)
                    innerElement = Doc.CreateElement("type")
                    ' The type written follows bRs485: "Rs485" when True and "Modbus" otherwise.
                    If bRs485 Then
                        innerElement.InnerXml = "Rs485"
                    Else
                        innerElement.InnerXml = "Modbus"
                    End If
                    element.AppendChild(innerElement)
                    innerElement = Doc.CreateElement("poll")
                    ' A new counter is always written with poll "No", whatever sPoll holds.
                    If nAction = XML_ADD Then
                        innerElement.InnerXml = "No"
                        'in modify mode I must take the same poll status of counter before 
                    Else
                        innerElement.InnerXml = sPoll
                    End If
                    element.AppendChild(innerElement)
                End If

                ' The file is saved once, after all the edits, so a failure at any earlier step
                ' leaves it unchanged.
                Doc.Save(CountersXml)
                Return True
            End If

        Catch e As Exception
            'nothing to do
        End Try

        ' Reached when CheckCountersXml is False or any step threw, including a counter missing in
        ' REMOVE or CHANGE.
        MsgBox(myMsg.GetString(9), MsgBoxStyle.Critical)
        Return False

    End Function
    ''' <summary>
    ''' Toggles polling. The text of btnRead tells whether this press starts or stops, and
    ''' SetComPanelControls swaps that text.
    ''' </summary>
    Private Sub btnRead_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRead.Click

        Dim sCounter As String

        ' sCounter is the counter due at the next poll; it is used for the storage file check
        ' below. A counter unticked or removed since the last poll can leave the index past the
        ' list's end; polling then starts again from the first counter.
        If nPollIndex >= listDisplayReadings.Items.Count Then nPollIndex = 0
        sCounter = CType(listDisplayReadings.Items(nPollIndex), String)
        ' The timeout must be all digits and between 1 and 3600 seconds. An empty field passes the
        ' loop and is caught by the test that follows.
        For j As Integer = 0 To txtPollTimeout.Text.Length - 1
            If Not (Char.IsNumber(txtPollTimeout.Text.Chars(j))) Then
                MsgBox(myMsg.GetString(20), MsgBoxStyle.Critical)
                Return
            End If
        Next
        If txtPollTimeout.Text = "" OrElse CInt(txtPollTimeout.Text) = 0 OrElse CInt(txtPollTimeout.Text) > 3600 Then
            MsgBox(myMsg.GetString(20), MsgBoxStyle.Critical)
            Return
        End If
        If myHashPoll.Count = 0 Then
            MsgBox(myMsg.GetString(5), MsgBoxStyle.Information)
            Return
        End If

        '**********************************************************************************************
        'If storage mechanism is running, it avoids to switch to a POLLING HALT IF A CALLING ERROR OCCUR
        '**********************************************************************************************
        If btnRead.Text = myMsg.btnStart Then
            If bStorageActive Then
                ' Starting is refused while storage is on and RetStoreFileIsOpen reports the
                ' storage file of the next counter as open.
                If RetStoreFileIsOpen(sCounter) Then
                    MsgBox(myMsg.GetString(32), MsgBoxStyle.Information)
                    Return
                End If
            End If
        End If
        '**********************************************************************************************

        If btnRead.Text = myMsg.btnStart Then
            lblComState.Text = ""
            TabControl1.Refresh()
            ' The port is opened from the port index and the baud, parity and stop-bit texts. On
            ' failure only the status label shows the error, and the settings stay unlocked.
            If myRMP.OpenComPort(listCOMPort.SelectedIndex, listCOMBaudRate.Text, listCOMParity.Text, listCOMStopBits.Text) Then
                Call SetComPanelControls(False)
                ' The protocol comes from the poll tab radios; any choice other than the first
                ' three means MODBUS_ASCII.
                If rbtnProtRs485.Checked Then
                    myRMP.Protocol = Rs485_Modbus_Protocol.Protocols.RS485
                ElseIf rbtnProtOldRs485.Checked Then
                    myRMP.Protocol = Rs485_Modbus_Protocol.Protocols.OLD_RS485
                ElseIf rbtnProtModbusRTU.Checked Then
                    myRMP.Protocol = Rs485_Modbus_Protocol.Protocols.MODBUS_RTU
                Else
                    myRMP.Protocol = Rs485_Modbus_Protocol.Protocols.MODBUS_ASCII
                End If

                ' The first tick comes after 50 ms, so the first counter is read almost at once.
                ' ReadingTimeout then sets the real interval.
                myReadingTimer.Interval = 50
                myReadingTimer.Enabled = True
                lblCurCounter.Text = myMsg.lblCurCounter
            Else
                lblComState.Text = myRMP.GetErrorMessage
            End If
        Else
            ' Stopping halts the timer, unlocks the settings and closes the port.
            myReadingTimer.Enabled = False
            Call SetComPanelControls(True)
            myRMP.CloseComPort()
        End If

    End Sub
    ''' <summary>
    ''' WinForms raises ItemCheck before the check state changes, so GetItemChecked still returns
    ''' the old state; unchecked means the item is being ticked. The handler acts on the selected
    ''' item, not on e.Index.
    ''' </summary>
    Private Sub listPoll_ItemCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemCheckEventArgs) Handles listPoll.ItemCheck

        If listPoll.SelectedIndex = -1 Then Return
        If Not listPoll.GetItemChecked(listPoll.SelectedIndex) Then
            ' The value stored for each alias is its counter ID from myHashCounters, which
            ' ReadingTimeout passes to myRMP.Poll.
            myHashPoll.Add(listPoll.SelectedItem, myHashCounters.Item(listPoll.SelectedItem))
            listDisplayReadings.Items.Add(listPoll.SelectedItem)
            btnRead.Enabled = True
        Else
            ' Unticking undoes the poll side in the same way that btnDeleteCounter_Click does for
            ' a removed counter.
            myHashPoll.Remove(listPoll.SelectedItem)
            If myHashPoll.Count = 0 Then btnRead.Enabled = False
            listDisplayReadings.Items.Remove(listPoll.SelectedItem)
            If listDisplayReadings.Text = listPoll.SelectedItem Then
                listDisplayReadings.Text = myMsg.sSelect
                listDisplayReadings.Refresh()
            End If
        End If

    End Sub
    ''' <summary>
    ''' Each tick polls one counter and then advances nPollIndex round-robin; with 3 counters the
    ''' order is 0, 1, 2, 0. The timer is re-armed at the end with the timeout in milliseconds, e.g.
    ''' 5 becomes 5000. An index left past the end by a counter removed while polling goes back to 0.
    ''' </summary>
    Private Sub ReadingTimeout(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)

        Dim sCounter As String
        Dim sCounterID As String
        Dim nCounter, nTypeCounter, nCounts As Integer
        Dim sLineForFile As String = Nothing

        If nPollIndex >= listDisplayReadings.Items.Count Then nPollIndex = 0
        sCounter = CType(listDisplayReadings.Items(nPollIndex), String)
        ' The ID is taken from myHashPoll, so only ticked counters can be polled.
        sCounterID = CType(myHashPoll(sCounter), String)
        ' The read button is off during the poll and is turned back on after it, whatever the
        ' outcome.
        btnRead.Enabled = False
        If myRMP.Poll(sCounterID) Then
            lblComState.Text = ""
            TabControl1.Refresh()
            nTypeCounter = myRMP.CounterType
            nCounts = myRMP.RecordCount
            ' A poll that succeeds but returns no records shows the protocol error text and stores
            ' nothing.
            If nCounts > 0 Then
                lblCurCounter.Text = myMsg.lblCurCounter & sCounter & " - " & myRMP.GetCounterTypeString()
                lstReadings.Items.Clear()
                For nCounter = 0 To nCounts - 1
                    Dim sTempCnt, sTemp As String
                    sTempCnt = myRMP.GetValue(nCounter)
                    ' The displayed line is the quantity followed by the value; only the value
                    ' goes to the file.
                    sTemp = myRMP.GetQuantity(nCounter) & sTempCnt
                    If bStorageActive Then
                        If rbtnComma.Checked Then
                            ' The decimal mark is matched to the chosen CSV option: with comma,
                            ' "12.5" becomes "12,5", otherwise "12,5" becomes "12.5". Each value
                            ' ends with ";", so three values give "a;b;c;".
                            sTempCnt = sTempCnt.Replace(".", ",")
                        Else
                            sTempCnt = sTempCnt.Replace(",", ".")
                        End If
                        sLineForFile = sLineForFile & sTempCnt & ";"
                    End If
                    lstReadings.Items.Add(sTemp)
                    ' Selecting the line just added keeps the newest reading in view.
                    lstReadings.SetSelected(lstReadings.Items.Count - 1, True)
                Next

                'write at interval (or read at interval) Sono due strategie...
                If bStorageActive Then
                    If bStorageWithTimer Then

                        'Stop timer Check.....
                        Dim StopTime As Long = DateDiff(DateInterval.Second, pickerStopTime.Value, Now)
                        ' StopTime counts the seconds from the stop time to now, so it stays
                        ' negative until the stop time is reached.
                        If StopTime < 0 Then
                            'Store timer management
                            StopTime = DateDiff(DateInterval.Second, CDate(myHashStorage.Item(sCounter)), Now)
                            ' Stores when at least txtSeconds have passed since this counter's
                            ' last stored stamp. With the last stamp at 10:00:00, txtSeconds 60
                            ' and now 10:01:05, the gap is 65, so a line is written and the stamp
                            ' becomes 10:01:05.
                            If StopTime >= CDbl(txtSeconds.Text) Then
                                StoreCsv(sLineForFile, sCounter)
                                If (myHashStorage.ContainsKey(sCounter)) Then
                                    myHashStorage.Item(sCounter) = Now
                                Else
                                    myHashStorage.Add(sCounter, Now)
                                End If
                            End If
                        Else
                            ' Once past the stop time, storage ends with the same flags and
                            ' controls that btnStop_Click resets.
                            bStorageActive = False
                            bStorageWithTimer = False
                            btnStart.Enabled = True
                            btnStop.Enabled = False
                            chkAdvancedStorage.Enabled = True
                            lblStorageState.Text = myMsg.sStorageInactive
                        End If
                    Else
                        'Store on every reading
                        StoreCsv(sLineForFile, sCounter)
                    End If
                End If
            Else

                lblComState.Text = myRMP.GetErrorMessage
            End If
        Else
            ' NO_ANSWER also sets the status to "No Answer"; every failure shows the protocol
            ' error text.
            If myRMP.ErrorCode = Rs485_Modbus_Protocol.ErrCodes.NO_ANSWER Then
                UpdateStatus("No Answer")
                lblComState.Text = myRMP.GetErrorMessage
            Else
                lblComState.Text = myRMP.GetErrorMessage
            End If
        End If
        btnRead.Enabled = True
        myReadingTimer.Interval = CInt(txtPollTimeout.Text) * 1000
        myReadingTimer.Enabled = True
        If nPollIndex = listDisplayReadings.Items.Count - 1 Then
            nPollIndex = 0
        Else
            nPollIndex += 1
        End If
    End Sub
    ''' <summary>
    ''' False locks the communication settings, the poll list and the settings tab while polling
    ''' runs, and True unlocks them. Both also flip btnRead between its start and stop labels, which
    ''' btnRead_Click reads as the run state.
    ''' </summary>
    Private Sub SetComPanelControls(ByVal bEnable As Boolean)

        If bEnable Then
            boxPCCom.Enabled = True
            lblProtocol.Enabled = True
            ' Unlocking enables only the protocol options that fit the counter type: RS485 alone,
            ' or the two Modbus variants.
            If rbtnRs485.Checked Then
                rbtnProtRs485.Enabled = True
            Else
                rbtnProtModbusRTU.Enabled = True
                rbtnProtModbusAscii.Enabled = True
            End If
            lblPollTimeout.Enabled = True
            txtPollTimeout.Enabled = True
            lblSecs.Enabled = True
            lblPollList.Enabled = True
            listPoll.Enabled = True
            btnRead.Text = myMsg.btnStart
            tabSettings.Enabled = True
        Else
            boxPCCom.Enabled = False
            lblProtocol.Enabled = False
            rbtnProtRs485.Enabled = False
            rbtnProtModbusRTU.Enabled = False
            rbtnProtModbusAscii.Enabled = False
            lblPollTimeout.Enabled = False
            txtPollTimeout.Enabled = False
            lblSecs.Enabled = False
            lblPollList.Enabled = False
            listPoll.Enabled = False
            btnRead.Text = myMsg.btnStop
            tabSettings.Enabled = False
        End If

    End Sub
    ''' <summary>
    ''' After confirmation, changes a chip's interface protocol with the CONFIG protocol. The port
    ''' is opened and closed around this one command.
    ''' </summary>
    Private Sub btnChip_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnChip.Click

        If vbOK = MsgBox(myMsg.GetString(26), MsgBoxStyle.Question + MsgBoxStyle.OkCancel) Then
            Cursor.Current = Cursors.WaitCursor
            TabControl1.Refresh()
            If myRMP.OpenComPort(listCOMPort.SelectedIndex, listCOMBaudRate.Text, listCOMParity.Text, listCOMStopBits.Text) Then
                myRMP.Protocol = Rs485_Modbus_Protocol.Protocols.CONFIG
                If myRMP.ChangeInterfaceProtocol(rbtnChipRs485.Checked) Then
                    ' The counter is the one chosen in the command list. On success it is removed
                    ' from the poll list, the poll table, the readings list and the counters file.
                    ' The command boxes are then disabled until another counter is chosen.
                    Dim sCounterAlias As String = listCmdCounters.Text

                    'Maybe was in the poll list
                    listPoll.Items.Remove(sCounterAlias)
                    If myHashPoll.ContainsKey(sCounterAlias) Then
                        myHashPoll.Remove(sCounterAlias)
                        If myHashPoll.Count = 0 Then btnRead.Enabled = False
                    End If
                    'Update Poll Readings List
                    If listDisplayReadings.Text = sCounterAlias Then
                        listDisplayReadings.Text = myMsg.sSelect
                        listDisplayReadings.Refresh()
                    End If
                    listDisplayReadings.Items.Remove(sCounterAlias)
                    'Update Counter List
                    UpdateCountersXml(XML_REMOVE, sCounterAlias, "", rbtnChipRs485.Checked, "")
                    'USe the same mechanism used at startup to initialize the counter
                    Call FillInCounterLists()
                    'Disable the Set Modbus Address Panel
                    boxSetModbus.Enabled = False
                    'Disable the Energy panel field
                    boxEnergy.Enabled = False
                    'disable chip panel
                    boxChip.Enabled = False
                    MsgBox(myMsg.GetString(28), MsgBoxStyle.Information)
                    '**********************************************
                Else
                    MsgBox(myRMP.GetErrorMessage, MsgBoxStyle.Critical)
                End If
                ' The port is closed whether the command succeeded or failed.
                myRMP.CloseComPort()
            Else
                MsgBox(myRMP.GetErrorMessage, MsgBoxStyle.Critical)
            End If
            Cursor.Current = Cursors.Default
        End If

    End Sub
    ''' <summary>
    ''' After confirmation, sends a product configuration made of type, protocol, watchdog and
    ''' dynamic-protocol flag.
    ''' </summary>
    Private Sub btnProdConfigura_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnProdConfigura.Click

        If vbOK = MsgBox(myMsg.GetString(27), MsgBoxStyle.Question + MsgBoxStyle.OkCancel) Then
            Cursor.Current = Cursors.WaitCursor
            TabControl1.Refresh()
            ' The watchdog must be all digits and at most 999; unlike the poll timeout, 0 is
            ' accepted.
            For i As Integer = 0 To txtProdWatchDog.Text.Length - 1
                If Not (Char.IsNumber(txtProdWatchDog.Text.Chars(i))) Then
                    MsgBox(myMsg.GetString(20), MsgBoxStyle.Critical)
                    Return
                End If
            Next
            If txtProdWatchDog.Text = "" OrElse CInt(txtProdWatchDog.Text) > 999 Then
                MsgBox(myMsg.GetString(20), MsgBoxStyle.Critical)
                Return
            End If

            If myRMP.OpenComPort(listCOMPort.SelectedIndex, listCOMBaudRate.Text, listCOMParity.Text, listCOMStopBits.Text) Then
                myRMP.Protocol = Rs485_Modbus_Protocol.Protocols.CONFIG
                If myRMP.ProductConfiguration(listProdTipo.Text, listProdProtocollo.Text, txtProdWatchDog.Text, chkProdProtocolloDinamico.Checked) Then
                    MsgBox(myMsg.GetString(8), MsgBoxStyle.Information)
                Else
                    MsgBox(myRMP.GetErrorMessage, MsgBoxStyle.Critical)
                End If
                myRMP.CloseComPort()
            Else
                MsgBox(myRMP.GetErrorMessage, MsgBoxStyle.Critical)
            End If
            Cursor.Current = Cursors.Default
        End If

    End Sub
    ''' <summary>
    ''' After confirmation and an address check, sends the Modbus settings through SendCommand,
    ''' which shows message 35 on success.
    ''' </summary>
    Private Sub btnSetSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSetSend.Click

        If vbOK = MsgBox(myMsg.GetString(34), MsgBoxStyle.Question + MsgBoxStyle.OkCancel) Then
            If Not myRMP.CheckModbusAddress(txtSetAddress.Text) Then
                MsgBox(myRMP.GetErrorMessage, MsgBoxStyle.Critical)
                Return
            End If
            ' The lambda reads the form fields only when SendCommand calls it, after the port is
            ' open and CONFIG is set.
            SendCommand(Rs485_Modbus_Protocol.Protocols.CONFIG, Function() myRMP.SendModbusConfiguration(rbtnSetModbusRTU.Checked, _
                txtSetAddress.Text, listSetSpeed.Text, listSetParity.Text, listSetStop.Text), 35)
        End If

    End Sub
    ''' <summary>
    ''' Opens the port, sets the protocol, runs the command and shows its message (nMessage when it
    ''' succeeds), then closes the port.
    ''' </summary>
    Private Sub SendCommand(ByVal nProtocol As Rs485_Modbus_Protocol.Protocols, ByVal myCommand As Func(Of Boolean), ByVal nMessage As Integer)

        Cursor.Current = Cursors.WaitCursor
        TabControl1.Refresh()
        If myRMP.OpenComPort(listCOMPort.SelectedIndex, listCOMBaudRate.Text, listCOMParity.Text, listCOMStopBits.Text) Then
            myRMP.Protocol = nProtocol
            If myCommand() Then
                MsgBox(myMsg.GetString(nMessage), MsgBoxStyle.Information)
            Else
                MsgBox(myRMP.GetErrorMessage, MsgBoxStyle.Critical)
            End If
            ' The port is closed after either result. When opening fails there is nothing to
            ' close, so only the error is shown.
            myRMP.CloseComPort()
        Else
            MsgBox(myRMP.GetErrorMessage, MsgBoxStyle.Critical)
        End If
        Cursor.Current = Cursors.Default

    End Sub
    ''' <summary>
    ''' The chosen counter's ID under the label of the current protocol; the command boxes that fit
    ''' it are enabled.
    ''' </summary>
    Private Sub listCmdCounters_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles listCmdCounters.SelectedIndexChanged

        ' With no selection (-1), the label and boxes are left as they are.
        If listCmdCounters.SelectedIndex = -1 Then Return
        ' IIf picks the label by counter type; a Modbus counter with address 5 shows the address
        ' label followed by ": 5".
        lblSettingsID.Text = IIf(rbtnRs485.Checked, myMsg.sCounterID, myMsg.sModbusAddress) & ": " & CStr(myHashCounters.Item(listCmdCounters.SelectedItem))
        boxEnergy.Enabled = True
        boxChip.Enabled = True
        ' Setting a Modbus address is offered only for Modbus counters.
        boxSetModbus.Enabled = rbtnModbus.Checked

    End Sub
    Private Sub chkEnergy_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkActive.CheckedChanged, chkReactive.CheckedChanged

        ' Reset needs at least one energy kind ticked; btnResetEnergy_Click passes both flags on
        ' to the counter.
        btnResetEnergy.Enabled = chkActive.Checked Or chkReactive.Checked

    End Sub
    Private Sub DiagCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DiagCopy.Click

        CopyList(lstStatus)

    End Sub
    Private Sub ReadingsCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ReadingsCopy.Click

        CopyList(lstReadings)

    End Sub
    ''' <summary>
    ''' Puts the lines of the list on the clipboard, one per line; an empty list leaves it as it is.
    ''' </summary>
    Private Sub CopyList(ByVal myList As ListBox)

        Dim sb As New System.Text.StringBuilder
        ' Each item is read as a String, and each becomes one line of the clipboard text.
        For Each sLine As String In myList.Items
            sb.AppendLine(sLine)
        Next
        If sb.Length > 0 Then Clipboard.SetText(sb.ToString())

    End Sub
    ''' <summary>
    ''' Storage of the readings to CSV: at once on every reading, or with the advanced settings every
    ''' txtSeconds seconds from the start time (StorageTimeout) to the stop time (ReadingTimeout).
    ''' </summary>
    Private Sub btnStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStart.Click

        ' Advanced storage needs a seconds value of 1..3600 and a stop time later than both the
        ' start time and now; a start of 08:00 with a stop of 07:30 is refused.
        If chkAdvancedStorage.Checked Then
            For j As Integer = 0 To txtSeconds.Text.Length - 1
                If Not (Char.IsNumber(txtSeconds.Text.Chars(j))) Then
                    MsgBox(myMsg.GetString(20), MsgBoxStyle.Critical)
                    Return
                End If
            Next
            If txtSeconds.Text = "" OrElse CInt(txtSeconds.Text) = 0 OrElse CInt(txtSeconds.Text) > 3600 Then
                MsgBox(myMsg.GetString(20), MsgBoxStyle.Critical)
                Return
            End If
            If pickerStopTime.Value <= pickerStartTime.Value Or pickerStopTime.Value <= Now Then
                MsgBox(myMsg.GetString(33), MsgBoxStyle.Critical)
                Return
            End If
            ' bStorageActive is not set in this branch, and ReadingTimeout stores only while it is
            ' True.
            bStorageWithTimer = True
            ' Clearing myHashStorage forgets every counter's last stored stamp.
            myHashStorage.Clear()
            myStorageTimer.Start()
            ' StorageTimeout runs once straight away with Nothing arguments instead of waiting for
            ' the first timer tick.
            StorageTimeout(Nothing, Nothing)
        Else
            bStorageActive = True
            lblStorageState.Text = myMsg.sStorageActive
        End If
        ' Start and the mode box stay locked until Stop is pressed or ReadingTimeout passes the
        ' stop time.
        btnStart.Enabled = False
        btnStop.Enabled = True
        chkAdvancedStorage.Enabled = False

    End Sub
    ''' <summary>
    ''' Ends storage of either kind, while polling goes on.
    ''' </summary>
    Private Sub btnStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStop.Click

        myStorageTimer.Stop()
        bStorageActive = False
        bStorageWithTimer = False
        btnStart.Enabled = True
        btnStop.Enabled = False
        chkAdvancedStorage.Enabled = True
        lblStorageState.Text = myMsg.sStorageInactive

    End Sub
    Private Sub chkAdvancedStorage_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkAdvancedStorage.CheckedChanged

        ' The six advanced-storage controls follow the check box.
        For Each myControl As Control In New Control() {lblStartStorage, pickerStartTime, lblStopStorage, pickerStopTime, lblStorageTimeout, txtSeconds}
            myControl.Enabled = chkAdvancedStorage.Checked
        Next

    End Sub
    ''' <summary>
    ''' After confirmation, resets the energy counters of the counter chosen in the command list.
    ''' </summary>
    Private Sub btnResetEnergy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnResetEnergy.Click

        If vbOK = MsgBox(myMsg.GetString(22), MsgBoxStyle.Question + MsgBoxStyle.OkCancel) Then
            Cursor.Current = Cursors.WaitCursor
            TabControl1.Refresh()
            If myRMP.OpenComPort(listCOMPort.SelectedIndex, listCOMBaudRate.Text, listCOMParity.Text, listCOMStopBits.Text) Then
                ' The counter's ID is looked up by the alias chosen in the command list; the bus
                ' protocol comes from the command tab options, not from the poll tab.
                Dim sCounterID As String = CStr(myHashCounters.Item(listCmdCounters.Text))
                If rbtnCountersRs485.Checked Then
                    myRMP.Protocol = Rs485_Modbus_Protocol.Protocols.RS485
                ElseIf rbtnCountersModbusRTU.Checked Then
                    myRMP.Protocol = Rs485_Modbus_Protocol.Protocols.MODBUS_RTU
                Else
                    myRMP.Protocol = Rs485_Modbus_Protocol.Protocols.MODBUS_ASCII
                End If

                ' chkActive and chkReactive choose what is reset; chkEnergy_CheckedChanged enables
                ' this button only when at least one is ticked.
                If myRMP.ResetEnergyCounters(sCounterID, chkActive.Checked, chkReactive.Checked) Then
                    MsgBox(myMsg.GetString(1), MsgBoxStyle.Information)
                Else
                    MsgBox(myRMP.GetErrorMessage, MsgBoxStyle.Critical)
                End If
                ' The port is closed after either result.
                myRMP.CloseComPort()
            Else
                MsgBox(myRMP.GetErrorMessage, MsgBoxStyle.Critical)
            End If
            Cursor.Current = Cursors.Default
        End If

    End Sub


#End Region


End Class
