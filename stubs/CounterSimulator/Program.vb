' Stand-in for the counters' interfaces on the RS485 line, for trying and testing the program on a
' machine without the devices. It reads the requests on standard input and writes the replies on
' standard output; socat joins it to the pseudo-terminal that the program opens as COM1:
'   socat pty,raw,echo=0,vmin=0,vtime=2,link=COM1 EXEC:"mono CounterSimulator.exe 5:4 12:1"
' Each argument is address:type, the type coded as the interface sends it (1 three-phase multi,
' 2 three-phase energy, 3 single-phase multi, 4 single-phase energy, 0 no IR link). A device
' answers only its own address. Its values are computed from its address and the time since
' start: the energies grow by one every minute, and a reset zeroes them.
Imports System.Globalization
Imports System.Text

Module Program

    Private Class Device
        Public Address As Integer
        Public DeviceType As Integer
        Public ValueFormat As Integer
        Public ActiveReset As Boolean
        Public ActiveSince As DateTime = DateTime.Now
        Public ReactiveReset As Boolean
        Public ReactiveSince As DateTime = DateTime.Now
    End Class

    Private Const MAP_START As Integer = 4099
    Private Const MAP_REGISTERS As Integer = 208
    Private Const REG_VALUE_FORMAT As Integer = 4117
    Private Const REG_RESET As Integer = 4118

    ' Bytes of each quantity in the Modbus map, in quantity order
    Private ReadOnly Sizes() As Integer = {2, 2, 2, 8, 8, 8, 8, 8, 8, 8, 8, 4, 4, 4, _
        8, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8, _
        4, 4, 4, 8, 4, 4, 4, 4, 4, 4, 4, 4, 4, 4, 4, 4, 8, 4, 4, 4, 4, 4}
    ' Quantities that the RS485 reply carries for each type, and the old RS485 reply
    Private ReadOnly OrderSingleEnergy() As Integer = {0, 1, 2, 3, 7, 11, 15, 19, 23, 27, 31, 35, 39}
    Private ReadOnly OrderSingleMulti() As Integer = {0, 1, 2, 3, 7, 11, 15, 19, 23, 27, 31, 35, 39, 43, 49, 52, 56, 60}
    Private ReadOnly OrderOldType() As Integer = {11, 43, 49, 52, 56, 46, 12, 44, 50, 53, 57, 47, _
        13, 45, 51, 54, 58, 48, 0, 0, 60, 55, 14, 59, 42, 6, 18, 10, 22, 26, 34, 30, 38, 0, 0}

    Private Devices As New List(Of Device)
    Private Input As Stream

    Sub Main(ByVal args() As String)
        For Each sArg As String In args
            Dim sParts() As String = sArg.Split(":"c)
            Devices.Add(New Device With {.Address = CInt(sParts(0)), .DeviceType = CInt(sParts(1))})
        Next
        Input = Console.OpenStandardInput()
        Dim Output As Stream = Console.OpenStandardOutput()
        Do
            Dim b As Integer = Input.ReadByte()
            If b < 0 Then Exit Do
            Dim myReply() As Byte
            If b = Asc(":") Or b = Asc("*") Then
                myReply = AnswerText(ReadText(b))
            Else
                ' An RTU request is taken as exactly eight bytes from its first byte, and bytes
                ' missing at the end of input count as 0. Modbus RTU instead ends a frame on a
                ' silence of 3.5 character times.
                Dim myFrame(7) As Byte
                myFrame(0) = CByte(b)
                For i As Integer = 1 To 7
                    myFrame(i) = CByte(Math.Max(Input.ReadByte(), 0))
                Next
                myReply = AnswerRtu(myFrame)
            End If
            If myReply IsNot Nothing Then
                Output.Write(myReply, 0, myReply.Length)
                Output.Flush()
            End If
        Loop
    End Sub

    Private Function ReadText(ByVal nFirst As Integer) As String
        Dim sb As New StringBuilder(ChrW(nFirst))
        Do
            Dim b As Integer = Input.ReadByte()
            If b < 0 Or b = 13 Then Exit Do
            sb.Append(ChrW(b))
        Loop
        Return sb.ToString()
    End Function

    Private Function FindDevice(ByVal nAddress As Integer) As Device
        Return Devices.Find(Function(d) d.Address = nAddress)
    End Function

    Private Function Value(ByVal d As Device, ByVal q As Integer) As Double
        Select Case q
            Case 0 : Return 10 + d.Address Mod 30                   ' firmware
            Case 1 : Return 0                                       ' overflow
            Case 2 : Return d.Address Mod 2                         ' tariff less one
            Case 3 To 10, 15 To 22 : Return Energy(d.ActiveReset, d.ActiveSince, d.Address, q)
            Case 23 To 38 : Return Energy(d.ReactiveReset, d.ReactiveSince, d.Address, q)
            Case 11 To 14 : Return d.Address + (q - 10) / 4         ' active power
            Case 39 To 42 : Return d.Address / 2 + (q - 38) / 4     ' reactive power
            Case 43 To 45 : Return 230 + (q - 42) / 2               ' voltage L-N
            Case 46 To 48 : Return 400 + (q - 45) / 2               ' voltage L-L
            Case 49 To 51 : Return d.Address / 4 + (q - 48)         ' current
            Case 52 To 55 : Return d.Address + (q - 51) / 2         ' apparent power
            Case 56 To 59 : Return 0.75 + (q - 55) / 20             ' power factor
            Case Else : Return 50                                   ' frequency
        End Select
    End Function

    Private Function Energy(ByVal bReset As Boolean, ByVal dSince As DateTime, ByVal nAddress As Integer, ByVal q As Integer) As Double
        Return If(bReset, 0, nAddress * 100 + q) + Math.Floor((DateTime.Now - dSince).TotalMinutes)
    End Function

    Private Sub Reset(ByVal d As Device, ByVal nMask As Integer)
        If (nMask And 1) <> 0 Then
            d.ActiveReset = True
            d.ActiveSince = DateTime.Now
        End If
        If (nMask And 2) <> 0 Then
            d.ReactiveReset = True
            d.ReactiveSince = DateTime.Now
        End If
    End Sub

