Imports System.Text
Imports System.Net
Imports System.Net.Sockets

'This class represents a client on our server. As you can see, we
'expose some information about itself (like it's port, remote ip
'and port) and an ID to uniquely identify it. Also, the Send()
'method and the LineReceived event are here so we can communicate
'with the client.
Public Class client

    Public Event LineReceived(ByVal sender As client, ByVal Data As String)
    Public Event Disconnected(ByVal sender As client, ByVal testo As String)

    Private mgID As Guid = Guid.NewGuid()    'Our client ID
    Private myClient As Socket 'The System.Net.Socket that represents the client
    Private marData(2048) As Byte  'The holder of the received bytes from a call to myClient.BeginReceive()
    Public myText As New StringBuilder
    Private nTcpPort As Integer
    Private nRemotePort As Integer
    Private sRemoteIPAddress As String
    Private mySessionTimer As New System.Timers.Timer(60000)

    Public ReadOnly Property TcpPort() As String
        Get
            Return CStr(nTcpPort)
        End Get
    End Property

    Public ReadOnly Property RemoteTcpPort() As Integer
        Get
            Return nRemotePort
        End Get
    End Property

    Public ReadOnly Property RemoteIPAddress() As String
        Get
            Return sRemoteIPAddress
        End Get
    End Property


    'ID:
    '   Gets the unique client ID.
    'Parameters:
    '   -no parameters
    'Returns:
    '   the key in string format
    Public ReadOnly Property ID() As String
        Get
            Return mgID.ToString
        End Get
    End Property


    'New (constructor):
    '   Initializes the class.
    'Parameters:
    '   -Socket: the System.Net.Socket object that encapsulates the client connection.
    'Returns:
    '   nothing
    Public Sub New(ByVal client As Socket, ByVal nPort As Integer)
        nTcpPort = nPort
        'Set the global socket variable so we can use it everywhere here.
        myClient = client

        If nPort = 4767 Then
            'Create to session timer
            AddHandler mySessionTimer.Elapsed, AddressOf SessionTimeout
            mySessionTimer.AutoReset = False
            mySessionTimer.Enabled = True
        End If

        'Store remote port and IP address
        nRemotePort = CType(myClient.RemoteEndPoint, IPEndPoint).Port
        sRemoteIPAddress = CType(myClient.RemoteEndPoint, IPEndPoint).Address.ToString

        myClient.BeginReceive(marData, 0, 2048, SocketFlags.None, AddressOf DoStreamReceive, Nothing)

    End Sub

    Private Sub DoStreamReceive(ByVal ar As IAsyncResult)
        Dim RecBytes As Integer
        Try
            'EndReceive tells us how many bytes actually were read into the array.
            SyncLock myClient
                RecBytes = myClient.EndReceive(ar)
            End SyncLock

            'If RecBytes had something in it, we first process what
            'we received. Then we call BeginReceive() again, so that we can
            'handle any additional incoming bytes.
            If RecBytes <= 0 Then
                mySessionTimer.Stop()
                If (nTcpPort = 4766) Then
                    RaiseEvent Disconnected(Me, "Client Disconnected (" & sRemoteIPAddress & ":" & nRemotePort & ")")
                Else
                    RaiseEvent Disconnected(Me, "Lan Coupler Disconnected (" & sRemoteIPAddress & ":" & nRemotePort & ")")
                End If
                myClient.Close()
            Else

                BuildString(marData, 0, RecBytes)

                mySessionTimer.Stop()
                mySessionTimer.Start()

                SyncLock myClient
                    myClient.BeginReceive(marData, 0, 2048, SocketFlags.None, AddressOf DoStreamReceive, Nothing)
                End SyncLock

            End If
        Catch ex As Exception
            'An error has occured: report the disconnection and close the socket.
            mySessionTimer.Stop()
            If (nTcpPort = 4766) Then
                RaiseEvent Disconnected(Me, "Client Disconnected (" & sRemoteIPAddress & ":" & nRemotePort & ")")
            Else
                RaiseEvent Disconnected(Me, "Lan Coupler Disconnected (" & sRemoteIPAddress & ":" & nRemotePort & ")")
            End If
            myClient.Close()
        End Try
    End Sub

    Private Sub BuildString(ByVal Bytes() As Byte, ByVal offset As Integer, ByVal count As Integer)
        Dim i As Integer

        'Receives a received bytes and can make a full string out off it.

        For i = offset To offset + count - 1
            If Bytes(i) = 10 Then
                RaiseEvent LineReceived(Me, myText.ToString)
                myText = New StringBuilder
            Else
                myText.Append(ChrW(Bytes(i))) ' and not "Chr", want to possibly support foreign languages?
            End If
        Next


    End Sub

    'SendToClient
    'sends a string to the client.
    Public Sub Send(ByVal Data As String)
        Dim mrData() As Byte 'Bytes to be send to client.
        Dim i As Integer        'counter

        ReDim mrData(Len(Data) - 1)

        For i = 1 To Len(Data)
            mrData(i - 1) = Asc(Mid(Data, i, 1))
        Next
        myClient.Send(mrData)
    End Sub


    Private Sub SessionTimeout(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        RaiseEvent Disconnected(Me, "Inactivity Timeout (" & sRemoteIPAddress & ":" & nRemotePort & ")")
        myClient.Shutdown(SocketShutdown.Both)
        myClient.Close()
    End Sub

    Public Delegate Sub BuilderInvoker(ByVal t As String)

End Class
