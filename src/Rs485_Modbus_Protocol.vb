' Talks to energy counters over a serial port. Request frames are built for a line-based RS485
' text protocol (new and old variants), Modbus RTU, Modbus ASCII, or a set of configuration
' commands, chosen by Protocol. Each public request writes its frame through moRS232, raises
' MsgSent and then calls DoRead, which reads one reply, raises MsgReceived and passes the bytes to
' the parser that matches Protocol. Parsers fill sValues, CounterType and RecordCount, and every
' failure goes through SetError, which also resets CounterType and RecordCount. OpenComPort must
' run first because it creates moRS232; GetValue and GetQuantity then read results by display row.
Imports System.Threading
Public Class Rs485_Modbus_Protocol

#Region " Constants "

    ''' <summary>
    ''' Upper bound of sValues; VB array bounds are inclusive, so sValues holds 101 entries, indexes
    ''' 0 to 100. OUT_OF_BOUND (101) is one past the last index and serves as the 'no mapping'
    ''' result of GetQuantityIndex.
    ''' </summary>
    Private Const MAX_VALUES As Integer = 100

    'Risposta extra range:
    Private Const OUT_OF_BOUND As Integer = 101

    ' Return Error code
    Public Enum ErrCodes As Integer
        ''' <summary>
        ''' SetError uses these values directly as indexes into errItArray, errEngArray and
        ''' errDeArray, so the enum order must match the text order; each array has 19 entries, 0
        ''' (OK) through 18 (LAST).
        ''' </summary>
        OK = 0
        NO_ANSWER
        OPEN_COM_FAILED
        INVALID_ID
        INDEX_OUT_OF_BOUNDARY
        INVALID_ID_RESPONSE
        MISSING_TERMINATOR
        INCOMPLETE_RESPONSE
        INVALID_FRAME_LENGTH
        CRC_ERROR
        INVALID_MODBUS_ADR
        FUNCTION_NOT_SUPPORTED
        INVALID_REGISTER_ADDRESS
        WRITE_REGISTER_FAILURE
        NO_PROTOCOL
        CMD_REJECTED
        NO_IR_COMMUNICATION
        INVALID_DEVICE_TYPE
        LAST
    End Enum

    ' Protocols
    Public Enum Protocols As Integer
        ''' <summary>
        ''' Each request method picks its frame builder from this value, and DoRead picks its parser
        ''' from it; NONE, or any value not listed, makes DoRead report NO_PROTOCOL.
        ''' </summary>
        NONE = 0
        RS485
        MODBUS_RTU
        MODBUS_ASCII
        CONFIG
        OLD_RS485
    End Enum

    ' Counter types
    Public Enum CounterTypes As Integer
        ''' <summary>
        ''' Values index typeEngArray and typeItArray, and CT_ERROR (4) selects the unidentified
        ''' text.
        ''' </summary>
        SINGLE_ENERGY = 0
        SINGLE_MULTI
        THREE_ENERGY
        THREE_MULTI
        ''' <summary>
        ''' SetError forces CounterType to this value on every error; outside OLD_RS485,
        ''' GetQuantityIndex then maps no row at all.
        ''' </summary>
        CT_ERROR
    End Enum

    ' Return values from parsing
    Private Enum ParsingCodes As Integer
        PARSE_ERROR = -1
        PARSE_ACK = 0
        PARSE_LONG_FRAME
    End Enum

    ' Modbus holding register addresses
    Private Const MB_START_ADR As Integer = 4099
    ''' <summary>
    ''' The first read block starts here (4099 = &amp;H1003); Poll reads MB_REG_NUMBER registers
    ''' from it, covering 4099 to 4198, and starts the second block at MB_START2_ADR - 2 = 4197, so
    ''' 4197 and 4198 are read twice.
    ''' </summary>
    Private Const MB_START2_ADR As Integer = 4199
    ''' <summary>
    ''' ChangeValueFormat writes this register: 0 selects the float format and 1 the hex word format
    ''' that ParseDataModbus decodes.
    ''' </summary>
    Private Const MB_VALUE_FORMAT_ADR As Integer = 4117
    ''' <summary>
    ''' Under Modbus, ResetEnergyCounters writes this register, with bit 0 for active energy and bit
    ''' 1 for reactive energy.
    ''' </summary>
    Private Const MB_RESET_CMD_ADR As Integer = 4118
    Private Const MB_REG_NUMBER As Integer = 100

    ' Modbus Functions
    Private Const MB_READ_HOLDING_REGISTERS As Integer = &H3
    ''' <summary>
    ''' Function 3 reads holding registers and function 6 writes one register; a write reply echoes
    ''' function 6, which is why MB_RSP_ACK has the same value.
    ''' </summary>
    Private Const MB_WRITE_SINGLE_REGISTER As Integer = &H6
    Private Const MB_RSP_ACK As Integer = &H6
    ''' <summary>
    ''' Function byte of a read exception reply: 3 with the high bit set, which is how Modbus marks
    ''' exceptions.
    ''' </summary>
    Private Const MB_RSP_READ_NAK As Integer = &H83

    ''' <summary>
    ''' The write counterpart: function 6 with the high bit set.
    ''' </summary>
    Private Const MB_RSP_ERROR As Integer = &H86

    ' Rtu format
    ' Error codes: 2 cifre
    Private Const RTU_MODBUS_ADR As Integer = 0         ' 2 cifre
    ''' <summary>
    ''' Byte offsets into the reply to the first read block, counted from the address byte; under
    ''' Modbus ASCII they apply to the decoded bytes, not to the hex characters.
    ''' </summary>
    Private Const RTU_MODBUS_FUNCTION As Integer = 1    ' 2 cifre
    Private Const RTU_MODBUS_ERR_CODE As Integer = 2    ' 2 cifre
    ' Device info
    Private Const RTU_DEVICE_TYPE As Integer = 3        ' 2 cifre: 00-04 (vedi CounterType)
    ' Hw version: 
    Private Const RTU_FW_VERSION As Integer = 5         ' 2 cifre: Hex di 1-40 (10.0 - 40.0)
    ' Overflow:
    Private Const RTU_OVERFLOW As Integer = 7           ' 2 cifre: Hex di 0-30
    ' Tariff:
    Private Const RTU_TARIFF As Integer = 9             ' 2 cifre: Hex di 0-30
    ' Strumento Proibito:
    Private Const RTU_PID As Integer = 13               ' 2 cifre: Hex di 0-30
    ' Format per calcolo flotanti:
    '00 (standard) -> Hex di: Il numero passato vale 'x' volte il formato di visualizzazione scelto
    '01 (dwords) -> Ogni word è scritto tutto in hex, si leggono prima i 4 msb quindi i 4 lsb

    Private Const RTU_VALUE_FORMAT As Integer = 39      ' 2 cifre: !!!!!!!! Fake lo restituisce sempre the same
    ''' <summary>
    ''' Also the highest display row GetQuantityIndex accepts for a three-phase energy counter (rows
    ''' 0 to 42), and it appears as an entry of orderOldType.
    ''' </summary>
    Private Const RTU_RESET_CMD As Integer = 42         ' 2 ecifre
    ''' <summary>
    ''' Offset of the first value that the loop in ParseDataModbus parses in the first block; later
    ''' blocks start at byte 3, right after the address, function and byte count.
    ''' </summary>
    Private Const RTU_FIRST_VALUE As Integer = 43       ' From 9 to 14 = 6 byte * 

    ''' <summary>
    ''' Shortest reply accepted at all, the size of an RTU exception reply: address, function, code
    ''' and two CRC bytes. Under ASCII the check runs on the raw character count, before decoding.
    ''' </summary>
    Private Const RTU_MINIMUM_LENGTH As Integer = 5

    ''' <summary>
    ''' A read reply that is not an exception must reach this many bytes (decoded bytes under ASCII)
    ''' before any value is parsed.
    ''' </summary>
    Private Const RTU_MINIMUM_DATA_LENGTH As Integer = 20

    ''' <summary>
    ''' Width in bytes of one value in the size tables: one, two or four 16-bit registers.
    ''' </summary>
    Private Const WR As Integer = 2
    Private Const DW As Integer = 4
    Private Const QW As Integer = 8

    ''' <summary>
    ''' RecordCount for three-phase counters; these equal the lengths of nSizeThreeEnergy (43) and
    ''' nSizeThreeMulti (61).
    ''' </summary>
    Private Const RTU_THREE_ENERGY_RECORDS As Integer = 43
    Private Const RTU_THREE_MULTI_RECORDS As Integer = 61

#End Region

#Region " Events "

    ''' <summary>
    ''' Carries text notices; OpenComPort and CloseComPort raise it.
    ''' </summary>
    Delegate Sub MsgDiagnosticEventHandler(ByVal sDiagnostic As String)
    Public Event MsgDiagnostic As MsgDiagnosticEventHandler

    'Definiamo un Delegate sub con nome MsgReceivedEventHandler
    ' questo diventa un nuovo tipo di dato da usare nella Dim degli oggetti
    Delegate Sub MsgReceivedEventHandler(ByVal myBuffer() As Byte, ByVal nLength As Integer, ByVal bHexDump As Boolean)
    ''' <summary>
    ''' bHexDump is passed True only for Modbus RTU frames, which are binary; every text frame
    ''' passes False.
    ''' </summary>
    Delegate Sub MsgSentEventHandler(ByVal myBuffer() As Byte, ByVal bHexDump As Boolean)

    ''' <summary>
    ''' DoRead raises this with the whole receive buffer and the number of bytes read; under Modbus
    ''' ASCII it fires before parsing, so listeners see the raw characters.
    ''' </summary>
    Public Event MsgReceived As MsgReceivedEventHandler
    Public Event MsgSent As MsgSentEventHandler

#End Region

#Region " Attributes "

    Private WithEvents moRS232 As Rs232
    ''' <summary>
    ''' Byte count of the last read; under ASCII, ParseDataModbus replaces it with the decoded
    ''' count.
    ''' </summary>
    Private nRead As Integer
    ''' <summary>
    ''' Receive buffer from the last DoRead. Under ASCII it is replaced by the decoded bytes, and
    ''' AsciiToHex also rewrites the received characters in place.
    ''' </summary>
    Private myBuffer() As Byte
    Private cReadAddress As Byte

    ' Array of read values
    Private sValues(MAX_VALUES) As String
    ''' <summary>
    ''' ID of the last request. The RS485 parsers compare it as text with the reply's ID field;
    ''' Modbus compares CInt of it with the address byte.
    ''' </summary>
    Private sRspPollID As String
    ''' <summary>
    ''' Next value index that ParseDataModbus fills. Poll sets it to 0 before the first Modbus
    ''' reply, which marks that reply as the header block. The index carries over between the three
    ''' reads Poll makes, so each later block continues the sequence.
    ''' </summary>
    Private nRtuRegisterIndex As Integer
    ''' <summary>
    ''' Value format byte read from the first Modbus block (offset 39): 0 decodes values as Single,
    ''' and 1 assembles them from hex text.
    ''' </summary>
    Private nRtuFormat As Integer
    ''' <summary>
    ''' Width table picked from the device type in the first Modbus block and indexed by
    ''' nRtuRegisterIndex; its length decides when parsing stops.
    ''' </summary>
    Private nRtuRegisterSize() As Integer

    ' Lunghezza attesa dei valori delle grandezze, in base a indice
    Private nSizeSingleEnergy() As Integer = {WR, WR, WR, _
                                            QW, QW, _
                                            DW, _
                                            QW, QW, _
                                            QW, QW, _
                                            QW, QW, _
                                            DW}
    ''' <summary>
    ''' nSizeSingleEnergy above and this table hold 13 and 18 widths, matching the lengths of
    ''' orderSingleEnergy and orderSingleMulti.
    ''' </summary>
    Private nSizeSingleMulti() As Integer = {WR, WR, WR, _
                                            QW, QW, _
                                            DW, _
                                            QW, QW, _
                                            QW, QW, _
                                            QW, QW, _
                                            DW, _
                                            DW, _
                                            DW, _
                                            DW, _
                                            DW,
                                            DW}
    ''' <summary>
    ''' 43 widths: three WR header entries, then groups of eight QW energies and three DW powers,
    ''' ending with DW DW DW QW.
    ''' </summary>
    Private nSizeThreeEnergy() As Integer = {WR, WR, WR, _
                                            QW, QW, QW, QW, QW, QW, QW, QW, _
                                            DW, DW, DW, _
                                            QW, QW, QW, QW, QW, QW, QW, QW, _
                                            QW, QW, QW, QW, QW, QW, QW, QW, _
                                            QW, QW, QW, QW, QW, QW, QW, QW, _
                                            QW, _
                                            DW, DW, DW, QW}

    ''' <summary>
    ''' 61 widths; the first 43 equal nSizeThreeEnergy. ParseDataModbus assigns this table for every
    ''' recognized device type. WR appears only at indexes 0 to 2, which come from the header bytes,
    ''' so the value loop meets only DW and QW.
    ''' </summary>
    Private nSizeThreeMulti() As Integer = {WR, WR, WR, _
                                            QW, QW, QW, QW, QW, QW, QW, QW, _
                                            DW, DW, DW, _
                                            QW, QW, QW, QW, QW, QW, QW, QW, _
                                            QW, QW, QW, QW, QW, QW, QW, QW, _
                                            QW, QW, QW, QW, QW, QW, QW, QW, _
                                            QW, _
                                            DW, DW, DW, QW, _
                                            DW, DW, DW, DW, DW, DW, DW, DW, _
                                            DW, DW, DW, DW, QW, _
                                            DW, DW, DW, DW, DW}

#End Region

#Region " Properties "

    ''' <summary>
    ''' Last error text. SetError sets it, and so do the exception handlers in DoRead and
    ''' ParseDataModbus, with an 'Error: ' prefix.
    ''' </summary>
    Private _ReadErrorMessage As String
    Private _COMPort As Int32

    ''' <summary>
    ''' Written by the parsers and by SetError. It indexes typeEngArray and typeItArray and selects
    ''' the row table in GetQuantityIndex.
    ''' </summary>
    Public Property CounterType() As Int32

    ''' <summary>
    ''' 'it-IT' and 'de-DE' select Italian and German error texts; any other value, including
    ''' Nothing, falls back to English. Type and quantity texts exist only in Italian and English.
    ''' </summary>
    Public Property Language() As String
    Public Property Protocol() As Protocols
    ''' <summary>
    ''' Number of values from the last successful parse, or the type's record count under Modbus;
    ''' SetError sets it to 0.
    ''' </summary>
    Public ReadOnly Property RecordCount() As Int32

    Public ReadOnly Property GetErrorMessage() As String
        Get
            Return _ReadErrorMessage
        End Get
    End Property

    ''' <summary>
    ''' Only SetError writes this, so a successful call leaves the previous code in place.
    ''' </summary>
    Public ReadOnly Property ErrorCode() As Integer
    Public Property COMBaudRate() As String

    ''' <summary>
    ''' Setting the port also rewrites the Italian and English texts for OPEN_COM_FAILED with the
    ''' one-based port name: value 0 gives 'COM1 port opening failed!'.
    ''' </summary>
    Public Property COMPort() As Int32
        Set(ByVal value As Int32)
            Me._COMPort = value
            Me.errItArray(2) = "Apertura porta COM" & value + 1 & " fallita!"
            Me.errEngArray(2) = "COM" & value + 1 & " port opening failed!"
        End Set
        Get
            Return Me._COMPort
        End Get
    End Property

#End Region

#Region " Besed on counter  type "

    ''' <summary>
    ''' Both type text arrays must keep five entries in CounterTypes order.
    ''' </summary>
    Private typeEngArray() As String = {"Single phase energy counter", _
                                        "Single phase multicounter", _
                                        "Three phase energy counter", _
                                        "Three phase multicounter", _
                                        "Unidentified type"}

    Private typeItArray() As String = {"Contatore di energia monofase", _
                                        "Analizzatore monofase", _
                                        "Contatore di energia trifase", _
                                        "Analizzatore trifase", _
                                        "Tipo sconosciuto"}

#End Region

#Region " Counter record order "

    ' Indici relativi al LOv di ogni tipo di contatore (default)
    ' Modbus
    ' Vedi tabella in documento
    Private orderSingleEnergy() As Integer = {0, 1, 2, 3, 7, 11, 15, 19, 23, 27, 31, 35, RTU_VALUE_FORMAT}
    ''' <summary>
    ''' Maps a display row to a value index for single-phase counters; under Modbus GetValue uses
    ''' it, and GetQuantity uses it for the text. orderSingleEnergy above maps row 4 to 7 and row 12
    ''' to RTU_VALUE_FORMAT (39). This table repeats those 13 rows and adds five more, ending at 60.
    ''' </summary>
    Private orderSingleMulti() As Integer = {0, 1, 2, 3, 7, 11, 15, 19, 23, 27, 31, 35, RTU_VALUE_FORMAT, 43, 49, 52, 56, 60}

#End Region

#Region " Counter record order "
    ' Indici relativi al LOv degli strumenti vecchio tipo 
    ' for compatibility
    Private orderOldType() As Integer = {11, 43, 49, 52, 56, 46, _
                                        12, 44, 50, 53, 57, 47, _
                                        RTU_PID, 45, 51, 54, 58, 48, _
                                        0, 0, 60, 55, 14, 59, _
                                        RTU_RESET_CMD, 6, 18, 10, 22, 26, 34, 30, 38, _
                                        0, 0} ' old serial number
#End Region

#Region " Quantity texts "

    ''' <summary>
    ''' Quantity texts indexed by value index, 0 to 60; GetQuantity pads the chosen text. The
    ''' Italian array below must keep the same 61 entries in the same order.
    ''' </summary>
    Private qtyEngArray() As String = {"Fw version", _
                                    "Overflow", _
                                    "Tariff", _
                                    "Active energy T1,import L1 (kWh)", _
                                    "Active energy T1,import L2 (kWh)", _
                                    "Active energy T1,import L3 (kWh)", _
                                    "Active energy T1,import Total (kWh)", _
                                    "Active energy T2,import L1 (kWh)", _
                                    "Active energy T2,import L2 (kWh)", _
                                    "Active energy T2,import L3 (kWh)", _
                                    "Active energy T2,import Total (kWh)", _
                                    "Active power L1 (kW)", _
                                    "Active power L2 (kW)", _
                                    "Active power L3 (kW)", _
                                    "Active power Total (kW)", _
                                    "Active energy T1,export L1 (kWh)", _
                                    "Active energy T1,export L2 (kWh)", _
                                    "Active energy T1,export L3 (kWh)", _
                                    "Active energy T1,export Total (kWh)", _
                                    "Active energy T2,export L1 (kWh)", _
                                    "Active energy T2,export L2 (kWh)", _
                                    "Active energy T2,export L3 (kWh)", _
                                    "Active energy T2,export Total (kWh)", _
                                    "Reactive energy T1,import L1 (kVARh)", _
                                    "Reactive energy T1,import L2 (kVARh)", _
                                    "Reactive energy T1,import L3 (kVARh)", _
                                    "Reactive energy T1,import Total (kVARh)", _
                                    "Reactive energy T2,import L1 (kVARh)", _
                                    "Reactive energy T2,import L2 (kVARh)", _
                                    "Reactive energy T2,import L3 (kVARh)", _
                                    "Reactive energy T2,import Total (kVARh)", _
                                    "Reactive energy T1,export L1 (kVARh)", _
                                    "Reactive energy T1,export L2 (kVARh)", _
                                    "Reactive energy T1,export L3 (kVARh)", _
                                    "Reactive energy T1,export Total (kVARh)", _
                                    "Reactive energy T2,export L1 (kVARh)", _
                                    "Reactive energy T2,export L2 (kVARh)", _
                                    "Reactive energy T2,export L3 (kVARh)", _
                                    "Reactive energy T2,export Total (kVARh)", _
                                    "Reactive power L1 (kVAR)", _
                                    "Reactive power L2 (kVAR)", _
                                    "Reactive power L3 (kVAR)", _
                                    "Reactive power Total (kVAR)", _
                                    "Voltage L1-N (V)", _
                                    "Voltage L2-N (V)", _
                                    "Voltage L3-N (V)", _
                                    "Voltage L1-L2 (V)", _
                                    "Voltage L2-L3 (V)", _
                                    "Voltage L3-L1 (V)", _
                                    "Current L1 (A)", _
                                    "Current L2 (A)", _
                                    "Current L3 (A)", _
                                    "Apparent power L1 (kVA)", _
                                    "Apparent power L2 (kVA)", _
                                    "Apparent power L3 (kVA)", _
                                    "Apparent power total (kVA)", _
                                    "Power factor cos phi L1", _
                                    "Power factor cos phi L2", _
                                    "Power factor cos phi L3", _
                                    "Power factor cos phi Total", _
                                    "Frequency (Hz)"}

    Private qtyItArray() As String = {"Versione fw", _
                                    "Overflow", _
                                    "Tariffa", _
                                    "Energia attiva T1,assorbita L1 (kWh)", _
                                    "Energia attiva T1,assorbita L2 (kWh)", _
                                    "Energia attiva T1,assorbita L3 (kWh)", _
                                    "Energia attiva T1,assorbita Totale (kWh)", _
                                    "Energia attiva T2,assorbita L1 (kWh)", _
                                    "Energia attiva T2,assorbita L2 (kWh)", _
                                    "Energia attiva T2,assorbita L3 (kWh)", _
                                    "Energia attiva T2,assorbita Totale (kWh)", _
                                    "Potenza attiva L1 (kW)", _
                                    "Potenza attiva L2 (kW)", _
                                    "Potenza attiva L3 (kW)", _
                                    "Potenza attiva totale (kW)", _
                                    "Energia attiva T1,generata L1 (kWh)", _
                                    "Energia attiva T1,generata L2 (kWh)", _
                                    "Energia attiva T1,generata L3 (kWh)", _
                                    "Energia attiva T1,generata Totale (kWh)", _
                                    "Energia attiva T2,generata L1 (kWh)", _
                                    "Energia attiva T2,generata L2 (kWh)", _
                                    "Energia attiva T2,generata L3 (kWh)", _
                                    "Energia attiva T2,generata Totale (kWh)", _
                                    "Energia reattiva T1,assorbita L1 (kvarh)", _
                                    "Energia reattiva T1,assorbita L2 (kvarh)", _
                                    "Energia reattiva T1,assorbita L3 (kvarh)", _
                                    "Energia reattiva T1,assorbita Totale (kvarh)", _
                                    "Energia reattiva T2,assorbita L1 (kvarh)", _
                                    "Energia reattiva T2,assorbita L2 (kvarh)", _
                                    "Energia reattiva T2,assorbita L3 (kvarh)", _
                                    "Energia reattiva T2,assorbita Totale (kvarh)", _
                                    "Energia reattiva T1,generata L1 (kvarh)", _
                                    "Energia reattiva T1,generata L2 (kvarh)", _
                                    "Energia reattiva T1,generata L3 (kvarh)", _
                                    "Energia reattiva T1,generata Totale (kvarh)", _
                                    "Energia reattiva T2,generata L1 (kvarh)", _
                                    "Energia reattiva T2,generata L2 (kvarh)", _
                                    "Energia reattiva T2,generata L3 (kvarh)", _
                                    "Energia reattiva T2,generata Totale (kvarh)", _
                                    "Potenza reattiva L1 (kvar)", _
                                    "Potenza reattiva L2 (kvar)", _
                                    "Potenza reattiva L3 (kvar)", _
                                    "Potenza reattiva Totale (kvar)", _
                                    "Tensione L1-N (V)", _
                                    "Tensione L2-N (V)", _
                                    "Tensione L3-N (V)", _
                                    "Tensione L1-L2 (V)", _
                                    "Tensione L2-L3 (V)", _
                                    "Tensione L3-L1 (V)", _
                                    "Corrente L1 (A)", _
                                    "Corrente L2 (A)", _
                                    "Corrente L3 (A)", _
                                    "Potenza apparente L1 (kVA)", _
                                    "Potenza apparente L2 (kVA)", _
                                    "Potenza apparente L3 (kVA)", _
                                    "Potenza apparente Totale (kVA)", _
                                    "Cos phi L1", _
                                    "Cos phi L2", _
                                    "Cos phi L3", _
                                    "Cos phi Totale", _
                                    "Frequenza (Hz)"}

#End Region

#Region " Error texts "

    ''' <summary>
    ''' Error texts indexed by ErrCodes; the COMPort setter rewrites entry 2.
    ''' </summary>
    Private errItArray() As String = {"Nessun errore", _
                                        "Nessuna risposta dal contatore", _
                                        "Apertura porta COM fallita!", _
                                        "Poll ID non valido", _
                                        "Indice fuori dall'intervallo di validità", _
                                        "Risposta al poll: ID non valido", _
                                        "Terminatore <CR> mancante", _
                                        "Risposta non completa", _
                                        "Lunghezza della risposta non valida", _
                                        "Errore nel CRC", _
                                        "L'indirizzo Modbus non è valido", _
                                        "L'interfaccia non supporta la funzione richiesta", _
                                        "L'interfaccia segnala che l'indirizzo" & Chr(13) & Chr(10) & "o il numero di registri richiesti non è valido", _
                                        "L'interfaccia ha fallito la scrittura del registro", _
                                        "Nessun protocollo selezionato", _
                                        "Comando rifutato dall'interafccia", _
                                        "La comunicazione IR tra interfaccia e contatore non è attiva" & Chr(13) & Chr(10) & "Gli ultimi dati ricevuti sono archiviati nella memoria interna dell'interfaccia", _
                                        "Tipo strumento non valido", _
                                        "Ultimo"}

    Private errEngArray() As String = {"No error", _
                                        "No answer from the counter", _
                                        "COM port opening failed!", _
                                        "Invalid poll ID", _
                                        "Index out of boundary", _
                                        "Poll response: invalid ID", _
                                        "Terminatore <CR> mancante", _
                                        "Incomplete response", _
                                        "Invalid response length", _
                                        "CRC error", _
                                        "Invalid Modbus address", _
                                        "The remote interface doesn't support the request function", _
                                        "The remote interface reports an invalid register address" & Chr(13) & Chr(10) & "or an invalid number of requested registers", _
                                        "The remote interface failed to write the register", _
                                        "No protocol selected", _
                                        "Command rejected by the interface", _
                                        "The IR communication between the interface and the counter is inactive." & Chr(13) & Chr(10) & "The last data received are stored in the interface internal memory.", _
                                        "Invalid device type", _
                                        "Last"}

    ''' <summary>
    ''' SetError uses this array only when Language is 'de-DE'.
    ''' </summary>
    Private errDeArray() As String = {"Kein Fehler", _
                                        "keine Antwort von Zähler", _
                                        "Öffnung COM-Port fehlgeschlagen!", _
                                        "Poll ID ungültig", _
                                        "Index außerhalb des zulässigen Intervalls ", _
                                        "Antwort an Poll: ID ungültig", _
                                        "<CR> nicht vorhaben", _
                                        "Antwort unvollständig ", _
                                        "Länge der Antwort unzulässig", _
                                        "Fehler in CRC", _
                                        "Modbus-Adresse ungültig", _
                                        "Funktion wird von der Schnittstelle nicht unterstützt", _
                                        "Die Schnittstelle meldet, daß die Adresse" & Chr(13) & Chr(10) & "oder die Anzahl der beantragten Verzeichnisse unzulässig ist", _
                                        "Schnittstelle hat die Eintragung des Verzeichnisses nicht ausgeführt", _
                                        "kein Protokoll selektioniert", _
                                        "Steuerbefehl von Schnittstelle verweigert", _
                                        "IR-Übertragung zwischen Schnittstelle und Zähler nicht aktiviert " & Chr(13) & Chr(10) & "die zuletzt eingegangenen Daten wurden im internen Speicher der Schnittstelle archiviert", _
                                        "Instrumententyp ungültig", _
                                        "Last"}

#End Region

    ' Change value format
    Public Function ChangeValueFormat(ByVal sID As String, ByVal bFloat As Boolean) As Boolean

        ' Writes MB_VALUE_FORMAT_ADR with 0 when bFloat is set and 1 otherwise, then reads the
        ' echo with DoRead(True). The purge drops stale bytes so the read sees only this reply.
        ' Every protocol except MODBUS_RTU takes the ASCII branch.
        moRS232.PurgeBuffer(Rs232.PurgeBuffers.RXClear Or Rs232.PurgeBuffers.TxClear)

        If Protocol = Protocols.MODBUS_RTU Then
            Dim myPollFrame(7) As Byte
            Dim nCrc As Integer

            sRspPollID = sID
            ' CInt raises on a non-numeric ID, and the Byte store raises above 255. Nothing here
            ' catches either, so the exception reaches the caller; CheckModbusAddress limits IDs
            ' to 1..247.
            myPollFrame(0) = CInt(sID)

            ' Function
            myPollFrame(1) = MB_WRITE_SINGLE_REGISTER
            ' The register address goes big-endian: 4117 = &H1015 gives bytes &H10 and &H15. The
            ' high byte of the value is always 0.
            myPollFrame(2) = (MB_VALUE_FORMAT_ADR And &HFF00) >> 8
            myPollFrame(3) = (MB_VALUE_FORMAT_ADR And &HFF)
            myPollFrame(4) = 0
            ' Value
            myPollFrame(5) = IIf(bFloat, 0, 1)

            ' CRC over the six bytes before it, stored low byte first, as Modbus RTU sends it.
            nCrc = ModbusRtuCrc(myPollFrame, 6)
            myPollFrame(6) = nCrc And &HFF
            myPollFrame(7) = nCrc >> 8

            moRS232.Write(myPollFrame)
            RaiseEvent MsgSent(myPollFrame, True)
        Else
            ' The frame is 17 bytes: ':', the six bytes of the RTU frame as twelve hex characters
            ' at 1 to 12, the LRC at 13 and 14, then CR LF.
            Dim myPollFrame(16) As Byte
            ' Raw bytes to hex-encode; only indexes 0 to 5 are used.
            Dim myHexFrame(10) As Byte
            Dim nIndex, i As Integer

            sRspPollID = sID

            myPollFrame(0) = &H3A   ' ":"
            myHexFrame(0) = CInt(sID)
            myHexFrame(1) = MB_WRITE_SINGLE_REGISTER
            myHexFrame(2) = (MB_VALUE_FORMAT_ADR And &HFF00) >> 8
            myHexFrame(3) = (MB_VALUE_FORMAT_ADR And &HFF)
            myHexFrame(4) = 0
            myHexFrame(5) = IIf(bFloat, 0, 1)

            ' Byte i lands at positions 2i+1 and 2i+2; for example, the function byte (i = 1) goes
            ' to positions 3 and 4.
            nIndex = 1
            For i = 0 To 5
                Hex2Ascii(myPollFrame(nIndex), myPollFrame(nIndex + 1), myHexFrame(i))
                nIndex += 2
            Next

            ' The LRC is computed over the six raw bytes, not over their hex characters.
            Dim nLrc As Integer = ModbusAsciiLrc(myHexFrame, 0, 6)
            ' And &HFF turns the negated sum from ModbusAsciiLrc into a single byte before it is
            ' hex-encoded.
            Hex2Ascii(myPollFrame(13), myPollFrame(14), nLrc And &HFF)
            myPollFrame(15) = &HD       'CR
            myPollFrame(16) = &HA       'LF

            moRS232.Write(myPollFrame)
            RaiseEvent MsgSent(myPollFrame, False)

        End If

        ' Success means a reply whose function byte is 6, which ParseDataModbus checks in its
        ' write path.
        Return DoRead(True)

    End Function

    ' Convert protocol
    Public Function ChangeInterfaceProtocol(ByVal bChangeToRs485 As Boolean) As Boolean

        ' Sends '*CFG,1' (or '*CFG,0' when bChangeToRs485 is False) followed by CR, with no purge
        ' first. The reply is parsed by whatever Protocol is set; under CONFIG, bytes 2 and 3 must
        ' read 'OK'.
        Dim sFrame() As Byte =
            {Asc("*"), _
             Asc("C"), _
             Asc("F"), _
             Asc("G"), _
             Asc(","), _
             IIf(bChangeToRs485, Asc("1"), Asc("0")), _
             &HD}

        moRS232.Write(sFrame)
        RaiseEvent MsgSent(sFrame, False)

        'Ritorna il valore restituito da DoRead
        Return DoRead(True)

    End Function
    ''' <summary>
    ''' Accepts only a nonempty all-digit string whose value lies in 1..247: '0' and '248' fail,
    ''' '12' passes. Every rejection sets INVALID_MODBUS_ADR through SetError; a pass leaves the
    ''' error state as it was.
    ''' </summary>
    Public Function CheckModbusAddress(ByVal sAdr As String) As Boolean

        If sAdr.Length = 0 Then
            SetError(ErrCodes.INVALID_MODBUS_ADR)
            Return False
        End If

        Dim i As Integer

        For i = 0 To sAdr.Length - 1
            If Not Char.IsNumber(sAdr.Chars(i)) Then
                SetError(ErrCodes.INVALID_MODBUS_ADR)
                Return False
            End If
        Next

        If CInt(sAdr) = 0 Or CInt(sAdr) > 247 Then
            SetError(ErrCodes.INVALID_MODBUS_ADR)
            Return False
        End If

        Return True

    End Function
    ' Close com port
    Public Function CloseComPort() As Boolean

        ' Close
        moRS232.Close()
        ' Returns True with no check of the port; moRS232 must already have been created by
        ' OpenComPort.
        RaiseEvent MsgDiagnostic("Stop Communication.")

        Return True

    End Function
    ''' <summary>
    ''' Only 'it-IT' selects Italian, so 'de-DE' gets English here. CounterType must lie in 0..4 to
    ''' index the array.
    ''' </summary>
    Public Function GetCounterTypeString() As String

        Select Case _Language
            Case "it-IT"
                Return typeItArray(_CounterType)
            Case Else
                Return typeEngArray(_CounterType)
        End Select

    End Function
    ''' <summary>
    ''' Maps the display row through GetQuantityIndex and returns that quantity text padded to 46
    ''' characters; PadRight never cuts longer text. An unmapped row returns '' and, through
    ''' SetError, also resets CounterType and RecordCount.
    ''' </summary>
    Public Function GetQuantity(ByVal nIndex As Integer) As String

        Dim sPaddedQty As String
        Dim nLov As Integer

        nLov = GetQuantityIndex(nIndex)

        If nLov = OUT_OF_BOUND Then
            SetError(ErrCodes.INDEX_OUT_OF_BOUNDARY)
            Return ""
        End If

        Select Case Me._Language
            Case "it-IT"
                sPaddedQty = qtyItArray(nLov).PadRight(46)
            Case Else
                sPaddedQty = qtyEngArray(nLov).PadRight(46)
        End Select

        Return sPaddedQty

    End Function
    Public Function GetValue(ByVal nIndex As Integer) As String

        ' Under the RS485 protocols nIndex is the sValues index itself. Under Modbus it is a
        ' display row, mapped here through GetQuantityIndex; a row it can't map is out of bounds.
        ' CONFIG returns Nothing.
        If Protocol = Protocols.MODBUS_RTU Or Protocol = Protocols.MODBUS_ASCII Then nIndex = GetQuantityIndex(nIndex)
        If nIndex = OUT_OF_BOUND Then
            SetError(ErrCodes.INDEX_OUT_OF_BOUNDARY)
            Return ""
        End If

        ' Under both RS485 protocols rows are not mapped, so GetValue(n) returns the nth parsed
        ' value, while GetQuantity(n) labels row n through orderOldType or the CounterType tables.
        Select Case True
            Case Protocol = Protocols.RS485, Protocol = Protocols.OLD_RS485
                ' Return LOv value
                Return sValues(nIndex)

            Case Protocol = Protocols.MODBUS_RTU, Protocol = Protocols.MODBUS_ASCII
                ' nIndex was mapped to its sValues index above.
                Return sValues(nIndex)

            Case Protocol = Protocols.CONFIG
                'nothing to do 

        End Select

    End Function
    ''' <summary>
    ''' Writes any 16-bit value to any register. Address and value are sent big-endian, and only
    ''' their low 16 bits are kept: address 4118 (&amp;H1016) with value 3 gives 10 16 00 03. Unlike
    ''' ChangeValueFormat, this method does not purge first.
    ''' </summary>
    Public Function ModbusWriteSingleRegister(ByVal sID As String, ByVal nAddress As Integer, ByVal nValue As Integer) As Boolean

        If Protocol = Protocols.MODBUS_RTU Then
            Dim myPollFrame(7) As Byte
            Dim nCrc As Integer

            sRspPollID = sID
            myPollFrame(0) = CInt(sID)

            ' Funzione
            myPollFrame(1) = MB_WRITE_SINGLE_REGISTER

            ' Indirizzo
            myPollFrame(2) = (nAddress And &HFF00) >> 8
            myPollFrame(3) = (nAddress And &HFF)

            ' Valore da scrivere
            myPollFrame(4) = (nValue And &HFF00) >> 8
            myPollFrame(5) = (nValue And &HFF)

            nCrc = ModbusRtuCrc(myPollFrame, 6)
            myPollFrame(6) = nCrc And &HFF
            myPollFrame(7) = nCrc >> 8

            moRS232.Write(myPollFrame)
            RaiseEvent MsgSent(myPollFrame, True)
        Else
            Dim myPollAsciiFrame(16) As Byte
            Dim myPollHexFrame(10) As Byte
            Dim nLrc As Integer
            Dim nIndex, i As Integer

            sRspPollID = sID

            myPollAsciiFrame(0) = &H3A   ' ":"
            myPollHexFrame(0) = CInt(sID)

            ' Funzione
            myPollHexFrame(1) = MB_WRITE_SINGLE_REGISTER

            ' Indirizzo
            myPollHexFrame(2) = (nAddress And &HFF00) >> 8
            myPollHexFrame(3) = (nAddress And &HFF)

            ' Valore da scrivere
            myPollHexFrame(4) = (nValue And &HFF00) >> 8
            myPollHexFrame(5) = (nValue And &HFF)

            ' Trasformo in ASCII
            nIndex = 1
            For i = 0 To 5
                Hex2Ascii(myPollAsciiFrame(nIndex), myPollAsciiFrame(nIndex + 1), myPollHexFrame(i))
                nIndex += 2
            Next

            ' LRC over the six raw bytes, written as two hex characters at positions 13 and 14.
            nLrc = ModbusAsciiLrc(myPollHexFrame, 0, 6)
            Hex2Ascii(myPollAsciiFrame(13), myPollAsciiFrame(14), nLrc And &HFF)
            myPollAsciiFrame(15) = &HD       'CR
            myPollAsciiFrame(16) = &HA       'LF

            moRS232.Write(myPollAsciiFrame)
            RaiseEvent MsgSent(myPollAsciiFrame, False)

        End If

        ' Leggo quantità (risposta ack)
        Return DoRead(True)

    End Function

    ' Open com port
    Public Function OpenComPort(ByVal nPort As Integer, ByVal sBaudRate As String, ByVal sParity As String, ByVal sStopBits As String) As Boolean

        ' Every call creates a new Rs232. Assigning COMPort refreshes the OPEN_COM_FAILED texts
        ' before the open is attempted.
        moRS232 = New Rs232()
        COMPort = nPort

        Try
            ' Open port
            With moRS232

                ' Parameters
                .Port = nPort + 1
                ' .Port takes nPort + 1, so 0 opens COM1. CInt raises on a non-numeric speed; the
                ' Catch turns that, like any failure of Open, into OPEN_COM_FAILED.
                .BaudRate = CInt(sBaudRate)
                .DataBit = 8

                ' Parity strings other than 'None', 'Even' or 'Odd', and stop bits other than '1'
                ' or '2', leave the Rs232 setting untouched.
                If sParity = "None" Then

                    .Parity = Rs232.DataParity.Parity_None

                ElseIf sParity = "Even" Then

                    .Parity = Rs232.DataParity.Parity_Even

                ElseIf sParity = "Odd" Then

                    .Parity = Rs232.DataParity.Parity_Odd
                End If

                If sStopBits = "1" Then

                    .StopBit = Rs232.DataStopBit.StopBit_1

                ElseIf sStopBits = "2" Then

                    .StopBit = Rs232.DataStopBit.StopBit_2
                End If

                ' Set Timeouts
                If .BaudRate = 300 Then
                    ' Long answer at 300 bps
                    .Timeout = 10000

                ' The timeout grows as the speed drops: 300 gets 10000, 1200 gets 5000, 4800 gets
                ' 2500, and 9600 or more gets 1500.
                ElseIf .BaudRate < 2400 Then
                    ' Medium answer below 2400 bps
                    .Timeout = 5000
                ElseIf .BaudRate < 9600 Then
                    ' Medium answer below 9600 bps
                    .Timeout = 2500
                Else
                    ' Short answer for faster velocities
                    .Timeout = 1500
                End If

            End With

            ' Apro la porta com
            moRS232.Dtr = True
            moRS232.Rts = True
            moRS232.Open()

            RaiseEvent MsgDiagnostic("Start Communication.")

        Catch moExc As Exception

            ' The exception itself is dropped; callers see only the code and its localized
            ' message.
            SetError(ErrCodes.OPEN_COM_FAILED)
            Return False

        End Try

        ' Port open
        Return True

    End Function
    ''' <summary>
    ''' An empty ID fails before any I/O. RS485 makes one text request and reads one reply; Modbus
    ''' makes three reads that share the parse state and stops at the first failure.
    ''' </summary>
    Public Function Poll(ByVal sID As String) As Boolean

        If sID.Length = 0 Then
            SetError(ErrCodes.INVALID_ID)
            Return False
        End If

        ' Purge old reads
        moRS232.PurgeBuffer(Rs232.PurgeBuffers.RXClear Or Rs232.PurgeBuffers.TxClear)

        If Protocol = Protocols.RS485 Or Protocol = Protocols.OLD_RS485 Then
            ' Holds ':RE', the variant letter, ',', the ID characters and CR: five bytes, plus the
            ' ID length, plus one. ID '12' gives ':REB,12' plus CR in 8 bytes.
            Dim myPollFrame(sID.Length + 5) As Byte
            Dim i As Integer

            sRspPollID = sID

            ' ":REB,X<CR>"
            myPollFrame(0) = &H3A   ' ":"
            myPollFrame(1) = &H52   ' R
            myPollFrame(2) = &H45   ' E
            ' RS485 sends 'B' and OLD_RS485 sends 'A'; ParseDataRs485 and ParseDataOldRs485 parse
            ' the respective replies.
            If Protocol = Protocols.RS485 Then
                myPollFrame(3) = &H42 ' B
            Else
                myPollFrame(3) = &H41 ' A
            End If
            myPollFrame(4) = &H2C   ' ,
            For i = 0 To sID.Length - 1
                myPollFrame(5 + i) = Asc(sID.Chars(i))
            Next
            ' After the loop, i equals sID.Length, so CR goes into the last slot.
            myPollFrame(5 + i) = &HD    ' <CR>

            moRS232.Write(myPollFrame)

            RaiseEvent MsgSent(myPollFrame, False)

            ' Leggo quantità (risposta ack)
            Return DoRead(False)

        Else
            ' First block: 100 registers from 4099.
            PollModbus(sID, MB_START_ADR, MB_REG_NUMBER)
            ' Reset after the request but before DoRead, so the first reply is parsed as the
            ' header block carrying type, format and tariff; without it, a second poll would treat
            ' its first reply as a continuation.
            nRtuRegisterIndex = 0

            Dim bPollOK As Boolean = DoRead(False)
            If bPollOK Then

                ' Wait
                Thread.Sleep(1500)

                ' Second block: 100 registers from 4197 (MB_START2_ADR - 2), overlapping the last
                ' two registers of the first block; the 1500 ms pause comes first.
                PollModbus(sID, MB_START2_ADR - 2, MB_REG_NUMBER)
                bPollOK = DoRead(False)

                If bPollOK Then

                    ' Wait
                    Thread.Sleep(1500)

                    ' Third block: 10 registers from 4297, right after 4296, the last register of
                    ' the second block.
                    PollModbus(sID, 4297, 10) ' D - ID e TaG contatore
                    bPollOK = DoRead(False)

                End If

            End If
            ' True only when every read Poll attempted succeeded; otherwise ErrorCode or the
            ' message from the failed read holds the reason.
            Return bPollOK
        End If


    End Function
    ' Modbus poll frame
    Private Sub PollModbus(ByVal sID As String, ByVal nStart As Integer, ByVal nRegisters As Integer)

        ' Builds a read-holding-registers request in the framing chosen by Protocol (every
        ' protocol except MODBUS_RTU gets ASCII) and sends it without reading; callers pair it
        ' with DoRead. ID 1, start 4099 and 100 registers give 01 03 10 03 00 64 followed by the
        ' check bytes.
        If Protocol = Protocols.MODBUS_RTU Then
            Dim myPollFrame(7) As Byte
            Dim nCrc As Integer

            sRspPollID = sID
            myPollFrame(0) = CInt(sID)

            ' Funzione
            myPollFrame(1) = MB_READ_HOLDING_REGISTERS

            ' Indirizzo iniziale
            myPollFrame(2) = (nStart And &HFF00) >> 8 'MSB
            myPollFrame(3) = (nStart And &HFF) 'LSB

            ' Quantità di registri
            myPollFrame(4) = (nRegisters And &HFF00) >> 8 'MSB
            myPollFrame(5) = (nRegisters And &HFF) 'LSB

            ' CRC-16 over the six bytes, sent low byte first.
            nCrc = ModbusRtuCrc(myPollFrame, 6)
            myPollFrame(6) = nCrc And &HFF
            myPollFrame(7) = nCrc >> 8

            moRS232.Write(myPollFrame)
            RaiseEvent MsgSent(myPollFrame, True)
        Else
            Dim myPollFrame(16) As Byte
            Dim myHexFrame(10) As Byte
            Dim nLrc As Integer
            Dim nIndex, i As Integer

            sRspPollID = sID

            myPollFrame(0) = &H3A   ' ":"
            myHexFrame(0) = CInt(sID)

            ' Funzione
            myHexFrame(1) = MB_READ_HOLDING_REGISTERS

            ' Indirizzo iniziale
            myHexFrame(2) = (nStart And &HFF00) >> 8 'MSB
            myHexFrame(3) = (nStart And &HFF) 'LSB

            ' Quantità di registri
            myHexFrame(4) = (nRegisters And &HFF00) >> 8 'MSB
            myHexFrame(5) = (nRegisters And &HFF) 'LSB

            ' Trasformo in ASCII
            nIndex = 1
            For i = 0 To 5
                Hex2Ascii(myPollFrame(nIndex), myPollFrame(nIndex + 1), myHexFrame(i))
                nIndex += 2
            Next

            ' The ASCII frame is ':', twelve hex characters, the LRC as two characters, then CR
            ' LF: 17 bytes in all.
            nLrc = ModbusAsciiLrc(myHexFrame, 0, 6)
            Hex2Ascii(myPollFrame(13), myPollFrame(14), nLrc And &HFF)
            myPollFrame(15) = &HD       'CR
            myPollFrame(16) = &HA       'LF

            moRS232.Write(myPollFrame)
            RaiseEvent MsgSent(myPollFrame, False)

        End If

    End Sub
    ''' <summary>
    ''' Sends '*SET,t,p,d,www' followed by CR. t is '1' only for 'Analizzatore'; p is '1' for
    ''' 'Rs485', '0' for 'Modbus RTU' and '2' for anything else, 'Trasparente' included; d follows
    ''' bDynamic.
    ''' </summary>
    Public Function ProductConfiguration(ByVal sType As String, ByVal sProtocol As String, ByVal sWatchDog As String, ByVal bDynamic As Boolean) As Boolean

        Dim sFrame() As Byte =
            {Asc("*"), _
             Asc("S"), _
             Asc("E"), _
             Asc("T"), _
             Asc(","), _
             IIf(sType = "Analizzatore", Asc("1"), Asc("0")), _
             Asc(","), _
             IIf(sProtocol = "Rs485", Asc("1"), IIf(sProtocol = "Modbus RTU", Asc("0"), Asc("2"))), _
             Asc(","), _
             IIf(bDynamic, Asc("1"), Asc("0")), _
             Asc(","), _
             Nothing, Nothing, Nothing, _
             &HD}

        ' The watchdog is left-padded to three digits ('5' becomes '005') and fills the Nothing
        ' slots 11 to 13. An empty string gives '000', and a longer string sends only its first
        ' three characters.
        sWatchDog = sWatchDog.PadLeft(3, "0")
        sFrame(11) = Asc(sWatchDog.Chars(0))
        sFrame(12) = Asc(sWatchDog.Chars(1))
        sFrame(13) = Asc(sWatchDog.Chars(2))

        moRS232.Write(sFrame)
        RaiseEvent MsgSent(sFrame, False)

        ' In transparent mode the reply is only CR LF, so DoRead's result is ignored and True is
        ' returned; the read still runs and can still set an error.
        If sProtocol = "Trasparente" Then

            'In Trasparente ritorna solo \r\n (0x0d..0x0a)
            DoRead(True)

            'Per risposta corretta considero l'ack, positivo anche: per il successivo processamento
            Return True

        Else
            Return DoRead(True)
        End If

    End Function
    ''' <summary>
    ''' Clears energy totals; bActiveEnergy and bReactiveEnergy map to 1, 2 or 3 in every protocol.
    ''' RS485 sends a ':CMD' text command and MODBUS_RTU writes MB_RESET_CMD_ADR. Every other
    ''' protocol, OLD_RS485 included, takes the Modbus ASCII branch.
    ''' </summary>
    Public Function ResetEnergyCounters(ByVal sID As String, ByVal bActiveEnergy As Boolean, ByVal bReactiveEnergy As Boolean) As Boolean

        ' Purge old reads
        moRS232.PurgeBuffer(Rs232.PurgeBuffers.RXClear Or Rs232.PurgeBuffers.TxClear)

        If Protocol = Protocols.RS485 Then
            ' 13 bytes plus the ID length: ':CMD,', the ID, ',4119,', one digit and CR. ID '7'
            ' with both flags gives ':CMD,7,4119,3' plus CR, 14 bytes.
            Dim myPollFrame(11 + sID.Length + 1) As Byte
            Dim i, nIndex As Integer

            sRspPollID = sID

            ' ":CMD,X,4119<CR>"
            myPollFrame(0) = &H3A   ' ":"
            myPollFrame(1) = &H43   ' C
            myPollFrame(2) = &H4D   ' M
            myPollFrame(3) = &H44   ' D
            myPollFrame(4) = &H2C   ' ,
            For i = 0 To sID.Length - 1
                myPollFrame(5 + i) = Asc(sID.Chars(i))
            Next

            nIndex = 5 + i
            myPollFrame(nIndex) = &H2C   ' ,
            myPollFrame(nIndex + 1) = &H34  ' 4
            myPollFrame(nIndex + 2) = &H31  ' 1
            myPollFrame(nIndex + 3) = &H31  ' 1
            myPollFrame(nIndex + 4) = &H39  ' 9
            myPollFrame(nIndex + 5) = &H2C   ' ,
            ' With both flags False no digit is stored, and the slot stays 0.
            If bActiveEnergy And bReactiveEnergy Then
                myPollFrame(nIndex + 6) = &H33 ' 3
            ElseIf bActiveEnergy Then
                myPollFrame(nIndex + 6) = &H31 ' 1
            ElseIf bReactiveEnergy Then
                myPollFrame(nIndex + 6) = &H32 ' 2
            End If

            nIndex = nIndex + 7
            myPollFrame(nIndex) = &HD    ' <CR>

            moRS232.Write(myPollFrame)
            RaiseEvent MsgSent(myPollFrame, False)

        ElseIf Protocol = Protocols.MODBUS_RTU Then
            Dim myPollFrame(7) As Byte
            Dim nCrc As Integer

            sRspPollID = sID
            myPollFrame(0) = CInt(sID)

            ' Funzione
            myPollFrame(1) = MB_WRITE_SINGLE_REGISTER
            myPollFrame(2) = (MB_RESET_CMD_ADR And &HFF00) >> 8
            myPollFrame(3) = (MB_RESET_CMD_ADR And &HFF)

            ' Valore 
            myPollFrame(4) = &H0
            ' Bit 0 is active and bit 1 is reactive, so both set gives 3 and neither gives 0.
            If bActiveEnergy Then myPollFrame(5) = &H1
            If bReactiveEnergy Then myPollFrame(5) = myPollFrame(5) Or &H2

            nCrc = ModbusRtuCrc(myPollFrame, 6)
            myPollFrame(6) = nCrc And &HFF
            myPollFrame(7) = nCrc >> 8

            moRS232.Write(myPollFrame)
            RaiseEvent MsgSent(myPollFrame, True)
        Else
            Dim myPollAsciiFrame(16) As Byte
            ' Sized for 13 bytes, but only bytes 0 to 5 are encoded.
            Dim myPollHexFrame(12) As Byte
            Dim nLrc As Integer
            Dim nIndex, i As Integer

            sRspPollID = sID

            myPollAsciiFrame(0) = &H3A   ' ":"
            myPollHexFrame(0) = CInt(sID)

            ' Funzione
            myPollHexFrame(1) = MB_WRITE_SINGLE_REGISTER
            myPollHexFrame(2) = (MB_RESET_CMD_ADR And &HFF00) >> 8
            myPollHexFrame(3) = (MB_RESET_CMD_ADR And &HFF)

            ' Valore 
            myPollHexFrame(4) = &H0
            myPollHexFrame(5) = IIf(bActiveEnergy, &H1, &H0) Or IIf(bReactiveEnergy, &H2, &H0)

            ' Trasformo in ASCII
            nIndex = 1
            For i = 0 To 5
                Hex2Ascii(myPollAsciiFrame(nIndex), myPollAsciiFrame(nIndex + 1), myPollHexFrame(i))
                nIndex += 2
            Next

            nLrc = ModbusAsciiLrc(myPollHexFrame, 0, 6)
            Hex2Ascii(myPollAsciiFrame(13), myPollAsciiFrame(14), nLrc And &HFF)
            myPollAsciiFrame(15) = &HD       'CR
            myPollAsciiFrame(16) = &HA       'LF

            moRS232.Write(myPollAsciiFrame)
            RaiseEvent MsgSent(myPollAsciiFrame, False)

        End If

        ' Leggo quantità (risposta ack)
        Return DoRead(True)

    End Function
    ''' <summary>
    ''' Sends '*MOD,m,speed,p,s,aaa' followed by CR. m is '0' for RTU and '1' for ASCII; p and s are
    ''' the first characters of sParity and sStopBits; the address is padded to three digits. RTU,
    ''' '9600', 'None', '1', '5' gives '*MOD,0,9600,N,1,005' plus CR.
    ''' </summary>
    Public Function SendModbusConfiguration(ByVal bIsRTU As Boolean, ByVal sAddress As String, ByVal sSpeed As String, ByVal sParity As String, ByVal sStopBits As String) As Boolean

        ' 16 bytes plus the speed length: 7 before the speed, then ',p,s,' (5 bytes), three
        ' address digits and CR.
        Dim myPollFrame(15 + sSpeed.Length) As Byte
        Dim i, nIndex As Integer

        myPollFrame(0) = &H2A   ' *
        myPollFrame(1) = &H4D   ' M
        myPollFrame(2) = &H4F   ' O
        myPollFrame(3) = &H44   ' D
        myPollFrame(4) = &H2C   ' ,
        myPollFrame(5) = IIf(bIsRTU, Asc("0"), Asc("1")) '0: RTU, 1: ASCII
        myPollFrame(6) = &H2C   ' ,

        nIndex = 7
        For i = 0 To sSpeed.Length - 1
            myPollFrame(nIndex + i) = Asc(sSpeed.Chars(i))
        Next
        nIndex = nIndex + i
        myPollFrame(nIndex) = &H2C      ' ,
        ' An empty sParity or sStopBits raises on Chars(0).
        myPollFrame(nIndex + 1) = Asc(sParity.Chars(0))
        myPollFrame(nIndex + 2) = &H2C  ' ,
        myPollFrame(nIndex + 3) = Asc(sStopBits.Chars(0))
        myPollFrame(nIndex + 4) = &H2C  ' ,

        sAddress = sAddress.PadLeft(3, "0")
        myPollFrame(nIndex + 5) = Asc(sAddress.Chars(0))
        myPollFrame(nIndex + 6) = Asc(sAddress.Chars(1))
        myPollFrame(nIndex + 7) = Asc(sAddress.Chars(2))

        myPollFrame(nIndex + 8) = &HD    ' <CR>

        moRS232.Write(myPollFrame)
        RaiseEvent MsgSent(myPollFrame, False)

        ' Leggo quantità (risposta ack)
        Return DoRead(True)

    End Function
    ' Convert an Ascii frame into an Hex frame
    Private Function AsciiToHex(ByVal Frame() As Byte, ByVal nStart As Integer, ByVal nLength As Integer) As Byte()

        ' Decodes hex-character pairs into bytes, from nStart up to index nLength - 1; nLength is
        ' an end bound, not a count. VB's '/' rounds and array bounds are inclusive, so nLength =
        ' 14 gives 8 slots, 7 of them filled. Frame is changed in place: each character is
        ' replaced by its nibble value.
        Dim MyHexFrame(nLength / 2) As Byte
        Dim nIndex, i As Integer

        nIndex = 0

        For i = nStart To nLength - 1 Step 2
            ' Only '0' to '9' and uppercase 'A' to 'F' are mapped; any other character passes
            ' through unchanged.
            If Frame(i) >= &H41 And Frame(i) <= &H46 Then
                Frame(i) -= &H37
            ElseIf Frame(i) >= &H30 And Frame(i) <= &H39 Then
                Frame(i) -= &H30
            End If

            If Frame(i + 1) >= &H41 And Frame(i + 1) <= &H46 Then
                Frame(i + 1) -= &H37
            ElseIf Frame(i + 1) >= &H30 And Frame(i + 1) <= &H39 Then
                Frame(i + 1) -= &H30
            End If

            ' The high nibble is masked with &HF and shifted, then Or'ed with the low nibble:
            ' '1','A' gives &H1A.
            MyHexFrame(nIndex) = (Frame(i) And &HF) << 4 Or Frame(i + 1)

            nIndex += 1
        Next

        Return MyHexFrame

    End Function
    ' Read the counter answer
    Private Function DoRead(ByVal bWaitRsp As Boolean) As Boolean

        ' Reads one reply of up to 1024 bytes, rejects an empty read with NO_ANSWER, and
        ' dispatches on Protocol. bWaitRsp reaches only the Modbus parser, where True means a
        ' write reply is expected.
        Dim bRetVal As Boolean

        Try
            ' Leggo quantità (risposta ack)
            nRead = moRS232.Read(1024)
            ' The whole input stream is kept; parsers use nRead, not the buffer length, as the
            ' reply size.
            myBuffer = moRS232.InputStream

            If nRead = 0 Then
                SetError(ErrCodes.NO_ANSWER)
                Return False
            End If

            If Protocol = Protocols.RS485 Then
                bRetVal = ParseDataRs485()
                RaiseEvent MsgReceived(myBuffer, nRead, False)

            ElseIf Protocol = Protocols.OLD_RS485 Then
                bRetVal = ParseDataOldRs485()
                RaiseEvent MsgReceived(myBuffer, nRead, False)

            ElseIf Protocol = Protocols.MODBUS_RTU Then
                bRetVal = ParseDataModbus(bWaitRsp)
                RaiseEvent MsgReceived(myBuffer, nRead, True)

            ElseIf Protocol = Protocols.MODBUS_ASCII Then
                ' Raised before ParseDataModbus because that parser replaces myBuffer and nRead
                ' with the decoded bytes. Every other protocol raises after parsing, whatever the
                ' parse returned, unless the parser throws.
                RaiseEvent MsgReceived(myBuffer, nRead, False)
                bRetVal = ParseDataModbus(bWaitRsp)

            ElseIf Protocol = Protocols.CONFIG Then
                bRetVal = ParseDataConfig()
                RaiseEvent MsgReceived(myBuffer, nRead, False)

            Else
                SetError(ErrCodes.NO_PROTOCOL)
                Return False
            End If

        Catch Exc As Exception
            ' Any exception from the read or from a parser ends up here. Only the message is set;
            ' ErrorCode, CounterType and RecordCount keep their earlier values.
            _ReadErrorMessage = "Error: " & Exc.Message
            bRetVal = False
        End Try

        Return bRetVal

    End Function
    ''' <summary>
    ''' Maps a display row to a value index, or to OUT_OF_BOUND (101) when the row has no entry.
    ''' OLD_RS485 uses orderOldType, single-phase types use their order tables, and three-phase
    ''' types map rows unchanged: 0 to 42 for energy, 0 to 60 for multi. Outside OLD_RS485, CT_ERROR
    ''' (left by any SetError) matches no case, so every row is out of bounds until a poll succeeds.
    ''' </summary>
    Private Function GetQuantityIndex(ByVal nIndex As Integer) As Integer

        Dim nLov As Integer = OUT_OF_BOUND

        'Se il contatore è old RS485
        If Protocol = Protocols.OLD_RS485 Then
            If nIndex <= orderOldType.Length - 1 Then
                nLov = orderOldType(nIndex)
            End If
        Else
            'Se il contatore è di nuovo tipo: scelgo l'ordinamento in base al tipo
            Select Case _CounterType
                Case CounterTypes.SINGLE_ENERGY
                    ' Mono energy
                    If nIndex <= orderSingleEnergy.Length - 1 Then
                        nLov = orderSingleEnergy(nIndex)
                    End If
                Case CounterTypes.SINGLE_MULTI
                    'Index parte da zero!!
                    If nIndex <= orderSingleMulti.Length - 1 Then
                        nLov = orderSingleMulti(nIndex)
                    End If

                Case CounterTypes.THREE_ENERGY
                    ' Three energy
                    'Ordine crescente
                    If nIndex <= RTU_RESET_CMD Then 'andando giù no serial number (lascio xchè uguale ovunque)
                        nLov = nIndex
                    End If

                Case CounterTypes.THREE_MULTI
                    ' Three multi
                    'Ordine crescente
                    If nIndex <= 60 Then
                        nLov = nIndex
                    End If

            End Select

        End If

        Return nLov

    End Function

    ' Hex to ascii converter
    Private Sub Hex2Ascii(ByRef cDest1 As Byte, ByRef cDest2 As Byte, ByVal cOrigin As Byte)

        ' Two uppercase hex digits, zero-padded: &H0A gives '0A', stored as &H30 and &H41.
        Dim sAscii As String
        sAscii = IIf(cOrigin.ToString("X").Length = 1, "0", "") & cOrigin.ToString("X")
        cDest1 = Asc(sAscii.Chars(0))
        cDest2 = Asc(sAscii.Chars(1))

    End Sub
    ''' <summary>
    ''' Adds the bytes modulo 256 and returns the negated sum; callers mask it with &amp;HFF. Bytes
    ''' 01 06 10 15 00 00 sum to &amp;H2C, and -&amp;H2C And &amp;HFF is &amp;HD4.
    ''' </summary>
    Private Function ModbusAsciiLrc(ByRef Frame() As Byte, ByVal nStart As Integer, ByVal nLength As Integer) As Integer

        Dim nLrc, i As Integer
        For i = nStart To nStart + nLength - 1
            nLrc += Frame(i)
            nLrc = nLrc And &HFF
        Next
        Return -nLrc
    End Function
    ''' <summary>
    ''' Modbus CRC-16: start at &amp;HFFFF, XOR each byte in and shift right eight times, XORing
    ''' &amp;HA001 whenever the bit shifted out was 1. The result is 16 bits, and callers send the
    ''' low byte first.
    ''' </summary>
    Private Function ModbusRtuCrc(ByVal Frame() As Byte, ByVal nLength As Integer) As Integer

        Dim nCrc, LsbCrc As Integer

        nCrc = &HFFFF

        Dim i, n As Integer
        For i = 0 To nLength - 1
            nCrc = nCrc Xor Frame(i)
            For n = 0 To 7
                LsbCrc = nCrc And &H1
                nCrc = nCrc >> 1
                If LsbCrc = 1 Then nCrc = nCrc Xor &HA001
            Next
        Next

        Return nCrc

    End Function
    ''' <summary>
    ''' A configuration reply is accepted when bytes 2 and 3 read 'O' and 'K'. Bytes 0 and 1 are not
    ''' checked, and anything else sets CMD_REJECTED.
    ''' </summary>
    Private Function ParseDataConfig() As Boolean

        If myBuffer(2) = &H4F And myBuffer(3) = &H4B Then
            'Carattere ok
            Return True
        Else
            SetError(ErrCodes.CMD_REJECTED)
            Return False
        End If

    End Function
    ''' <summary>
    ''' Checks the length, address and check bytes of a Modbus reply. It then either judges a write
    ''' reply (bWaitRsp) or extracts values from a read block into sValues, continuing at
    ''' nRtuRegisterIndex.
    ''' </summary>
    Private Function ParseDataModbus(ByVal bWaitRsp As Boolean) As Boolean

        Dim nLrc, nCrc As Integer
        Dim myHexFrame(3) As Byte
        Dim nFloat As Single
        Dim nStart, nSize As Integer
        Dim i, v As Integer
        Dim nInt As Int32
        Dim nBigInt As Int64
        Dim sDwordHex(7) As String

        ' Modbus minimum length: 5 bytes
        If nRead < RTU_MINIMUM_LENGTH Then
            ' The length test runs on the raw count, before ASCII decoding.
            SetError(ErrCodes.INCOMPLETE_RESPONSE)
            Return False
        End If

        If Protocol = Protocols.MODBUS_ASCII Then
            ' Decodes hex characters 1 to nRead - 3, skipping ':' and the closing CR LF. A 17-byte
            ' write echo becomes 7 bytes: address, function, four data bytes and the LRC.
            myBuffer = AsciiToHex(myBuffer, 1, nRead - 3)
            ' tolgo un byte
            nRead = (nRead - 3) / 2
        End If

        ' Modbus address
        If myBuffer(0) <> CInt(sRspPollID) Then
            ' A reply from another station is rejected before its check bytes are tested.
            SetError(ErrCodes.INVALID_ID_RESPONSE)
            Return False
        End If

        ' Calculate crc
        If Protocol = Protocols.MODBUS_ASCII Then
            nLrc = ModbusAsciiLrc(myBuffer, 0, nRead - 1)
            ' The LRC is computed over every decoded byte before it and compared as a whole byte.
            If myBuffer(nRead - 1) <> (nLrc And &HFF) Then
                SetError(ErrCodes.CRC_ERROR)
                Return False
            End If

        Else
            ' CRC over all but the last two bytes, compared low byte first.
            nCrc = ModbusRtuCrc(myBuffer, nRead - 2)
            If myBuffer(nRead - 2) <> (nCrc And &HFF) Or myBuffer(nRead - 1) <> nCrc >> 8 Then
                SetError(ErrCodes.CRC_ERROR)
                Return False
            End If
        End If

        ' Risposta a scrittura: l'header è nella quantità
        If bWaitRsp Then
            ' For a write, function 6 counts as success with no further checks; any other function
            ' is treated as an exception reply whose code is in byte 2.
            If myBuffer(1) = MB_WRITE_SINGLE_REGISTER Then
                Return True
            Else
                Select Case myBuffer(2)

                    Case &H1
                        ' Funzione non supportata
                        SetError(ErrCodes.FUNCTION_NOT_SUPPORTED)

                    Case &H2
                        ' Indirizzo non valido
                        SetError(ErrCodes.INVALID_REGISTER_ADDRESS)

                    Case &H3
                        ' Numero registri non valido
                        SetError(ErrCodes.INVALID_REGISTER_ADDRESS)

                    Case &H4
                        ' Fallito write register
                        SetError(ErrCodes.WRITE_REGISTER_FAILURE)

                End Select
                ' Codes 2 and 3 both map to INVALID_REGISTER_ADDRESS. A code outside 1 to 4
                ' returns False without calling SetError, so ErrorCode keeps its earlier value.
                Return False
            End If

        Else
            ' Check NAK
            If (nRead = 5 Or (Protocol = Protocols.MODBUS_ASCII And nRead = 4)) And myBuffer(1) = MB_RSP_READ_NAK Then
                ' An exception reply to a read is exactly 5 bytes: address, 0x83, code and two CRC
                ' bytes; under ASCII the decoded reply is 4, with one LRC byte. Codes are handled
                ' as for writes.
                Select Case myBuffer(2)

                    Case &H1
                        ' Funzione non supportata
                        SetError(ErrCodes.FUNCTION_NOT_SUPPORTED)

                    Case &H2
                        ' Indirizzo non valido
                        SetError(ErrCodes.INVALID_REGISTER_ADDRESS)

                    Case &H3
                        ' Numero registri non valido
                        SetError(ErrCodes.INVALID_REGISTER_ADDRESS)

                    Case &H4
                        ' Fallito write register
                        SetError(ErrCodes.WRITE_REGISTER_FAILURE)

                End Select
                Return False
            End If

            ' Check MB_REG_NUMBER 
            If nRead < RTU_MINIMUM_DATA_LENGTH Then
                SetError(ErrCodes.INCOMPLETE_RESPONSE)
                Return False
            End If

            'questo controllo è inserito con la nuova versione del protocollo
            ' intercetto il 1° poll del contatore
            If nRtuRegisterIndex = 0 Then

                ' Counter type
                Select Case myBuffer(RTU_DEVICE_TYPE)

                    ' The device type is byte 3 of the first block. 0 means no IR link; 1 to 4
                    ' select three-phase multi, three-phase energy, single-phase multi and
                    ' single-phase energy; any other value is invalid.
                    Case 0
                        ' Nessuna comunicazione IR
                        _CounterType = CounterTypes.CT_ERROR
                        SetError(ErrCodes.NO_IR_COMMUNICATION)
                        Return False
                    Case 1
                        ' Tre fasi completo
                        _CounterType = CounterTypes.THREE_MULTI
                        ' All four types take nSizeThreeMulti, so values sit at the same byte
                        ' offsets for each type; only RecordCount differs: 61, 43, 18 or 13.
                        nRtuRegisterSize = nSizeThreeMulti
                        _RecordCount = RTU_THREE_MULTI_RECORDS
                    Case 2
                        ' Tre fasi energetico
                        _CounterType = CounterTypes.THREE_ENERGY
                        nRtuRegisterSize = nSizeThreeMulti
                        _RecordCount = RTU_THREE_ENERGY_RECORDS
                    Case 3
                        ' Mono fase completo
                        _CounterType = CounterTypes.SINGLE_MULTI
                        nRtuRegisterSize = nSizeThreeMulti
                        _RecordCount = orderSingleMulti.Length

                    Case 4
                        ' Mono fase energetico
                        _CounterType = CounterTypes.SINGLE_ENERGY
                        nRtuRegisterSize = nSizeThreeMulti
                        _RecordCount = orderSingleEnergy.Length
                    Case Else
                        ' Errore
                        _CounterType = CounterTypes.CT_ERROR
                        SetError(ErrCodes.INVALID_DEVICE_TYPE)
                        Return False

                End Select

                ' Firmware version
                sValues(0) = CStr(myBuffer(RTU_FW_VERSION))
                ' Overflow
                sValues(1) = CStr(myBuffer(RTU_OVERFLOW))

                ' Next value
                nRtuRegisterIndex = 3

                ' Lascio il valore compreso lo strumento proibito
                'Rd di 2 byte
                'Ofs 13
                nStart = RTU_FIRST_VALUE

                ' sValues(0) and sValues(1) above hold the firmware and overflow bytes as decimal
                ' text. The format byte at offset 39 decides how the tariff at bytes 9 to 12 and
                ' every later value are decoded.
                nRtuFormat = myBuffer(RTU_VALUE_FORMAT)
                ' Float format: bytes 9 to 12 are copied in order into myHexFrame, so on a
                ' little-endian host byte 12 is the most significant byte of the Single.
                If nRtuFormat = 0 Then
                    'per i float riceve 4 byte
                    myHexFrame(3) = myBuffer(12)
                    myHexFrame(2) = myBuffer(11)
                    myHexFrame(1) = myBuffer(10)
                    myHexFrame(0) = myBuffer(9)

                    nFloat = BitConverter.ToSingle(myHexFrame, 0)

                    ' CInt rounds the float. The tariff is stored one higher than received, as
                    ' ParseDataRs485 does for its third value.
                    sValues(2) = CInt(nFloat) + 1
                Else
                    Dim nHexIndex As Integer = 0
                    For i = 9 To 12
                        If nRtuFormat = 1 Then
                            sDwordHex(nHexIndex) = _
                                IIf(myBuffer(i).ToString("X").Length = 1, "0", "") & myBuffer(i).ToString("X")
                            nHexIndex += 1
                        End If
                    Next i
                    ' Each register's two bytes are swapped, and the first register becomes the
                    ' high word: bytes 00 00 10 27 give '00002710' = 10000, so the tariff becomes
                    ' 10000 / 10000 + 1 = 2.
                    v = Convert.ToInt32(sDwordHex(1) & sDwordHex(0) & sDwordHex(3) & sDwordHex(2), 16)

                    sValues(2) = v / 10000 + 1

                End If

            Else
                ' Read counter value
                nStart = 3
            End If

            ' Longhezza attesa per la grandezza corrente
            'ultimo byte da leggere per il first value
            nSize = nStart + nRtuRegisterSize(nRtuRegisterIndex) - 1

            ' nSize above is the index of the last byte of the current value: in the first block,
            ' value 3 is QW, so nSize = 43 + 8 - 1 = 50. c counts the hex chunks gathered for that
            ' value.
            Dim c As Integer
            ' Indirizzo iniziale per la lettura dipende 
            'dal numero di registri del IndexType
            c = 0

            'da prendere minimo lunghezza buffer x strumento vecchio 
            'pér evitare di fare exedere oltre la lunghezza del buffer di lettura


            For i = nStart To nRead - 1
                ' Read counter value
                If nRtuFormat = 1 Then
                    ' In hex format every byte is collected; a QW fills chunks 0 to 7 and a DW
                    ' fills 0 to 3.
                    sDwordHex(c) = _
                      IIf(myBuffer(i).ToString("X").Length = 1, "0", "") & myBuffer(i).ToString("X")
                    c += 1
                End If

                ' The last byte of the current value has arrived.
                If i = nSize Then
                    'phase value read completely:

                    If nRtuFormat = 0 Then

                        'calculating float
                        Try
                            ' A DW uses its four bytes i - 3 to i. A QW uses its first four bytes,
                            ' i - 7 to i - 4, and its last four are not read: a QW ending at byte
                            ' 50 decodes bytes 43 to 46.
                            If nRtuRegisterSize(nRtuRegisterIndex) = DW Then
                                myHexFrame(3) = myBuffer(i)
                                myHexFrame(2) = myBuffer(i - 1)
                                myHexFrame(1) = myBuffer(i - 2)
                                myHexFrame(0) = myBuffer(i - 3)
                            Else
                                myHexFrame(3) = myBuffer(i - 4)
                                myHexFrame(2) = myBuffer(i - 5)
                                myHexFrame(1) = myBuffer(i - 6)
                                myHexFrame(0) = myBuffer(i - 7)
                            End If
                            nFloat = BitConverter.ToSingle(myHexFrame, 0)

                        Catch Exc As Exception
                            ' On failure nFloat keeps its previous value, which is then stored for
                            ' this index.
                            _ReadErrorMessage = "Error: " & Exc.Message

                        End Try
                        sValues(nRtuRegisterIndex) = Format(nFloat, "0.##0")

                    Else
                        'esempio
                        '3B 3B 3B 3B 00 00 00 03
                        'aa bb cc dd ee ff gg hh
                        ' calculating double word

                        If nRtuRegisterSize(nRtuRegisterIndex) = DW Then
                            'DW = 2 word
                            'aa bb cc dd  = (bb aa dd cc)
                            nInt = Convert.ToInt32(sDwordHex(1) & sDwordHex(0) & sDwordHex(3) & sDwordHex(2), 16)
                            ' A DW is word-swapped like the tariff and scaled by 10000: bytes 00
                            ' 00 10 27 give 1. Convert.ToInt32 with base 16 reads an eight-digit
                            ' string as two's complement, so FFFFFFFF gives -1.
                            sValues(nRtuRegisterIndex) = nInt / 10000
                        Else
                            'QW = 4 word
                            'aa bb cc dd = (ff ee gg hh)
                            nBigInt = Convert.ToInt64(sDwordHex(1) & sDwordHex(0) & sDwordHex(3) & sDwordHex(2), 16) * 1000000000
                            ' A QW's first four bytes form a high part weighted by 10^9 and its
                            ' last four a low part, both word-swapped; the sum is scaled by 10000.
                            ' Bytes 00 00 01 00 00 00 10 27 give (1000000000 + 10000) / 10000 =
                            ' 100001.
                            nInt = Convert.ToInt32(sDwordHex(5) & sDwordHex(4) & sDwordHex(7) & sDwordHex(6), 16)
                            sValues(nRtuRegisterIndex) = (nInt + nBigInt) / 10000
                        End If
                        c = 0
                    End If

                    ' Next index
                    If nRtuRegisterIndex = nRtuRegisterSize.Length - 1 Then
                        ' The last value in the table is complete, so the method returns at once
                        ' and ignores any bytes after it; nRtuRegisterIndex stays on that last
                        ' index.
                        Return True
                    End If

                    nRtuRegisterIndex += 1
                    ' Extends nSize by the width of the next value, so consecutive values are read
                    ' back to back.
                    nSize += nRtuRegisterSize(nRtuRegisterIndex)
                    c = 0
                End If
            Next

            ' The reply ran out before the table did. The value whose bytes were cut off restarts
            ' at byte 3 of the next reply, under the same nRtuRegisterIndex.
            Return True

        End If    'bWaitRSP

    End Function
    ''' <summary>
    ''' Splits 'ID#v0#v1#...' up to CR. The text before the first '#' must equal sRspPollID; each
    ''' later '#' stores the text before it as the next sValues entry; CR sets RecordCount to the
    ''' number stored. Text between the last '#' and CR is dropped, and no CR within nRead bytes
    ''' means MISSING_TERMINATOR. 'ID#5#7#' plus CR, with a matching ID, gives '5', '7' and
    ''' RecordCount 2.
    ''' </summary>
    Private Function ParseDataOldRs485() As Boolean

        Dim i As Integer
        Dim sb As New System.Text.StringBuilder()
        Dim nValueCount As Integer
        Dim nFieldIndex As Integer

        nValueCount = 0
        nFieldIndex = 0
        For i = 0 To nRead - 1

            ' Find first delimiter
            If ChrW(myBuffer(i)) = "#" Then
                If nFieldIndex = 0 Then

                    ' ID Count
                    nFieldIndex = 2
                    If sRspPollID <> sb.ToString() Then
                        SetError(ErrCodes.INVALID_ID_RESPONSE)
                        Return False
                    End If

                Else

                    ' Read
                    sValues(nValueCount) = sb.ToString()
                    nValueCount += 1

                End If

                ' Pulisco il buffer
                sb.Remove(0, sb.Length)

            Else

                ' Leggo carattere corrente
                If myBuffer(i) = &HD Then

                    ' Return count - 1
                    _RecordCount = nValueCount

                    Return True
                End If

                ' Concateno il carattere
                sb.Append(ChrW(myBuffer(i)))

            End If

        Next
        SetError(ErrCodes.MISSING_TERMINATOR)
        Return False    ' Se esce senza terminatore ritorna false

    End Function
    ''' <summary>
    ''' Works like ParseDataOldRs485, except that the second field is the device type, which sets
    ''' CounterType, and values start after it. '12#1#100#2#3#' plus CR gives THREE_MULTI, values
    ''' '100', '2', '4', and RecordCount 3.
    ''' </summary>
    Private Function ParseDataRs485() As Boolean

        Dim i As Integer
        Dim sb As New System.Text.StringBuilder()
        Dim nValueCount As Integer
        Dim nFieldIndex As Integer
        Dim sType As String

        nValueCount = 0
        nFieldIndex = 0
        For i = 0 To nRead - 1

            'N.B:per la vecchia versione:
            ' la quantità di LoV estratta dipendeva dallo strumento
            ' che aveva sempre gli stessi tipi di LoV
            ' 1-mono ene
            ' 2-mono categor
            ' 3-tre ene
            ' 4-tre cat

            ' Find first delimiter
            If ChrW(myBuffer(i)) = "#" Then
                If nFieldIndex = 0 Then

                    ' ID Count
                    nFieldIndex = 1
                    If sRspPollID <> sb.ToString() Then
                        SetError(ErrCodes.INVALID_ID_RESPONSE)
                        Return False
                    End If

                ElseIf nFieldIndex = 1 Then

                    nFieldIndex = 2
                    'then--> instrument type is always sent
                    sType = sb.ToString()
                    ' '0' means no IR link, and anything other than '0' to '4' is an invalid type;
                    ' both stop the parse.
                    If sType = "0" Then
                        '"Nessuna comunicazione IR
                        'trasparent!!!!
                        _CounterType = CounterTypes.CT_ERROR
                        SetError(ErrCodes.NO_IR_COMMUNICATION)
                        Return False

                    ElseIf sType = "1" Then
                        'Tre fasi completo
                        _CounterType = CounterTypes.THREE_MULTI

                    ElseIf sType = "2" Then
                        'Tre fasi energetico
                        _CounterType = CounterTypes.THREE_ENERGY

                    ElseIf sType = "3" Then
                        'Mono fase completo
                        _CounterType = CounterTypes.SINGLE_MULTI

                    ElseIf sType = "4" Then
                        'Mono fase energetico
                        _CounterType = CounterTypes.SINGLE_ENERGY

                    Else
                        ' Errore
                        _CounterType = CounterTypes.CT_ERROR
                        SetError(ErrCodes.INVALID_DEVICE_TYPE)
                        Return False

                    End If

                Else

                    ' Se è il valore di aggiornamento dell'IR, sommo 1 al read
                    If nValueCount = 2 Then
                        ' String plus Integer adds numerically in VB, so '3' becomes '4'; a
                        ' non-numeric field raises an exception, which DoRead catches.
                        sValues(nValueCount) = sb.ToString() + 1
                    Else
                        sValues(nValueCount) = sb.ToString()
                    End If
                    nValueCount += 1

                End If

                ' Pulisco il buffer
                sb.Remove(0, sb.Length)

            Else

                ' Leggo carattere corrente
                If myBuffer(i) = &HD Then

                    ' Return count - 1
                    _RecordCount = nValueCount

                    Return True
                End If

                ' Concateno il carattere
                sb.Append(ChrW(myBuffer(i)))

            End If

        Next
        SetError(ErrCodes.MISSING_TERMINATOR)
        Return False    ' Se esce senza terminatore ritorna false

    End Function
    ''' <summary>
    ''' Records the code and its message in the current Language, and also sets CounterType to
    ''' CT_ERROR and RecordCount to 0, so any failure hides the rows of the previous poll. nID
    ''' indexes the text arrays directly.
    ''' </summary>
    Private Sub SetError(ByVal nID As ErrCodes)

        _ErrorCode = nID
        _CounterType = CounterTypes.CT_ERROR
        _RecordCount = 0

        Select Case _Language
            Case "it-IT"
                _ReadErrorMessage = errItArray(nID)
            Case "de-DE"
                _ReadErrorMessage = errDeArray(nID)
            Case Else
                _ReadErrorMessage = errEngArray(nID)
        End Select

    End Sub

End Class