#Region " Text requests: RS485, old RS485, configuration "

    Private Function AnswerText(ByVal sText As String) As Byte()
        If sText.StartsWith(":") AndAlso IsHex(sText.Substring(1)) Then
            Input.ReadByte()                    ' the LF that ends an ASCII frame
            Return AnswerAscii(sText.Substring(1))
        End If
        Dim sFields() As String = sText.Split(","c)
        Select Case sFields(0)
            Case ":REB", ":REA"
                Dim d As Device = FindDevice(ToNumber(sFields, 1))
                If d Is Nothing OrElse sFields.Length <> 2 OrElse sFields(1) <> CStr(d.Address) Then Return Nothing
                Dim sb As New StringBuilder(d.Address & "#")
                Dim myOrder() As Integer = OrderOldType
                If sFields(0) = ":REB" Then
                    sb.Append(d.DeviceType & "#")
                    myOrder = TypeOrder(d.DeviceType)
                End If
                For Each q As Integer In myOrder
                    sb.Append(Value(d, q).ToString("0.000", CultureInfo.InvariantCulture) & "#")
                Next
                Return Encoding.ASCII.GetBytes(sb.ToString() & vbCr)
            Case ":CMD"
                Dim d As Device = FindDevice(ToNumber(sFields, 1))
                If d Is Nothing OrElse sFields.Length <> 4 OrElse sFields(2) <> "4119" Then Return Nothing
                Reset(d, Math.Max(ToNumber(sFields, 3), 0))
                Return Encoding.ASCII.GetBytes(d.Address & "#" & d.DeviceType & "#" & vbCr)
            Case "*CFG", "*SET", "*MOD"
                If Not WellFormed(sFields) Then Return Encoding.ASCII.GetBytes(vbCrLf & "KO" & vbCrLf)
                If sFields(0) = "*SET" AndAlso sFields(2) = "2" Then Return Encoding.ASCII.GetBytes(vbCrLf)
                Return Encoding.ASCII.GetBytes(vbCrLf & "OK" & vbCrLf)
        End Select
        Return Nothing
    End Function

    Private Function TypeOrder(ByVal nType As Integer) As Integer()
        Select Case nType
            Case 1 : Return Enumerable.Range(0, 61).ToArray()
            Case 2 : Return Enumerable.Range(0, 43).ToArray()
            Case 3 : Return OrderSingleMulti
            Case 4 : Return OrderSingleEnergy
        End Select
        Return New Integer() {}
    End Function

    ' *CFG,p  *SET,type,protocol,dynamic,watchdog  *MOD,mode,speed,parity,stop,address
    Private Function WellFormed(ByVal f() As String) As Boolean
        Select Case f(0)
            Case "*CFG"
                Return f.Length = 2 AndAlso (f(1) = "0" Or f(1) = "1")
            Case "*SET"
                Return f.Length = 5 AndAlso "01".Contains(f(1)) AndAlso f(1).Length = 1 AndAlso _
                    f(2).Length = 1 AndAlso "012".Contains(f(2)) AndAlso f(3).Length = 1 AndAlso _
                    "01".Contains(f(3)) AndAlso f(4).Length = 3 AndAlso ToNumber(f, 4) >= 0
            Case Else
                Return f.Length = 6 AndAlso (f(1) = "0" Or f(1) = "1") AndAlso ToNumber(f, 2) > 0 AndAlso _
                    (f(3) = "N" Or f(3) = "E" Or f(3) = "O") AndAlso (f(4) = "1" Or f(4) = "2") AndAlso _
                    f(5).Length = 3 AndAlso ToNumber(f, 5) >= 1 AndAlso ToNumber(f, 5) <= 247
        End Select
    End Function

    ' The field as a number of digits only, else -1
    Private Function ToNumber(ByVal f() As String, ByVal n As Integer) As Integer
        If n >= f.Length OrElse f(n).Length = 0 OrElse f(n).Length > 6 OrElse Not f(n).All(AddressOf Char.IsDigit) Then Return -1
        Return CInt(f(n))
    End Function

    Private Function IsHex(ByVal s As String) As Boolean
        Return s.Length > 0 AndAlso s.All(AddressOf Uri.IsHexDigit)
    End Function

