Imports System.Diagnostics
Imports System.Globalization
Imports System.Reflection
Imports System.Threading

''' <summary>
''' Shows Form1 as the program does, in the program's folder, and answers its modal dialogs: a
''' WinForms timer finds them in Application.OpenForms, keeps their text in Messages and closes
''' them with the next of Answers (OK when none is queued).
''' </summary>
Public Class FormHarness
    Implements IDisposable

    Public Shared ReadOnly Folder As String = Application.StartupPath
    Public ReadOnly Form As SocketServer.Form1
    Public ReadOnly Messages As New List(Of String)
    Public ReadOnly Answers As New Queue(Of DialogResult)
    Private WithEvents myTimer As New System.Windows.Forms.Timer With {.Interval = 50}

    ''' <summary>With bClean, the program's folder starts as on a first run.</summary>
    Public Sub New(Optional ByVal bClean As Boolean = True, Optional ByVal sCulture As String = "en-US", Optional ByVal bProduction As Boolean = False)
        If bClean Then
            For Each sFile As String In Directory.GetFiles(Folder, "*.xml").Concat(Directory.GetFiles(Folder, "*.csv"))
                File.Delete(sFile)
            Next
        End If
        If bProduction Then
            File.WriteAllText(Path.Combine(Folder, "production.txt"), "")
        Else
            File.Delete(Path.Combine(Folder, "production.txt"))
        End If
        Thread.CurrentThread.CurrentCulture = New CultureInfo(sCulture)
        Thread.CurrentThread.CurrentUICulture = Thread.CurrentThread.CurrentCulture
        Form = New SocketServer.Form1
        myTimer.Start()
        Form.Show()
        Application.DoEvents()
    End Sub

    Private Sub Answer(ByVal sender As Object, ByVal e As EventArgs) Handles myTimer.Tick
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            If f IsNot Form AndAlso f.Modal Then
                Messages.Add(String.Join("|", f.GetType().GetFields(BindingFlags.NonPublic Or BindingFlags.Instance) _
                    .Where(Function(fi) fi.FieldType Is GetType(String)).Select(Function(fi) fi.GetValue(f))))
                f.DialogResult = If(Answers.Count > 0, Answers.Dequeue(), DialogResult.OK)
            End If
        Next
    End Sub

    ''' <summary>Pumps the form's messages until the condition holds or the time is up.</summary>
    Public Function WaitFor(ByVal bCondition As Func(Of Boolean), ByVal nSeconds As Integer) As Boolean
        Dim myEnd As DateTime = DateTime.Now.AddSeconds(nSeconds)
        Do Until bCondition()
            If DateTime.Now > myEnd Then Return False
            Application.DoEvents()
            Thread.Sleep(20)
        Loop
        Return True
    End Function

    ''' <summary>Shows the button's tab page, as a user would, and clicks it.</summary>
    Public Sub Click(ByVal myButton As Button)
        Dim myParent As Control = myButton.Parent
        Do Until TypeOf myParent Is TabPage
            myParent = myParent.Parent
        Loop
        Form.TabControl1.SelectedTab = myParent
        myButton.PerformClick()
    End Sub

    ''' <summary>New, alias and ID, Add, as a user adds a counter.</summary>
    Public Sub AddCounter(ByVal sAlias As String, ByVal sID As String)
        Click(Form.btnNewCounter)
        Form.txtAliasName.Text = sAlias
        Form.txtCounterID.Text = sID
        Click(Form.btnNewCounter)
    End Sub

    Public Sub Tick(ByVal sAlias As String)
        Form.listPoll.SelectedItem = sAlias
        Form.listPoll.SetItemChecked(Form.listPoll.SelectedIndex, True)
    End Sub

    ''' <summary>Start with a one-second interval; waits for the readings of sAlias.</summary>
    Public Function PollOnce(ByVal sAlias As String) As Boolean
        Form.txtPollTimeout.Text = "1"
        Click(Form.btnRead)
        Return WaitFor(Function() Form.lblCurCounter.Text.Contains(sAlias) And Form.lstReadings.Items.Count > 0, 20)
    End Function

    ''' <summary>Adds the counter, ticks it and polls it.</summary>
    Public Function AddAndPoll(ByVal sAlias As String, ByVal sID As String) As Boolean
        AddCounter(sAlias, sID)
        Tick(sAlias)
        Return PollOnce(sAlias)
    End Function

    ''' <summary>The value shown in lstReadings for a quantity, or Nothing.</summary>
    Public Function Reading(ByVal sQuantity As String) As String
        For Each sLine As String In Form.lstReadings.Items
            If sLine.StartsWith(sQuantity.PadRight(46)) Then Return sLine.Substring(46)
        Next
        Return Nothing
    End Function

    Public Function LastMessage() As String
        Return If(Messages.Count > 0, Messages.Last(), "")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Form.btnRead.Text = "Stop" Then Click(Form.btnRead)
        Form.Close()
        myTimer.Stop()
        Form.Dispose()
        Application.DoEvents()
    End Sub

End Class

''' <summary>
''' A serial line for the program: COM1 in the working folder, a pseudo-terminal made by socat and
''' joined either to the counter simulator or to a second pseudo-terminal, DEV, that the test
''' reads and writes as the device.
''' </summary>
Public Class SerialLine
    Implements IDisposable

    Private ReadOnly mySocat As Process
    Private Const PTY As String = "pty,raw,echo=0,vmin=0,vtime=2,link="

    ''' <summary>Devices as address:type, played by the simulator; none gives the DEV end.</summary>
    Public Sub New(ParamArray sDevices() As String)
        Dim sOther As String = PTY & "DEV"
        If sDevices.Length > 0 Then
            sOther = """EXEC:mono " & Path.GetFullPath("CounterSimulator.exe") & " " & String.Join(" ", sDevices).Replace(":", "\:") & """"
        End If
        File.Delete("COM1")
        File.Delete("DEV")
        mySocat = Process.Start(New ProcessStartInfo("socat", PTY & "COM1 " & sOther) With {.UseShellExecute = False})
        Dim myEnd As DateTime = DateTime.Now.AddSeconds(10)
        Do Until File.Exists("COM1") And (sDevices.Length > 0 Or File.Exists("DEV")) Or DateTime.Now > myEnd
            Thread.Sleep(50)
        Loop
        If sDevices.Length > 0 Then Thread.Sleep(1000)
    End Sub

    ''' <summary>Plays the device once: reads the request from DEV, then writes the reply.</summary>
    Public Function Reply(ByVal myReply() As Byte) As Thread
        Dim myThread As New Thread(Sub()
                                       Using myDev As New FileStream("DEV", FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, 1)
                                           Dim myBuffer(1023) As Byte
                                           Do While myDev.Read(myBuffer, 0, myBuffer.Length) = 0
                                           Loop
                                           Thread.Sleep(100)
                                           myDev.Write(myReply, 0, myReply.Length)
                                           myDev.Flush()
                                           Thread.Sleep(500)
                                       End Using
                                   End Sub)
        myThread.Start()
        Return myThread
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not mySocat.HasExited Then mySocat.Kill()
        mySocat.WaitForExit()
        File.Delete("COM1")
        File.Delete("DEV")
    End Sub

End Class
