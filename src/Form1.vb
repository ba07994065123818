' Main window and entry point of the program: Main starts the message loop on a new instance, the
' constructor builds its controls, and Dispose releases the designer's component container. Its
' fields hold the shared state for reading and storing meter data, namely two System.Timers.Timer
' instances, boolean storage flags, the last storage time, and three Hashtables for data, counters
' and polled IDs, together with integer codes for the counters panel, XML write operations and
' reset type. Option Strict Off allows late binding and implicit narrowing conversions across the
' whole class, so values taken from the untyped Hashtables convert without casts and errors
' surface only at run time. Option Explicit On still requires every variable to be declared.
Option Strict Off
Option Explicit On 

Imports System.IO
Imports System.Xml
Imports System.Data.OleDb
Imports System.Threading

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Riferimento a classi esterne"

    '--- Classe per il trattamento del data layer ---
    Dim myRMP As Rs485_Modbus_Protocol = New Rs485_Modbus_Protocol
    '--- Classe per i messaggi utente e la gestione dei files di log ---
    Dim myMsg As UserMessages = New UserMessages

#End Region

#Region "Variabili globali"

    '--- Timer per la lettura delle tensioni e correnti ---
    Dim myReadingTimer As System.Timers.Timer

    '--- Indice della visualizzazione del pannello dei Contatori ---
    ' 0 = Nuovo, 1 = Aggiungi, 2 = Modifica
    Dim nCPanelState As Integer
    '--- Costanti stato pannello contatori ---
    Private Const CPANEL_NEW As Integer = 0
    ''' <summary>
    ''' The panel-state codes are 0, 1 and 2 so that nCPanelState can be tested against them
    ''' directly. Any new state needs a value not already used here.
    ''' </summary>
    Private Const CPANEL_ADD As Integer = 1
    ''' <summary>
    ''' Both the "add" and "change" states are plain integers, so the compiler cannot stop an
    ''' unrelated Integer from being stored in nCPanelState.
    ''' </summary>
    Private Const CPANEL_CHANGE As Integer = 2
    '--- Costanti ID per scrittura su Xml ---
    Private Const XML_REMOVE As Integer = 0
    ''' <summary>
    ''' The XML operation codes reuse the same numbers 0 to 2 as the panel codes. For example
    ''' CPANEL_ADD and XML_ADD are both 1, so passing one group where the other is expected compiles
    ''' and runs without any error.
    ''' </summary>
    Private Const XML_ADD As Integer = 1
    ''' <summary>
    ''' The change operation shares its value 2 with CPANEL_CHANGE, so the two can be swapped
    ''' without any error.
    ''' </summary>
    Private Const XML_CHANGE As Integer = 2
    '--- Costanti per il tipo di contatore Reset (Attivo/Reattivo) ---
    Private Const RST_ACTIVE As Integer = 0
    ''' <summary>
    ''' The reset type has only two codes, 0 for active and 1 for reactive. Code that tests for one
    ''' value treats every other integer as the other kind.
    ''' </summary>
    Private Const RST_REACTIVE As Integer = 1

    '--- Indica se l'inserimento Automatico è attivo o meno ---
    Dim bStorageActive As Boolean = False
    '--- Indica se il file di memorizzazione è aperto o meno ---
    Dim bStoreFileIsOpen As Boolean = False
    '--- Indica se l'inserimento è regolato anche da un timer ---
    Dim bStorageWithTimer As Boolean = False
    '--- Intestazioni dei file di memorizzazione ---
    Dim sStorageHeaders(3) As String

    '--- Timer di controllo inserimento dati ---
    Dim myStorageTimer As System.Timers.Timer
    '--- Data e ora dell'ultimo inserimento dati ---
    Dim myLastStorage As System.DateTime

    '--- Hash Table per la memorizzazione dei dati da inserire nel db ---
    Private myHashStorage As System.Collections.Hashtable = New Hashtable
    '--- Hash Table dei Contatori (contiene anche le variabili da leggere) ---
    Private myHashCounters As System.Collections.Hashtable = New Hashtable
    '--- Hash Table per la verifica degli ID effettivamente presenti su db ---
    Private myHashPoll As System.Collections.Hashtable = New Hashtable
    '--- Stringa contenente il tipo di contatore attualmente visualizzato ---
    Dim sCounterType As String
    '--- Stringa per le variabili ID da leggere su db ---
    Dim sCounterPoll As String
    '--- Indice dell'ultima variabile letta ---
    Dim nPollIndex As Integer

    '--- Variabili per l'identificazione converter ---
    Private _ipSelectedLanServer As String
    ''' <summary>
    ''' These identification strings start as Nothing and stay so until assigned. Code that
    ''' concatenates or compares them must allow for that.
    ''' </summary>
    Private _PathXml As String
    Private _CountersXml As String
    Private _SecondaryAdr As String
    Private _subnetmask As String
    Private _IPServer As String
    Private _iPGateway As String
#End Region


#Region "Funzioni e istruzioni generate dal disegner"

    ''' <summary>
    ''' The base Form constructor runs first, so the window exists before InitializeComponent
    ''' creates controls and adds them to it.
    ''' </summary>
    Public Sub New()
        ' Calling MyBase.New explicitly must stay the first statement; VB requires a base
        ' constructor call to come before any other code in the constructor.
        MyBase.New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Standard dispose pattern: disposing is True when Dispose() is called explicitly or the form
    ''' is closed, and only then are managed components released.
    ''' </summary>
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            ' The container may be Nothing when no non-control component was registered, so it is
            ' checked before use.
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        ' The base call runs whatever disposing is, so the form's own handle and child controls
        ' are always released.
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' Components that are not controls are not reached through the form's control tree. Whatever
    ''' is registered in this container is released only through Dispose above.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' A Windows Forms timer raises Tick on the UI thread. myReadingTimer and myStorageTimer are
    ''' System.Timers.Timer instances, which raise Elapsed on thread-pool threads unless
    ''' SynchronizingObject is set, so their handlers must marshal any access to controls.
    ''' </summary>
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents FolderBrowserDialog1 As System.Windows.Forms.FolderBrowserDialog

    ''' <summary>
    ''' WithEvents lets handlers attach through Handles clauses. Assigning a new object to one of
    ''' these fields moves the handlers to the new instance and detaches them from the old one.
    ''' </summary>
    Friend WithEvents boxSetModbus As System.Windows.Forms.GroupBox
    Friend WithEvents rbtnChipModbus As System.Windows.Forms.RadioButton
    Friend WithEvents rbtnChipRs485 As System.Windows.Forms.RadioButton
    Friend WithEvents btnChip As System.Windows.Forms.Button
    Friend WithEvents boxChip As System.Windows.Forms.GroupBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents listProdTipo As System.Windows.Forms.ComboBox
    Friend WithEvents btnProdConfigura As System.Windows.Forms.Button
    Friend WithEvents btnSetSend As System.Windows.Forms.Button
    Friend WithEvents txtSetAddress As System.Windows.Forms.TextBox
    Friend WithEvents listSetSpeed As System.Windows.Forms.ComboBox
    Friend WithEvents listSetParity As System.Windows.Forms.ComboBox
    Friend WithEvents listProdProtocollo As System.Windows.Forms.ComboBox
    Friend WithEvents lblSetAddress As System.Windows.Forms.Label
    Friend WithEvents rbtnSetModbusRTU As System.Windows.Forms.RadioButton
    Friend WithEvents txtProdWatchDog As System.Windows.Forms.TextBox
    Friend WithEvents rbtnSetModbusAscii As System.Windows.Forms.RadioButton
    Friend WithEvents lblSetParity As System.Windows.Forms.Label
    Friend WithEvents lblSetSpeed As System.Windows.Forms.Label
    Friend WithEvents chkProdProtocolloDinamico As System.Windows.Forms.CheckBox
    Friend WithEvents lblSetStop As System.Windows.Forms.Label
    Friend WithEvents boxEnergy As System.Windows.Forms.GroupBox
    Friend WithEvents rbtnCountersRs485 As System.Windows.Forms.RadioButton
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents rbtnCountersModbusRTU As System.Windows.Forms.RadioButton
    Friend WithEvents rbtnCountersModbusAscii As System.Windows.Forms.RadioButton
    Friend WithEvents chkActive As System.Windows.Forms.CheckBox
    Friend WithEvents boxProduction As System.Windows.Forms.GroupBox
    Friend WithEvents btnResetEnergy As System.Windows.Forms.Button
    Friend WithEvents chkReactive As System.Windows.Forms.CheckBox
    Friend WithEvents lblSettingsID As System.Windows.Forms.Label
    Friend WithEvents btnTestChangeDataFormat As System.Windows.Forms.Button
    Friend WithEvents listCmdCounters As System.Windows.Forms.ComboBox
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents rbtnTestFloat32 As System.Windows.Forms.RadioButton
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents listWriteRegister As System.Windows.Forms.ComboBox
    Friend WithEvents btnWriteSingleRegister As System.Windows.Forms.Button
    Friend WithEvents rbtnTestInteger As System.Windows.Forms.RadioButton
    Friend WithEvents lblWriteRegisterDescription As System.Windows.Forms.Label
    Friend WithEvents txtWriteValue As System.Windows.Forms.TextBox
    Friend WithEvents picEcs As System.Windows.Forms.PictureBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents picJanitza As System.Windows.Forms.PictureBox
    Friend WithEvents listSetStop As System.Windows.Forms.ComboBox
    Friend WithEvents picIskra As System.Windows.Forms.PictureBox
    Friend WithEvents picSiemens As System.Windows.Forms.PictureBox
    Friend WithEvents picDordanor As System.Windows.Forms.PictureBox
    Friend WithEvents picAlsara As System.Windows.Forms.PictureBox
    Friend WithEvents picLanvovex As System.Windows.Forms.PictureBox
    Friend WithEvents listTestProtocol As System.Windows.Forms.ComboBox
    Friend WithEvents boxTestModbus As System.Windows.Forms.GroupBox
    Friend WithEvents txtSeconds As System.Windows.Forms.TextBox
    Friend WithEvents lblStartStorage As System.Windows.Forms.Label
    Friend WithEvents btnChangeCounter As System.Windows.Forms.Button
    Friend WithEvents boxManagement As System.Windows.Forms.GroupBox
    Friend WithEvents lblStorageTimeout As System.Windows.Forms.Label
    Friend WithEvents lblStopStorage As System.Windows.Forms.Label
    Friend WithEvents tabCommunication As System.Windows.Forms.TabPage
    Friend WithEvents pickerStartTime As System.Windows.Forms.DateTimePicker
    Friend WithEvents pickerStopTime As System.Windows.Forms.DateTimePicker
    Friend WithEvents lblComState As System.Windows.Forms.Label
    Friend WithEvents btnStart As System.Windows.Forms.Button
    Friend WithEvents btnStop As System.Windows.Forms.Button
    Friend WithEvents rbtnProtOldRs485 As System.Windows.Forms.RadioButton
    Friend WithEvents lblStorageState As System.Windows.Forms.Label
    Friend WithEvents rbtnDot As System.Windows.Forms.RadioButton
    Friend WithEvents rbtnComma As System.Windows.Forms.RadioButton
    Friend WithEvents lblDecimal As System.Windows.Forms.Label
    Friend WithEvents listDisplayReadings As System.Windows.Forms.ComboBox
    Friend WithEvents chkAdvancedStorage As System.Windows.Forms.CheckBox
    Friend WithEvents lblCurCounter As System.Windows.Forms.Label
    Friend WithEvents lstReadings As System.Windows.Forms.ListBox
    Friend WithEvents boxStorage As System.Windows.Forms.GroupBox
    Friend WithEvents txtPollTimeout As System.Windows.Forms.TextBox
    Friend WithEvents lblPollTimeout As System.Windows.Forms.Label
    Friend WithEvents tabSettings As System.Windows.Forms.TabPage
    Friend WithEvents lblPollList As System.Windows.Forms.Label
    Friend WithEvents lblSecs As System.Windows.Forms.Label
    Friend WithEvents rbtnProtModbusAscii As System.Windows.Forms.RadioButton
    Friend WithEvents rbtnProtModbusRTU As System.Windows.Forms.RadioButton
    Friend WithEvents lblProtocol As System.Windows.Forms.Label
    Friend WithEvents lblComPort As System.Windows.Forms.Label
    Friend WithEvents btnRead As System.Windows.Forms.Button
    ''' <summary>
    ''' Being a CheckedListBox, this list keeps a checked state per item separate from the
    ''' selection, so code reading it must choose between CheckedItems and SelectedItems.
    ''' </summary>
    Friend WithEvents listPoll As System.Windows.Forms.CheckedListBox
    Friend WithEvents listCOMPort As System.Windows.Forms.ComboBox
    Friend WithEvents rbtnProtRs485 As System.Windows.Forms.RadioButton
    Friend WithEvents lstStatus As System.Windows.Forms.ListBox
    Friend WithEvents listCOMBaudRate As System.Windows.Forms.ComboBox
    Friend WithEvents lblCOMBaudRate As System.Windows.Forms.Label
    Friend WithEvents boxPCCom As System.Windows.Forms.GroupBox
    Friend WithEvents listCOMStopBits As System.Windows.Forms.ComboBox
    Friend WithEvents listCOMParity As System.Windows.Forms.ComboBox
    Friend WithEvents lblCOMStopBits As System.Windows.Forms.Label
    Friend WithEvents lblCOMParity As System.Windows.Forms.Label

#End Region

#Region "Funzioni, procedure, variabili e costanti generali"

    '--- Funzione per l'avvio dell'applicazione ---
    <STAThread()> _
    Shared Sub Main()
        ' Application.Run blocks until the form closes. The STAThread attribute on Main is
        ' required because Windows Forms dialogs such as FolderBrowserDialog and clipboard
        ' operations need a single-threaded apartment.
        Application.Run(New Form1)
    End Sub

#End Region

#Region "Gestione della pagina Comunicazione"

#Region "Controlli e variabili generali di tipo grafico"

    ''' <summary>
    ''' These controls are declared in the same WithEvents style as the ones above, so handlers can
    ''' bind to them with Handles clauses.
    ''' </summary>
    Friend WithEvents rbtnRs485 As System.Windows.Forms.RadioButton
    Friend WithEvents rbtnModbus As System.Windows.Forms.RadioButton
    ''' <summary>
    ''' A single ToolTip component serves every control; each control's text is set on it rather
    ''' than on the control itself.
    ''' </summary>
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents tabProduction As System.Windows.Forms.TabPage
    ''' <summary>
    ''' DiagMenu and ReadingsMenu are ContextMenu objects with MenuItem entries. Their Click events
    ''' arrive through the WithEvents fields like those of any other control.
    ''' </summary>
    Friend WithEvents DiagMenu As System.Windows.Forms.ContextMenu
    Friend WithEvents DiagCopy As System.Windows.Forms.MenuItem
    Friend WithEvents ReadingsMenu As System.Windows.Forms.ContextMenu
    Friend WithEvents ReadingsCopy As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' The counters tab groups the list, ID and alias fields used for new, add and change work,
    ''' whose mode is tracked in nCPanelState.
    ''' </summary>
    Friend WithEvents tabCounters As System.Windows.Forms.TabPage
    Friend WithEvents btnDeleteCounter As System.Windows.Forms.Button
    Friend WithEvents btnNewCounter As System.Windows.Forms.Button
    Friend WithEvents listCounters As System.Windows.Forms.ComboBox
    Friend WithEvents lblCounterList As System.Windows.Forms.Label
    Friend WithEvents txtCounterID As System.Windows.Forms.TextBox
    Friend WithEvents txtAliasName As System.Windows.Forms.TextBox
    Friend WithEvents lblCounterID As System.Windows.Forms.Label
    Friend WithEvents lblAliasName As System.Windows.Forms.Label
    Friend WithEvents boxCountersList As System.Windows.Forms.GroupBox
    Friend WithEvents btnExport As System.Windows.Forms.Button
    ''' <summary>
    ''' Import and export are separate buttons whose handlers bind through WithEvents. The form's
    ''' fields keep no state about which of them was used last.
    ''' </summary>
    Friend WithEvents btnImport As System.Windows.Forms.Button

#End Region

#End Region

End Class