#End Region

#Region " Modbus RTU and ASCII "

    Private Function AnswerRtu(ByVal myFrame() As Byte) As Byte()
        If Crc(myFrame, 6) <> (myFrame(6) Or (CInt(myFrame(7)) << 8)) Then Return Nothing
        Dim myReply() As Byte = AnswerModbus(myFrame, 6)
        If myReply Is Nothing Then Return Nothing
        Dim nCrc As Integer = Crc(myReply, myReply.Length)
        Return myReply.Concat(New Byte() {CByte(nCrc And &HFF), CByte(nCrc >> 8)}).ToArray()
    End Function

    Private Function AnswerAscii(ByVal sHex As String) As Byte()
        Dim myFrame(sHex.Length \ 2 - 1) As Byte
        For i As Integer = 0 To myFrame.Length - 1
            myFrame(i) = Convert.ToByte(sHex.Substring(2 * i, 2), 16)
        Next
        If myFrame.Length < 3 OrElse Lrc(myFrame, myFrame.Length) <> 0 Then Return Nothing
        Dim myReply() As Byte = AnswerModbus(myFrame, myFrame.Length - 1)
        If myReply Is Nothing Then Return Nothing
        Dim sb As New StringBuilder(":")
        For Each b As Byte In myReply
            sb.Append(b.ToString("X2"))
        Next
        sb.Append(CByte((256 - Lrc(myReply, myReply.Length)) And &HFF).ToString("X2"))
        Return Encoding.ASCII.GetBytes(sb.ToString() & vbCrLf)
    End Function

    ' Request without its check bytes; the reply is returned without them too
    Private Function AnswerModbus(ByVal myFrame() As Byte, ByVal nLength As Integer) As Byte()
        ' A request to address 0 is answered only by a device given address 0 on the command line.
        ' In Modbus, 0 is the broadcast address, whose writes every slave carries out without
        ' replying.
        Dim d As Device = FindDevice(myFrame(0))
        If d Is Nothing OrElse nLength < 6 Then Return Nothing
        Dim nRegister As Integer = (CInt(myFrame(2)) << 8) Or myFrame(3)
        Dim nValue As Integer = (CInt(myFrame(4)) << 8) Or myFrame(5)
        Select Case myFrame(1)
            Case 3
                ' A register count of 0 gets exception code 2 here, and no upper bound of 125
                ' registers is checked. The Modbus standard answers any count outside 1 to 125
                ' with exception code 3.
                If nRegister < MAP_START OrElse nValue = 0 OrElse nRegister + nValue > MAP_START + MAP_REGISTERS Then
                    Return New Byte() {myFrame(0), &H83, 2}
                End If
                Dim myMap() As Byte = BuildMap(d)
                Dim myReply(2 + 2 * nValue) As Byte
                myReply(0) = myFrame(0)
                myReply(1) = 3
                myReply(2) = CByte(2 * nValue)
                Array.Copy(myMap, 2 * (nRegister - MAP_START), myReply, 3, 2 * nValue)
                Return myReply
            Case 6
                If nRegister = REG_VALUE_FORMAT Then
                    d.ValueFormat = nValue
                ElseIf nRegister = REG_RESET Then
                    Reset(d, nValue)
                Else
                    Return New Byte() {myFrame(0), &H86, 2}
                End If
                Return myFrame.Take(nLength).ToArray()
        End Select
        Return New Byte() {myFrame(0), CByte(myFrame(1) Or &H80), 1}
    End Function

    ' Registers from 4099: type, firmware, overflow, tariff, value format (first byte of 4117), then
    ' the quantities from 4119 in their sizes
    Private Function BuildMap(ByVal d As Device) As Byte()
        Dim myMap(2 * MAP_REGISTERS - 1) As Byte
        myMap(0) = CByte(d.DeviceType)
        myMap(2) = CByte(Value(d, 0))
        myMap(4) = CByte(Value(d, 1))
        PutValue(myMap, 6, 4, Value(d, 2), d.ValueFormat)
        myMap(2 * (REG_VALUE_FORMAT - MAP_START)) = CByte(d.ValueFormat)
        Dim nPos As Integer = 2 * (REG_RESET + 1 - MAP_START)
        For q As Integer = 3 To Sizes.Length - 1
            PutValue(myMap, nPos, Sizes(q), Value(d, q), d.ValueFormat)
            nPos += Sizes(q)
        Next
        Return myMap
    End Function

    ' Format 0: a float, low byte first (a QW uses its first four bytes). Format 1: value * 10000 as
    ' an integer, words swapped as the program decodes them; a QW holds the part above 10^9 first.
    Private Sub PutValue(ByVal myMap() As Byte, ByVal nPos As Integer, ByVal nSize As Integer, ByVal v As Double, ByVal nFormat As Integer)
        If nFormat = 0 Then
            BitConverter.GetBytes(CSng(v)).CopyTo(myMap, nPos)
        Else
            Dim n As Long = CLng(Math.Round(v * 10000))
            If nSize = 4 Then
                PutSwapped(myMap, nPos, CInt(n))
            Else
                PutSwapped(myMap, nPos, CInt(n \ 1000000000))
                PutSwapped(myMap, nPos + 4, CInt(n Mod 1000000000))
            End If
        End If
    End Sub

    Private Sub PutSwapped(ByVal myMap() As Byte, ByVal nPos As Integer, ByVal n As Integer)
        myMap(nPos) = CByte((n >> 16) And &HFF)
        myMap(nPos + 1) = CByte((n >> 24) And &HFF)
        myMap(nPos + 2) = CByte(n And &HFF)
        myMap(nPos + 3) = CByte((n >> 8) And &HFF)
    End Sub

    Private Function Crc(ByVal myFrame() As Byte, ByVal nLength As Integer) As Integer
        Dim nCrc As Integer = &HFFFF
        For i As Integer = 0 To nLength - 1
            nCrc = nCrc Xor myFrame(i)
            For n As Integer = 0 To 7
                nCrc = If((nCrc And 1) = 1, (nCrc >> 1) Xor &HA001, nCrc >> 1)
            Next
        Next
        Return nCrc
    End Function

    ' Byte sum; a frame whose LRC is right sums to 0
    Private Function Lrc(ByVal myFrame() As Byte, ByVal nLength As Integer) As Integer
        Dim nSum As Integer = 0
        For i As Integer = 0 To nLength - 1
            nSum = (nSum + myFrame(i)) And &HFF
        Next
        Return nSum
    End Function

#End Region

End Module
