Imports System.Threading
Imports SocketServer.Rs485_Modbus_Protocol

''' <summary>The parsing rules a poll or command rests on, with the test playing the device.</summary>
Public Class ProtocolTests

    ''' <summary>sReply is text with | for CR, or hex after 0x.</summary>
    <Theory>
    <InlineData(Protocols.RS485, "13#4#1#|", ErrCodes.INVALID_ID_RESPONSE)>
    <InlineData(Protocols.RS485, "12#4#1#2#", ErrCodes.MISSING_TERMINATOR)>
    <InlineData(Protocols.RS485, "12#0#|", ErrCodes.NO_IR_COMMUNICATION)>
    <InlineData(Protocols.OLD_RS485, "13#1#2#|", ErrCodes.INVALID_ID_RESPONSE)>
    <InlineData(Protocols.MODBUS_RTU, "0x0D83025132", ErrCodes.INVALID_ID_RESPONSE)>
    <InlineData(Protocols.MODBUS_RTU, "0x0C83020000", ErrCodes.CRC_ERROR)>
    <InlineData(Protocols.MODBUS_RTU, "0x0C83025132", ErrCodes.INVALID_REGISTER_ADDRESS)>
    <InlineData(Protocols.MODBUS_ASCII, ":0C830200|" & vbLf, ErrCodes.CRC_ERROR)>
    <InlineData(Protocols.CONFIG, "|" & vbLf & "KO|" & vbLf, ErrCodes.CMD_REJECTED)>
    Public Sub BadRepliesAreRefused(ByVal nProtocol As Protocols, ByVal sReply As String, ByVal nError As ErrCodes)
        ' For text replies, each | becomes a CR and any vbLf is kept as it stands.
        Dim myReply() As Byte = Text.Encoding.ASCII.GetBytes(sReply.Replace("|", vbCr))
        If sReply.StartsWith("0x") Then
            ' Range(1, Length \ 2 - 1) skips the "0x" pair; for example, "0xABCD" has length 6, so
            ' i runs 1 and 2 and bytes are read from offsets 2 and 4.
            myReply = Enumerable.Range(1, sReply.Length \ 2 - 1).Select(Function(i) Convert.ToByte(sReply.Substring(2 * i, 2), 16)).ToArray()
        End If
        ' With no devices, the far end is DEV, which the test plays itself.
        Using myLine As New SerialLine()
            Dim myRMP As New SocketServer.Rs485_Modbus_Protocol
            Assert.True(myRMP.OpenComPort(0, "19200", "None", "1"))
            myRMP.Protocol = nProtocol
            ' The device thread starts before the request is sent, and it spins on Read until the
            ' request reaches DEV.
            Dim myDevice As Thread = myLine.Reply(myReply)
            ' CONFIG goes through ChangeInterfaceProtocol while the other protocols poll address
            ' 12; both calls must return False.
            Assert.False(If(nProtocol = Protocols.CONFIG, myRMP.ChangeInterfaceProtocol(True), myRMP.Poll("12")))
            ' Joining first ensures the reply has been written and DEV closed before the port is
            ' closed.
            myDevice.Join()
            myRMP.CloseComPort()
            Assert.Equal(nError, CType(myRMP.ErrorCode, ErrCodes))
        End Using
    End Sub

    <Fact>
    Public Sub WriteOfARegisterTheDeviceLacksIsRefused()
        Using myLine As New SerialLine("12:1")
            Dim myRMP As New SocketServer.Rs485_Modbus_Protocol
            Assert.True(myRMP.OpenComPort(0, "19200", "None", "1"))
            myRMP.Protocol = Protocols.MODBUS_RTU
            ' The simulator plays address 12, and the device refuses the write to register 4200.
            Assert.False(myRMP.ModbusWriteSingleRegister("12", 4200, 1))
            myRMP.CloseComPort()
            Assert.Equal(ErrCodes.INVALID_REGISTER_ADDRESS, CType(myRMP.ErrorCode, ErrCodes))
        End Using
    End Sub

End Class
