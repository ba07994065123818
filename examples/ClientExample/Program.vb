' Example of the client class: a line echo server on 127.0.0.1. Each accepted socket is wrapped in
' a client; each line it receives is printed and sent back, and the Disconnected text is printed.
' Usage: mono ClientExample.exe <port>
Imports System.Net
Imports System.Net.Sockets
Imports SocketServer

Module Program

    Sub Main(ByVal args() As String)
        Dim nPort As Integer = CInt(args(0))
        Dim myListener As New TcpListener(IPAddress.Loopback, nPort)
        myListener.Start()
        Console.WriteLine("Listening on 127.0.0.1:" & nPort)
        Do
            Dim myClient As New client(myListener.AcceptSocket(), nPort)
            AddHandler myClient.LineReceived, Sub(sender, sLine)
                                                  Console.WriteLine(sLine)
                                                  sender.Send(sLine & vbLf)
                                              End Sub
            AddHandler myClient.Disconnected, Sub(sender, sText) Console.WriteLine(sText)
        Loop
    End Sub

End Module
