Imports System.IO

''' <summary>
''' Stand-in for the serial-port class the program was built with, written from its callers only.
''' It opens the file COM&lt;Port&gt; in the working folder: on this machine a link to a
''' pseudo-terminal that socat makes with raw,echo=0,vmin=0,vtime=2, so a read returns 0 bytes
''' after 0.2 s of silence. The line settings (speed, parity, stop bits, DTR, RTS) belong to the
''' line, and are only kept here.
''' </summary>
Public Class Rs232

    <Flags()> _
    Public Enum PurgeBuffers
        RXClear = 1
        TxClear = 2
    End Enum

    Public Enum DataParity
        Parity_None = 0
        Parity_Odd
        Parity_Even
    End Enum

    Public Enum DataStopBit
        StopBit_1 = 1
        StopBit_2
    End Enum

    Private myStream As FileStream
    Private myInput(-1) As Byte

    Public Property Port As Integer
    Public Property BaudRate As Integer
    Public Property DataBit As Integer
    Public Property Parity As DataParity
    Public Property StopBit As DataStopBit
    ''' <summary>Milliseconds that Read waits for the first byte.</summary>
    Public Property Timeout As Integer
    Public Property Dtr As Boolean
    Public Property Rts As Boolean

    ''' <summary>The bytes that the last Read received.</summary>
    Public ReadOnly Property InputStream As Byte()
        Get
            Return myInput
        End Get
    End Property

    ''' <summary>Throws when COM&lt;Port&gt; is missing.</summary>
    Public Sub Open()
        myStream = New FileStream("COM" & Port, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, 1)
    End Sub

    Public Sub Close()
        If myStream IsNot Nothing Then myStream.Close()
        myStream = Nothing
    End Sub

    Public Sub Write(ByVal Buffer() As Byte)
        myStream.Write(Buffer, 0, Buffer.Length)
        myStream.Flush()
    End Sub

    ''' <summary>
    ''' Waits up to Timeout for the first byte, then takes bytes until count came or the line went
    ''' quiet. Returns how many bytes came; InputStream holds them.
    ''' </summary>
    Public Function Read(ByVal count As Integer) As Integer
        Dim myData(count - 1) As Byte
        Dim nRead As Integer = 0
        Dim nDeadline As DateTime = DateTime.Now.AddMilliseconds(Timeout)
        Do While nRead < count
            Dim n As Integer = myStream.Read(myData, nRead, count - nRead)
            If n > 0 Then
                nRead += n
            ElseIf nRead > 0 OrElse DateTime.Now >= nDeadline Then
                Exit Do
            End If
        Loop
        ReDim Preserve myData(nRead - 1)
        myInput = myData
        Return nRead
    End Function

    ''' <summary>RXClear drops the bytes waiting on the line; writes are not buffered here.</summary>
    Public Sub PurgeBuffer(ByVal Mode As PurgeBuffers)
        If (Mode And PurgeBuffers.RXClear) = PurgeBuffers.RXClear Then
            Dim myData(1023) As Byte
            Do While myStream.Read(myData, 0, myData.Length) > 0
            Loop
        End If
    End Sub

End Class
