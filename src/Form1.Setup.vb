' Sets up the main window, keeps its settings and drives the counter lists. On load it picks the
' data folder from the registry or the startup folder, creates a default settings.xml and an empty
' counters.xml where they are missing, sets the localized labels, restores the settings and builds
' one CSV header per counter type. The Rs485 and Modbus radio handlers save the poll flags of the
' protocol being left, then rebuild myHashPoll, myHashCounters and the lists from counters.xml.
' Closing writes both files back. Traffic reported by myRMP goes to the status list, and readings
' are appended to one CSV file per counter.
Imports Rs485_Modbus_Protocol.SerialPorts
Imports System.Timers
Imports System.ComponentModel
Imports System.Threading
Imports Microsoft.Win32
Imports System.Xml
Imports System.IO


Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Dim WithEvents moRS232 As Rs232

    Public Property IpSelectedLanServer() As String
        Get
            Return _ipSelectedLanServer
        End Get
        Set(ByVal value As String)
            _ipSelectedLanServer = value
        End Set
    End Property

    ''' <summary>
    ''' Folder that holds settings.xml, counters.xml and the per-counter CSV files; Form1_Load fills
    ''' it in before anything reads those files.
    ''' </summary>
    Public Property PathXml As String
        Get
            Return _PathXml
        End Get
        Set(ByVal value As String)
            _PathXml = value
        End Set
    End Property

    ''' <summary>
    ''' Full path of counters.xml, built from PathXml in Form1_Load; every counter list, lookup and
    ''' poll save reads this file again rather than keeping it in memory.
    ''' </summary>
    Public Property CountersXml As String
        Get
            Return _CountersXml
        End Get
        Set(ByVal value As String)
            _CountersXml = value
        End Set
    End Property

    Public Property SecondaryAdr As String
        Get
            Return _SecondaryAdr
        End Get
        Set(ByVal value As String)
            _SecondaryAdr = value
        End Set
    End Property

    Public Property SubnetMask As String
        Get
            Return _subnetmask
        End Get
        Set(ByVal value As String)
            _subnetmask = value
        End Set
    End Property


    Public Property IPServer As String
        Get
            Return _IPServer
        End Get
        Set(ByVal value As String)
            _IPServer = value
        End Set
    End Property

    Public Property IPGateway As String
        Get
            Return _iPGateway
        End Get
        Set(ByVal value As String)
            _iPGateway = value
        End Set
    End Property

    ''' <summary>
    ''' Shows message 17 and returns False when counters.xml is missing, so callers can stop before
    ''' loading it.
    ''' </summary>
    Private Function CheckCountersXml() As Boolean
        If Not File.Exists(CountersXml) Then
            MsgBox(myMsg.GetString(17), MsgBoxStyle.Critical)
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' An empty field counts as invalid; otherwise every character must be a hex digit.
    ''' </summary>
    Private Function CheckHexField(ByVal sField As String) As Boolean
        If sField.Length = 0 Then
            Return False
        End If

        Dim myChar As Char
        For Each myChar In sField
            ' Uri.IsHexDigit accepts 0-9, a-f and A-F, so mixed case passes.
            If Not Uri.IsHexDigit(myChar) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Writes a buffer to the status list, with the direction tag as its own line first, then the
    ''' data split into lines; only the first nLength bytes are shown, and a length of zero gives
    ''' just the tag.
    ''' </summary>
    Private Sub DumpString(ByVal bsBuffer() As Byte, ByVal nLength As Integer, ByVal bHex As Boolean, ByVal sDirection As String)
        UpdateStatus(sDirection)

        Dim i As Integer
        Dim sLine As String = ""

        For i = 0 To (nLength - 1)
            If bHex Then
                ' Pads to two hex digits and adds a space, so byte 10 becomes "0A " and byte 255
                ' becomes "FF ".
                sLine &= IIf(bsBuffer(i).ToString("X").Length = 1, "0", "") & bsBuffer(i).ToString("X") & " "
                ' Sends a line every 16 bytes, so 20 bytes give one line of 16 and a final line of
                ' 4.
                If ((i + 1) Mod 16 = 0) Then
                    UpdateStatus(sLine)
                    sLine = ""
                End If
            Else
                ' CR and LF appear as visible tokens so they don't break the list line; the
                ' 50-character check runs only after a plain character, so a token alone never
                ' sends the line.
                If bsBuffer(i) = 13 Then
                    sLine &= "<CR>"
                ElseIf bsBuffer(i) = 10 Then
                    sLine &= "<LF>"
                Else
                    sLine &= ChrW(bsBuffer(i))
                    If (sLine.Length >= 50) Then
                        UpdateStatus(sLine)
                        sLine = ""
                    End If
                End If
            End If
        Next i

        ' Sends the leftover part of the last line, if there is one.
        If (sLine.Length > 0) Then UpdateStatus(sLine)
    End Sub

    ''' <summary>
    ''' Refills both counter combo boxes and myHashCounters (alias to id) with only the counters of
    ''' the selected protocol, so these lists always match the active radio button.
    ''' </summary>
    Private Sub FillInCounterLists()
        Dim myCombos(1) As ComboBox
        myCombos(0) = listCounters
        myCombos(1) = listCmdCounters

        Dim myXMLdoc As New XmlDocument
        ' Load throws if counters.xml is missing or malformed; Form1_Load creates the file before
        ' any caller can get here.
        myXMLdoc.Load(CountersXml)

        For Each myCombo As ComboBox In myCombos
            myCombo.Items.Clear()
            myCombo.Text = myMsg.sSelect
        Next

        Dim myNode As XmlNode
        Dim sType As String
        If rbtnRs485.Checked Then
            sType = "Rs485"
        Else
            sType = "Modbus"
        End If

        ' Cleared before the loop so counters of the protocol just left don't stay in the map.
        myHashCounters.Clear()

        For Each myNode In myXMLdoc.DocumentElement.ChildNodes
            If myNode.Item("type").InnerText = sType Then
                ' The first attribute of each counter node is taken as its alias; GetCounterRecord
                ' finds the same node by the attribute named ID.
                myHashCounters.Add(myNode.Attributes(0).Value, myNode.Item("id").InnerText)
                For Each myCombo As ComboBox In myCombos
                    myCombo.Items.Add(myNode.Attributes(0).Value)
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds the checked poll list from counters.xml for the selected protocol; myHashPoll and
    ''' listDisplayReadings get only the counters whose poll flag is "Yes".
    ''' </summary>
    Private Sub FillInPollList()
        Dim myXMLdoc As New XmlDocument
        myXMLdoc.Load(CountersXml)

        Dim myNode As XmlNode
        Dim sType As String
        If rbtnRs485.Checked Then
            sType = "Rs485"
        Else
            sType = "Modbus"
        End If

        myHashPoll.Clear()
        listPoll.Items.Clear()
        listDisplayReadings.Items.Clear()
        listDisplayReadings.Text = myMsg.sSelect
        ' Reading stays disabled unless at least one counter of this protocol is marked for
        ' polling.
        btnRead.Enabled = False

        For Each myNode In myXMLdoc.DocumentElement.ChildNodes
            ' If the node is acceptable according to protocol type,
            ' add it in the list and check it depending on its polling state
            If myNode.Item("type").InnerText = sType Then
                listPoll.Items.Add(myNode.Attributes(0).Value)
                ' The flag must be exactly "Yes"; any other text leaves the counter listed but
                ' unchecked.
                If myNode.Item("poll").InnerText = "Yes" Then
                    listPoll.SetItemChecked(listPoll.Items.Count - 1, True)
                    myHashPoll.Add(myNode.Attributes(0).Value, myNode.Item("id").InnerText)
                    listDisplayReadings.Items.Add(myNode.Attributes(0).Value)
                    btnRead.Enabled = True
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Saves the port settings, then the poll flags of the current protocol, so the next start
    ''' restores both.
    ''' </summary>
    Private Sub Form1_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        SetSettings()
        SetPolls(IIf(rbtnRs485.Checked, "Rs485", "Modbus"))
    End Sub

    Private Sub myTest()
        Dim bytes(3) As Byte                ' The byte array which will receive the reading
        Dim itmp32 As Integer
        Dim stmp As String

        ' Get the ByteArray from the Integer value representing the Float
        itmp32 = Convert.ToInt32("40490FDB", 16)

        Dim mynumber As Double = 3.14159265358979323846

        stmp = mynumber.ToString("R")
        stmp = Format(mynumber, "#,##0.00")

        mynumber = 3.1415
        bytes(0) = CByte(CLng(mynumber) And &HFFL)
        bytes(1) = CByte(CLng(mynumber) >> 8 And &HFFL)
        bytes(2) = CByte(CLng(mynumber) >> 16 And &HFFL)
        bytes(3) = CByte(CLng(mynumber) >> 24 And &HFFL)

        itmp32 = 1130790256

        bytes(3) = &H43
        bytes(2) = &H66
        bytes(1) = &H7D
        bytes(0) = &H70

        mynumber = BitConverter.ToSingle(bytes, 0)

        stmp = Format(mynumber, "F")

        mynumber = 2104518211.0
        stmp = Format(mynumber, "F")

        mynumber = 1887257446.0
        stmp = Format(mynumber, "F")

        mynumber = 3.1415
        itmp32 = Convert.ToInt32("435C9B65", 16)
        mynumber = Convert.ToSingle(itmp32)

        itmp32 = Convert.ToInt32("5C43659B", 16)
        mynumber = Convert.ToSingle(itmp32)

        itmp32 = Convert.ToInt32("659B5C43", 16)
        mynumber = Convert.ToSingle(itmp32)

        bytes(0) = &H0
        bytes(1) = &H0
        bytes(2) = &H9B
        bytes(3) = &H65
    End Sub

    ''' <summary>
    ''' The order matters: the folder and file paths are set, the files are created, and only then
    ''' does GetSettings check radio buttons whose handlers read counters.xml.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim sLanguage As String
        Dim i, j As Integer
        Dim myRegistry As RegistryKey
        Dim sCustomer As String

        ' The culture name selects both the UI labels and the language myRMP uses.
        sLanguage = Application.CurrentCulture.Name

        myMsg.LoadLabels(sLanguage)
        myRMP.Language = sLanguage

        ' Get the path where counters list is kept
        PathXml = Application.StartupPath

        ' When the key is missing, the data stays in the startup folder; when it exists, its Path
        ' value has to name an existing folder.
        myRegistry = Registry.LocalMachine.OpenSubKey("Software\\Dordanor\\Modbus Master")
        If IsNothing(myRegistry) Then
            PathXml = Application.StartupPath
        Else
            PathXml = CStr(myRegistry.GetValue("Path"))
            ' CStr of a missing value gives an empty string, so an absent Path is caught by the
            ' first test.
            If (PathXml = "") Or (Not Directory.Exists(PathXml)) Then
                MsgBox(myMsg.GetString(31), MsgBoxStyle.Critical)
                ' Application.Exit doesn't end this handler, so Exit Sub stops the rest of the
                ' setup.
                Application.Exit()
                Exit Sub
            End If

            ' Get logo depending on current user
            sCustomer = CStr(myRegistry.GetValue("Customer"))
            ' Each customer value is matched in two spellings; any other value, or none, leaves
            ' every logo hidden.
            Select Case sCustomer
                Case "Dordanor", "dordanor"
                    picDordanor.Visible = True
                Case "alsara", "Alsara"
                    picAlsara.Visible = True
                Case "siemens", "Siemens"
                    picSiemens.Visible = True
                Case "lanvovex", "Lanvovex"
                    picLanvovex.Visible = True
            End Select
        End If

        ' Create a timer with a sixty seconds interval.
        myStorageTimer = New System.Timers.Timer(60000)

        ' Hook up the Elapsed event for the timer.
        AddHandler myStorageTimer.Elapsed, AddressOf StorageTimeout
        ' Raised every 60 s until stopped, on the form's thread (SynchronizingObject), since the
        ' handler touches controls.
        myStorageTimer.AutoReset = True
        myStorageTimer.SynchronizingObject = Me

        ' Create a timer with a ten seconds interval.
        myReadingTimer = New System.Timers.Timer(10000)

        ' Hook up the Elapsed event for the timer.
        AddHandler myReadingTimer.Elapsed, AddressOf ReadingTimeout
        ' Fires once for each Start call, not every ten seconds.
        myReadingTimer.AutoReset = False
        myReadingTimer.SynchronizingObject = Me

        ' myRMP's diagnostic messages go straight to the status list; its sent and received
        ' messages are formatted by DumpString.
        AddHandler myRMP.MsgReceived, AddressOf MsgReceived
        AddHandler myRMP.MsgSent, AddressOf MsgSent
        AddHandler myRMP.MsgDiagnostic, AddressOf UpdateStatus

        ' Set before the default files are written and before GetSettings, because the radio
        ' handlers that GetSettings triggers load this path.
        CountersXml = PathXml & "\counters.xml"

        ' A fresh settings.xml holds the same values GetSettings falls back to on a read error:
        ' COM1, 19200, no parity, one stop bit, Modbus RTU.
        If Not File.Exists(PathXml & "\settings.xml") Then
            Dim writer As StreamWriter = File.CreateText(PathXml & "\settings.xml")
            writer.WriteLine("<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "utf-8" & Chr(34) & "?>")
            writer.WriteLine("<settings>")
            writer.WriteLine("  <com_port>COM1</com_port>")
            writer.WriteLine("  <com_speed>19200</com_speed>")
            writer.WriteLine("  <com_parity>None</com_parity>")
            writer.WriteLine("  <com_stop_bits>1</com_stop_bits>")
            writer.WriteLine("  <protocol>Modbus</protocol>")
            writer.WriteLine("  <type>RTU</type>")
            writer.WriteLine("</settings>")
            writer.Close()
        End If
        ' An empty counters root lets the list builders load the file and find no counters.
        If Not File.Exists(CountersXml) Then
            Dim writer As StreamWriter = File.CreateText(CountersXml)
            writer.WriteLine("<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "utf-8" & Chr(34) & "?>" & vbCrLf & "<counters>" & vbCrLf & "</counters>" & vbCrLf)
            writer.Close()
        End If

        ' Labels are set before GetSettings, since the radio handlers overwrite some of them, such
        ' as lblCounterID.
        SetLabels()

        ' Checking rbtnRs485 or rbtnModbus raises its CheckedChanged handler when the state
        ' changes, and that handler fills the poll list and the combo boxes.
        GetSettings()


        ' A production.txt file in the startup folder shows the test, production and chip boxes
        ' and the old RS485 protocol choice.
        If File.Exists(Application.StartupPath & "\production.txt") Then
            boxTestModbus.Visible = True
            boxProduction.Visible = True
            boxChip.Visible = True
            rbtnProtOldRs485.Visible = True
        Else
            boxTestModbus.Visible = False
            boxProduction.Visible = False
            boxChip.Visible = False
            rbtnProtOldRs485.Visible = False
            ' Outside production mode, a Modbus setup hides the protocol choices, so the user
            ' can't switch to Rs485.
            If rbtnModbus.Checked Then
                rbtnRs485.Visible = False
                rbtnCountersRs485.Visible = False
                rbtnProtRs485.Visible = False
                rbtnModbus.Visible = False
            End If
        End If

        CleanUpCounterPage()
        UpdateStatus("Ready")
        SetCPanelControls(CPANEL_NEW, False, True, False, False)

        ' Builds a CSV header for each of the four counter types by setting myRMP.CounterType;
        ' CounterType is left at 3 afterwards.
        For j = 0 To 3                          ' cycle on counter types

            myRMP.CounterType = j
            ' Build CSV headers
            i = 0
            sStorageHeaders(j) = "Date;Time;"
            ' Quantities are read by index until GetQuantity returns an empty string, so the
            ' quantities "V" and "A" give "Date;Time;V;A;".
            While myRMP.GetQuantity(i) <> ""
                sStorageHeaders(j) += RTrim(myRMP.GetQuantity(i)) + ";"
                i = i + 1
            End While
        Next

        TabControl1.Refresh()
    End Sub

    ''' <summary>
    ''' Finds a counter in counters.xml by its ID attribute and returns its id, type and poll texts
    ''' through the ByRef arguments.
    ''' </summary>
    Private Function GetCounterRecord(ByVal sAlias As String, ByRef sID As String, ByRef sType As String, ByRef sPoll As String) As Boolean
        Dim myXMLdoc As New XmlDocument
        myXMLdoc.Load(CountersXml)

        ' Get document root
        Dim myRoot As Xml.XmlNode = myXMLdoc.DocumentElement

        ' Get at the specified counter
        Dim myNode As Xml.XmlNode = Nothing
        ' Nodes without an ID attribute are skipped instead of throwing.
        For Each counterNode As Xml.XmlNode In myRoot.SelectNodes("counter")
            If counterNode.Attributes("ID") IsNot Nothing AndAlso counterNode.Attributes("ID").Value = sAlias Then
                myNode = counterNode
                Exit For
            End If
        Next

        ' When no counter matches, myNode stays Nothing and the first access throws; the Catch
        ' turns that into False, and the ByRef values are left as they were.
        Try
            sID = myNode.Item("id").InnerXml
            sType = myNode.Item("type").InnerXml
            sPoll = myNode.Item("poll").InnerXml

        Catch
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Copies settings.xml into the COM controls and radio buttons; a missing element throws and
    ''' the Catch restores the defaults, returning False.
    ''' </summary>
    Private Function GetSettings() As Boolean
        Dim myXMLdoc As New XmlDocument
        ' Load sits outside the Try, so an unreadable settings.xml raises to the caller instead of
        ' falling back to the defaults.
        myXMLdoc.Load(PathXml & "\settings.xml")

        ' Get document root
        Dim myRoot As Xml.XmlNode = myXMLdoc.DocumentElement

        ' Item returns Nothing for an absent element, so any missing tag jumps to the Catch, even
        ' after some controls were already set.
        Try
            listCOMPort.Text = myRoot.Item("com_port").InnerXml
            listCOMBaudRate.Text = myRoot.Item("com_speed").InnerXml
            listCOMParity.Text = myRoot.Item("com_parity").InnerXml
            listCOMStopBits.Text = myRoot.Item("com_stop_bits").InnerXml

            ' Fill in counters type depending on requested protocol
            If myRoot.Item("protocol").InnerXml = "Rs485" Then
                rbtnRs485.Checked = True
            Else
                rbtnModbus.Checked = True
            End If

            ' SetSettings writes "Rs485" as the type for the Rs485 protocol; that matches neither
            ' branch, so the settings made by the Rs485 handler stay.
            If myRoot.Item("type").InnerXml = "RTU" Then
                rbtnProtModbusRTU.Checked = True
                rbtnCountersModbusRTU.Checked = True
            ElseIf myRoot.Item("type").InnerXml = "Ascii" Then
                rbtnProtModbusAscii.Checked = True
                rbtnCountersModbusAscii.Checked = True
            End If

        Catch
            ' Same defaults as the settings.xml that Form1_Load creates.
            listCOMPort.Text = "COM1"
            listCOMBaudRate.Text = "19200"
            listCOMParity.Text = "None"
            listCOMStopBits.Text = "1"

            rbtnModbus.Checked = True
            rbtnProtModbusRTU.Checked = True
            rbtnCountersModbusRTU.Checked = True

            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Only nLength bytes are dumped, because the receive buffer can be longer than the message.
    ''' </summary>
    Private Sub MsgReceived(ByVal myBuffer As Byte(), ByVal nLength As Integer, ByVal bHex As Boolean)
        DumpString(myBuffer, nLength, bHex, "RX << ")
    End Sub

    ''' <summary>
    ''' A sent buffer is dumped in full, since its length is the message length.
    ''' </summary>
    Private Sub MsgSent(ByVal myBuffer As Byte(), ByVal bHex As Boolean)
        DumpString(myBuffer, myBuffer.Length, bHex, "TX >> ")
    End Sub

    ''' <summary>
    ''' Switching to Modbus enables the serial parameters and the Modbus settings, sets RTU as the
    ''' default mode and restricts the chip change to Rs-485.
    ''' </summary>
    Private Sub rbtnModbus_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rbtnModbus.CheckedChanged
        If rbtnModbus.Checked Then
            lblCounterID.Text = myMsg.sModbusAddress
            lblSettingsID.Text = myMsg.sModbusAddress & ": ---"
            ' Enable modbus parameters depending on modbus type
            rbtnProtRs485.Enabled = False
            rbtnProtModbusRTU.Enabled = True
            ' Forces RTU each time the user switches, so an earlier Ascii choice isn't kept.
            rbtnProtModbusRTU.Checked = True
            rbtnProtModbusAscii.Enabled = True
            listCOMBaudRate.Enabled = True
            lblCOMBaudRate.Enabled = True
            listCOMParity.Enabled = True
            lblCOMParity.Enabled = True
            listCOMStopBits.Enabled = True
            lblCOMStopBits.Enabled = True
            ' Enable set modbus parameters depending on modbus type
            rbtnCountersRs485.Enabled = False
            rbtnCountersModbusRTU.Enabled = True
            rbtnCountersModbusRTU.Checked = True
            rbtnCountersModbusAscii.Enabled = True
            boxSetModbus.Enabled = True
            boxEnergy.Enabled = False           ' disable energy reset
            rbtnChipRs485.Checked = True        ' Set chip selection to Rs-485
            rbtnChipRs485.Enabled = True        ' Enable choice
            rbtnChipModbus.Enabled = False      ' Disable choice

            ' Save first: myHashPoll still holds the Rs485 selection here. FillInPollList then
            ' clears it and reloads it from the file for Modbus, so swapping these two calls would
            ' lose the user's Rs485 poll changes. At start the poll list is still empty and the
            ' file's flags are kept.
            If listPoll.Items.Count > 0 Then SetPolls("Rs485") ' Save poll flags of the Rs-485 counters
            FillInPollList()                    ' Fill in polls list
            FillInCounterLists()                ' Fill in combo boxes
        End If
    End Sub

    ''' <summary>
    ''' Switching to Rs485 fixes the serial line at 19200 baud, no parity and one stop bit, disables
    ''' the Modbus-only controls and restricts the chip change to Modbus; the poll flags are saved
    ''' before reloading, as in rbtnModbus_CheckedChanged.
    ''' </summary>
    Private Sub rbtnRs485_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rbtnRs485.CheckedChanged
        If rbtnRs485.Checked Then
            lblCounterID.Text = myMsg.sCounterID
            lblSettingsID.Text = myMsg.sCounterID & ": ---"
            ' Reset modbus type to Rs485
            rbtnProtRs485.Enabled = True
            rbtnProtRs485.Checked = True
            rbtnProtModbusRTU.Enabled = False
            rbtnProtModbusAscii.Enabled = False
            rbtnCountersRs485.Enabled = True
            rbtnCountersRs485.Checked = True
            ' Disable set modbus parameters 
            rbtnCountersModbusRTU.Enabled = False
            rbtnCountersModbusAscii.Enabled = False
            boxSetModbus.Enabled = False
            boxEnergy.Enabled = False           ' disable energy reset
            rbtnChipModbus.Checked = True       ' Set chip selection to Modbus
            rbtnChipModbus.Enabled = True       ' Enable choice
            rbtnChipRs485.Enabled = False       ' Disable choice

            ' The fixed values are written into the controls, so SetSettings saves them in
            ' settings.xml.
            listCOMBaudRate.Enabled = False
            lblCOMBaudRate.Enabled = False
            listCOMBaudRate.Text = "19200"
            listCOMParity.Enabled = False
            lblCOMParity.Enabled = False
            listCOMParity.Text = "None"
            listCOMStopBits.Enabled = False
            lblCOMStopBits.Enabled = False
            listCOMStopBits.Text = "1"

            If listPoll.Items.Count > 0 Then SetPolls("Modbus") ' Save poll flags of the Modbus counters
            FillInPollList()                    ' Fill in polls list
            FillInCounterLists()                ' Fill in combo boxes
        End If
    End Sub

    ''' <summary>
    ''' True when the counter's storage file exists and can't be opened for writing, because
    ''' another program holds it.
    ''' </summary>
    Private Function RetStoreFileIsOpen(ByVal sAlias As String) As Boolean
        Dim sFile As String = StoreFile(sAlias)
        If Not File.Exists(sFile) Then Return False
        Try
            ' FileShare.ReadWrite lets the open succeed next to other programs that share the
            ' file, so it fails only when the file is locked or can't be written.
            Dim myStream As New FileStream(sFile, FileMode.Open, FileAccess.Write, FileShare.ReadWrite)
            myStream.Close()
        Catch
            Return True
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Fills every caption from myMsg for the current language; the radio handlers later overwrite
    ''' the ID captions for the protocol.
    ''' </summary>
    Private Sub SetLabels()
        ' Delays are in milliseconds: a tip shows after 0.2 s and stays for 5 s.
        ToolTip1.AutoPopDelay = 5000
        ToolTip1.InitialDelay = 200
        ToolTip1.ReshowDelay = 500

        Me.Text = myMsg.Title

        ' ---------- Tab Pages
        tabCounters.Text = myMsg.tabCounters
        tabCommunication.Text = myMsg.tabCommunication
        tabSettings.Text = myMsg.tabSettings

        rbtnRs485.Text = myMsg.rbtnRs485
        lblCounterList.Text = myMsg.lblCounterList
        lblAliasName.Text = myMsg.lblAlias

        btnImport.Text = myMsg.btnImport
        btnExport.Text = myMsg.btnExport
        btnNewCounter.Text = myMsg.btnNew
        btnDeleteCounter.Text = myMsg.btnRemove
        btnChangeCounter.Text = myMsg.btnChange

        boxManagement.Text = myMsg.boxManagement

        ' ---------- Manage Counters
        boxCountersList.Text = myMsg.lblCounterList

        listCounters.Text = myMsg.sSelect

        lblProtocol.Text = myMsg.lblProtocol
        lblPollList.Text = myMsg.lblPollList
        lblComPort.Text = myMsg.lblCOMPort
        lblCOMBaudRate.Text = myMsg.lblCOMBaudRate
        lblCOMParity.Text = myMsg.lblParity

        ' ---------- Manage Communication
        boxPCCom.Text = myMsg.boxPCCom
        btnRead.Text = myMsg.btnStart
        lblComState.Text = ""
        lblCurCounter.Text = myMsg.lblCurCounter
        lblPollTimeout.Text = myMsg.lblPollTimeout

        listDisplayReadings.Text = myMsg.sSelect

        chkActive.Text = myMsg.chkActiveEnergy
        chkReactive.Text = myMsg.chkReactiveEnergy
        btnResetEnergy.Text = myMsg.btnReset

        ' ---------- Manage Counters
        btnSetSend.Text = myMsg.btnSend
        btnChip.Text = myMsg.btnChange
        rbtnChipRs485.Text = myMsg.rbtnChipRs485
        rbtnChipModbus.Text = myMsg.rbtnChipModbus

        boxEnergy.Text = myMsg.boxEnergy
        boxSetModbus.Text = myMsg.boxModbus
        boxChip.Text = myMsg.boxChip

        listCmdCounters.Text = myMsg.sSelect

        lblSetSpeed.Text = myMsg.lblCOMBaudRate
        lblSetParity.Text = myMsg.lblParity
        lblSetAddress.Text = myMsg.sModbusAddress

        ' ---------- Memory Storage
        boxStorage.Text = myMsg.boxStorage

        btnStart.Text = myMsg.btnStart
        btnStop.Text = myMsg.btnStop
        lblStorageState.Text = myMsg.sStorageInactive
        lblStartStorage.Text = myMsg.lblStartStorage
        lblStopStorage.Text = myMsg.lblStopStorage
        lblStorageTimeout.Text = myMsg.lblStorageTimeout

        chkAdvancedStorage.Text = myMsg.boxAdvancedSettings

        rbtnComma.Text = myMsg.rbtnComma
        rbtnDot.Text = myMsg.rbtnDot
        lblDecimal.Text = myMsg.lblDecimal
    End Sub

    ''' <summary>
    ''' Writes back the poll flag of each counter of the given type as "Yes" or "No", depending on
    ''' myHashPoll; counters of the other type keep their flags.
    ''' </summary>
    Private Function SetPolls(ByVal sType As String) As Boolean
        Dim myXMLdoc As New XmlDocument
        Try
            If CheckCountersXml() Then
                myXMLdoc.Load(CountersXml)
                Dim myRoot As Xml.XmlNode = myXMLdoc.DocumentElement
                Dim myNode As Xml.XmlNode

                ' Reloading the file keeps counters added or changed elsewhere and only rewrites
                ' their poll elements.
                For Each myNode In myRoot.ChildNodes
                    If myNode.Item("type").InnerText = sType Then
                        ' myHashPoll holds only the counters checked in the poll list, so a
                        ' counter of this type that isn't in it is set to "No".
                        If myHashPoll.ContainsKey(myNode.Attributes(0).Value) Then
                            myNode.Item("poll").InnerText = "Yes"
                        Else
                            myNode.Item("poll").InnerText = "No"
                        End If

                    End If
                Next

                ' Save file
                myXMLdoc.Save(CountersXml)
                Return True
            End If
        Catch
        End Try
        ' Shown after any exception, and also when counters.xml is missing, in which case message
        ' 17 appears first.
        MsgBox(myMsg.GetString(9), MsgBoxStyle.Critical)
        Return False
    End Function

    ''' <summary>
    ''' Rebuilds settings.xml from the controls; any failure returns False without a message, and
    ''' the old file stays unless Save itself failed.
    ''' </summary>
    Private Function SetSettings() As Boolean
        Try
            Dim myXMLdoc As New XmlDocument
            myXMLdoc.Load(PathXml & "\settings.xml")
            ' Clears the old children so the six elements below are the only content, with no
            ' duplicates.
            myXMLdoc.DocumentElement.RemoveAll()

            Dim myNode As XmlElement
            ' Start Com parameters
            myNode = myXMLdoc.CreateElement("com_port")
            ' InnerXml parses the text as markup, so a value containing "<" or "&" throws and the
            ' settings aren't saved.
            myNode.InnerXml = listCOMPort.Text
            myXMLdoc.DocumentElement.AppendChild(myNode)
            myNode = myXMLdoc.CreateElement("com_speed")
            myNode.InnerXml = listCOMBaudRate.Text
            myXMLdoc.DocumentElement.AppendChild(myNode)
            myNode = myXMLdoc.CreateElement("com_parity")
            myNode.InnerXml = listCOMParity.Text
            myXMLdoc.DocumentElement.AppendChild(myNode)
            myNode = myXMLdoc.CreateElement("com_stop_bits")
            myNode.InnerXml = listCOMStopBits.Text
            myXMLdoc.DocumentElement.AppendChild(myNode)

            ' Save Protocol type
            myNode = myXMLdoc.CreateElement("protocol")
            If rbtnRs485.Checked Then
                myNode.InnerXml = "Rs485"
            Else
                myNode.InnerXml = "Modbus"
            End If
            myXMLdoc.DocumentElement.AppendChild(myNode)
            ' Save Modbus type
            myNode = myXMLdoc.CreateElement("type")
            ' Rs485 saves its own type value, which GetSettings reads back as neither RTU nor
            ' Ascii.
            If rbtnRs485.Checked Then
                myNode.InnerXml = "Rs485"
            ElseIf rbtnProtModbusRTU.Checked Then
                myNode.InnerXml = "RTU"
            Else
                myNode.InnerXml = "Ascii"
            End If
            myXMLdoc.DocumentElement.AppendChild(myNode)

            myXMLdoc.Save(PathXml & "\settings.xml")
        Catch
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Raised by myStorageTimer, and called by btnStart once: storage with the advanced settings
    ''' becomes active when the start time is reached.
    ''' </summary>
    Private Sub StorageTimeout(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        ' Activates storage only when timed storage was requested, storage isn't already running
        ' and the chosen start time has passed; every other tick does nothing.
        If bStorageWithTimer And Not bStorageActive And Now >= pickerStartTime.Value Then
            bStorageActive = True
            lblStorageState.Text = myMsg.sStorageActive
            ' Stops the repeating timer once storage is active, so later ticks don't test again.
            myStorageTimer.Stop()
        End If
    End Sub

    ''' <summary>
    ''' Appends date;time; and the line to the counter's CSV file. A new file starts with the header
    ''' of the counter's type.
    ''' </summary>
    Private Sub StoreCsv(ByVal sLine As String, ByVal sAlias As String)
        Dim sFile As String = StoreFile(sAlias)
        ' Checked before AppendText, which creates the file; testing afterwards would always find
        ' it and no header would be written.
        Dim bNewFile As Boolean = Not File.Exists(sFile)
        myLastStorage = Now
        Dim writer As StreamWriter = File.AppendText(sFile)
        ' The old RS485 reply carries no counter type, so its file has no header.
        If bNewFile And myRMP.Protocol <> Rs485_Modbus_Protocol.Protocols.OLD_RS485 Then writer.WriteLine(sStorageHeaders(myRMP.CounterType))
        ' The date is day first and the time uses the 24-hour clock, so a reading at 2:07:09 pm is
        ' stamped "14:07:09".
        writer.WriteLine(Format(myLastStorage, "dd/MM/yyyy") & ";" & Format(myLastStorage, "HH:mm:ss") & ";" & sLine)
        writer.Close()
    End Sub

    ''' <summary>
    ''' The counter's storage file: &lt;alias&gt;.csv in PathXml.
    ''' </summary>
    Private Function StoreFile(ByVal sAlias As String) As String
        ' The alias is used as the file name as it is.
        Return PathXml & "\" & sAlias & ".csv"
    End Function

    ''' <summary>
    ''' Adds a line to the status list and selects it, so the list scrolls to the newest entry.
    ''' </summary>
    Private Sub UpdateStatus(ByVal t As String)
        lstStatus.Items.Add(t)
        lstStatus.SetSelected(lstStatus.Items.Count - 1, True)
    End Sub
End Class
