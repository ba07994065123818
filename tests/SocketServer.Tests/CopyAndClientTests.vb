Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Checks the copy menu items against the lists they copy, and checks SocketServer.client over a
''' real loopback TCP connection. The client test feeds text in two pieces and collects the
''' LineReceived and Disconnected events in a BlockingCollection. It then sends a reply and closes
''' the peer. The port given to the client decides which disconnection text is expected.
''' </summary>
Public Class CopyAndClientTests

    <Fact>
    Public Sub CopyItemsPutTheListsLinesOnTheClipboard()
        Using myLine As New SerialLine("5:4"), h As New FormHarness()
            h.Form.rbtnRs485.Checked = True
            Assert.True(h.AddAndPoll("Meter5", "5"))
            h.Click(h.Form.btnRead)
            h.Form.ReadingsCopy.PerformClick()
            ' The clipboard text is split on CRLF or LF with empty entries dropped, so each list
            ' line must come back as one clipboard line.
            Assert.Equal(h.Form.lstReadings.Items.Cast(Of String), Clipboard.GetText().Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries))
            h.Form.DiagCopy.PerformClick()
            ' Empty status lines are filtered out here, because the split drops them from the
            ' clipboard side.
            Assert.Equal(h.Form.lstStatus.Items.Cast(Of String).Where(Function(s) s <> ""), Clipboard.GetText().Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries))
        End Using
    End Sub

    <Theory>
    <InlineData(4766, "Client Disconnected (127.0.0.1:")>
    <InlineData(4800, "Lan Coupler Disconnected (127.0.0.1:")>
    <InlineData(4767, "Lan Coupler Disconnected (127.0.0.1:")>
    Public Sub ClientRaisesWholeLinesSendsAndReportsTheClose(ByVal nPort As Integer, ByVal sDisconnected As String)
        ' Port 0 lets the system pick a free port, which is read back from LocalEndpoint.
        Dim myListener As New TcpListener(IPAddress.Loopback, 0)
        myListener.Start()
        Using myPeer As New TcpClient()
            myPeer.Connect(IPAddress.Loopback, CType(myListener.LocalEndpoint, IPEndPoint).Port)
            Dim myClient As New SocketServer.client(myListener.AcceptSocket(), nPort)
            myListener.Stop()
            Dim myEvents As New BlockingCollection(Of String)
            AddHandler myClient.LineReceived, Sub(c, s) myEvents.Add(s)
            AddHandler myClient.Disconnected, Sub(c, s) myEvents.Add(s)
            Dim myStream As NetworkStream = myPeer.GetStream()
            myStream.Write(Text.Encoding.ASCII.GetBytes("first li"), 0, 8)
            Threading.Thread.Sleep(200)
            ' The first eight bytes end mid-line, and the rest arrives 200 ms later with the next
            ' line. A single event "first line" shows the pieces are joined and the LF is
            ' stripped.
            myStream.Write(Text.Encoding.ASCII.GetBytes("ne" & vbLf & "second" & vbLf), 0, 10)
            Dim sEvent As String = Nothing
            For Each sExpected As String In {"first line", "second"}
                Assert.True(myEvents.TryTake(sEvent, 5000))
                Assert.Equal(sExpected, sEvent)
            Next
            myClient.Send("reply" & vbLf)
            Dim myReply(5) As Byte
            ' The peer must read exactly the six bytes sent, LF included.
            Assert.Equal(6, myStream.Read(myReply, 0, 6))
            Assert.Equal("reply" & vbLf, Text.Encoding.ASCII.GetString(myReply))
            myPeer.Close()
            Assert.True(myEvents.TryTake(sEvent, 5000))
            Assert.StartsWith(sDisconnected, sEvent)
            ' On port 4767 the inactivity timer, 60 s, must not report the closed client again.
            Assert.False(myEvents.TryTake(sEvent, If(nPort = 4767, 61000, 0)))
        End Using
    End Sub

End Class
