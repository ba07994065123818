''' <summary>
''' Classe per i messaggi utente: the captions and the numbered messages that Form1 shows.
''' LoadLabels fills the captions in Italian for it-IT and in English for any other language, and
''' GetString returns the message of that number in the same language.
''' </summary>
Public Class UserMessages

    ''' <summary>
    ''' Language code from the last LoadLabels call, which GetString reads so that messages follow
    ''' the captions. Before LoadLabels has ever run, it holds no code and so never equals "it-IT",
    ''' which makes GetString return English.
    ''' </summary>
    Private sLanguage As String

    ' Captions
    Public Title As String
    ''' <summary>
    ''' Each caption field stays Nothing until LoadLabels runs. Every LoadLabels call assigns all of
    ''' them in one branch, so a later call with another code replaces the whole set. The fields are
    ''' public and writable, so a caller can overwrite a single caption after loading.
    ''' </summary>
    Public tabCounters As String
    Public tabCommunication As String
    Public tabSettings As String
    Public rbtnRs485 As String
    Public lblCounterList As String
    Public lblAlias As String
    Public btnImport As String
    Public btnExport As String
    Public btnNew As String
    Public btnAdd As String
    Public btnRemove As String
    Public btnCancel As String
    Public btnChange As String
    Public btnConfirm As String
    Public boxManagement As String
    Public sSelect As String
    Public lblProtocol As String
    Public lblPollList As String
    Public lblCOMPort As String
    Public lblCOMBaudRate As String
    Public lblParity As String
    Public boxPCCom As String
    Public btnStart As String
    Public btnStop As String
    ''' <summary>
    ''' Ends with a colon and a space in both languages, so text joined after it stays apart from
    ''' the caption.
    ''' </summary>
    Public lblCurCounter As String
    Public lblPollTimeout As String
    Public chkActiveEnergy As String
    Public chkReactiveEnergy As String
    Public btnReset As String
    Public btnSend As String
    ''' <summary>
    ''' Like Title and rbtnRs485, these two get the same text in both branches of LoadLabels.
    ''' </summary>
    Public rbtnChipRs485 As String
    Public rbtnChipModbus As String
    Public boxEnergy As String
    Public boxModbus As String
    Public boxChip As String
    Public sModbusAddress As String
    Public sCounterID As String
    Public boxStorage As String
    Public sStorageActive As String
    Public sStorageInactive As String
    Public lblStartStorage As String
    Public lblStopStorage As String
    ''' <summary>
    ''' Unlike lblPollTimeout, this caption names its unit (seconds) in both languages.
    ''' </summary>
    Public lblStorageTimeout As String
    Public boxAdvancedSettings As String
    Public rbtnComma As String
    Public rbtnDot As String
    Public lblDecimal As String

    ' Numbered messages: the index is the number that GetString takes
    Private msgItArray() As String = {"", _
        "Contatori di energia azzerati", _
        "", "", _
        "ID contatore o indirizzo Modbus non valido", _
        "Nessun contatore da interrogare", _
        "", "", _
        "Configurazione del prodotto eseguita", _
        "Impossibile aggiornare il file dei contatori", _
        "Contatore modificato", _
        "Inserire alias e ID", _
        "Alias già presente nella lista", _
        "Contatore aggiunto", _
        "Rimuovere il contatore selezionato?", _
        "Lista contatori esportata in", _
        "Lista contatori importata", _
        "File counters.xml non trovato", _
        "", "", _
        "Valore non valido", _
        "", _
        "Azzerare i contatori di energia?", _
        "", "", "", _
        "Cambiare il protocollo dell'interfaccia?" & vbCrLf & "Il contatore sarà tolto dalla lista", _
        "Inviare la configurazione del prodotto?", _
        "Protocollo dell'interfaccia cambiato: contatore rimosso dalla lista", _
        "", "", _
        "La cartella dei dati indicata nel registro non esiste", _
        "Un file di memorizzazione è aperto in un altro programma: chiuderlo prima", _
        "L'ora di fine deve essere successiva all'ora di inizio e all'ora attuale", _
        "Inviare la configurazione Modbus?", _
        "Configurazione Modbus inviata", _
        "Formato dei valori cambiato", _
        "Registro scritto", _
        "Formato dei valori: 0 = float32, 1 = intero", _
        "Azzeramento energie: 1 = attiva, 2 = reattiva, 3 = entrambe"}

    ''' <summary>
    ''' Parallel to the Italian array above, with the same layout at indices 0 to 39, so one number
    ''' names the same message in both languages. Index 0 and the gaps at 2, 3, 6, 7, 18, 19, 21, 23
    ''' to 25, 29 and 30 hold empty strings, so GetString returns an empty string for them. A new
    ''' message has to go at the same index in both arrays, or the two languages drift apart.
    ''' Message 26 spans two lines through vbCrLf.
    ''' </summary>
    Private msgEngArray() As String = {"", _
        "Energy counters reset", _
        "", "", _
        "Invalid counter ID or Modbus address", _
        "No counter to poll", _
        "", "", _
        "Product configuration done", _
        "The counters file could not be updated", _
        "Counter changed", _
        "Alias and ID must be filled in", _
        "Alias already in the list", _
        "Counter added", _
        "Remove the selected counter?", _
        "Counters list exported to", _
        "Counters list imported", _
        "File counters.xml not found", _
        "", "", _
        "Invalid value", _
        "", _
        "Reset the energy counters?", _
        "", "", "", _
        "Change the interface protocol?" & vbCrLf & "The counter will leave the list", _
        "Send the product configuration?", _
        "Interface protocol changed: counter removed from the list", _
        "", "", _
        "The data folder named in the registry does not exist", _
        "A storage file is open in another program: close it first", _
        "The stop time must be later than the start time and than now", _
        "Send the Modbus configuration?", _
        "Modbus configuration sent", _
        "Value format changed", _
        "Register written", _
        "Value format: 0 = float32, 1 = integer", _
        "Energy reset: 1 = active, 2 = reactive, 3 = both"}

    ''' <summary>
    ''' Picks the array by an exact comparison of sLanguage with "it-IT" and returns the entry at
    ''' nIndex. A number below 0 or above 39 raises IndexOutOfRangeException. Example: after
    ''' LoadLabels("it-IT"), GetString(12) gives "Alias già presente nella lista". After
    ''' LoadLabels("en-US"), or with no LoadLabels call at all, it gives "Alias already in the
    ''' list".
    ''' </summary>
    Public Function GetString(ByVal nIndex As Integer) As String
        If sLanguage = "it-IT" Then
            ' Reached only when LoadLabels last received exactly "it-IT".
            Return msgItArray(nIndex)
        Else
            ' Covers every other code, including other Italian locales such as "it-CH", and the
            ' state before any LoadLabels call.
            Return msgEngArray(nIndex)
        End If
    End Function

    ''' <summary>
    ''' Sets the language for both captions and messages in one call, so GetString's language and
    ''' the captions always match after it returns.
    ''' </summary>
    Public Sub LoadLabels(ByVal sLang As String)
        ' Stored before the captions are assigned, so GetString switches language together with
        ' them.
        sLanguage = sLang
        ' Only the exact code "it-IT" selects Italian. Any other value falls through to the
        ' English branch.
        If sLang = "it-IT" Then
            ' The two branches assign the same fields in the same order. A new caption field needs
            ' an assignment in both branches, or it stays Nothing in one language.
            Title = "Modbus Master"
            tabCounters = "Contatori"
            tabCommunication = "Comunicazione"
            tabSettings = "Impostazioni"
            rbtnRs485 = "Rs485"
            lblCounterList = "Lista contatori"
            lblAlias = "Alias"
            btnImport = "Importa"
            btnExport = "Esporta"
            btnNew = "Nuovo"
            btnAdd = "Aggiungi"
            btnRemove = "Rimuovi"
            btnCancel = "Annulla"
            btnChange = "Modifica"
            btnConfirm = "Conferma"
            boxManagement = "Gestione"
            sSelect = "Seleziona..."
            lblProtocol = "Protocollo"
            lblPollList = "Contatori da interrogare"
            lblCOMPort = "Porta COM"
            lblCOMBaudRate = "Velocità"
            lblParity = "Parità"
            boxPCCom = "Comunicazione PC"
            btnStart = "Avvia"
            btnStop = "Ferma"
            lblCurCounter = "Contatore: "
            lblPollTimeout = "Intervallo"
            chkActiveEnergy = "Energia attiva"
            chkReactiveEnergy = "Energia reattiva"
            btnReset = "Azzera"
            btnSend = "Invia"
            rbtnChipRs485 = "Rs485"
            rbtnChipModbus = "Modbus"
            boxEnergy = "Azzeramento energie"
            boxModbus = "Configurazione Modbus"
            boxChip = "Protocollo interfaccia"
            sModbusAddress = "Indirizzo Modbus"
            sCounterID = "ID contatore"
            boxStorage = "Memorizzazione"
            sStorageActive = "Memorizzazione attiva"
            sStorageInactive = "Memorizzazione non attiva"
            lblStartStorage = "Inizio"
            lblStopStorage = "Fine"
            lblStorageTimeout = "Intervallo (s)"
            boxAdvancedSettings = "Impostazioni avanzate"
            rbtnComma = "Virgola"
            rbtnDot = "Punto"
            lblDecimal = "Separatore decimale"
        Else
            ' English is the fallback for every code other than "it-IT".
            Title = "Modbus Master"
            tabCounters = "Counters"
            tabCommunication = "Communication"
            tabSettings = "Settings"
            rbtnRs485 = "Rs485"
            lblCounterList = "Counters list"
            lblAlias = "Alias"
            btnImport = "Import"
            btnExport = "Export"
            btnNew = "New"
            btnAdd = "Add"
            btnRemove = "Remove"
            btnCancel = "Cancel"
            btnChange = "Change"
            btnConfirm = "Confirm"
            boxManagement = "Management"
            sSelect = "Select..."
            lblProtocol = "Protocol"
            lblPollList = "Counters to poll"
            lblCOMPort = "COM port"
            lblCOMBaudRate = "Speed"
            lblParity = "Parity"
            boxPCCom = "PC communication"
            btnStart = "Start"
            btnStop = "Stop"
            lblCurCounter = "Counter: "
            lblPollTimeout = "Poll interval"
            chkActiveEnergy = "Active energy"
            chkReactiveEnergy = "Reactive energy"
            btnReset = "Reset"
            btnSend = "Send"
            rbtnChipRs485 = "Rs485"
            rbtnChipModbus = "Modbus"
            boxEnergy = "Energy reset"
            boxModbus = "Modbus configuration"
            boxChip = "Interface protocol"
            sModbusAddress = "Modbus address"
            sCounterID = "Counter ID"
            boxStorage = "Storage"
            sStorageActive = "Storage active"
            sStorageInactive = "Storage inactive"
            lblStartStorage = "Start"
            lblStopStorage = "Stop"
            lblStorageTimeout = "Interval (s)"
            boxAdvancedSettings = "Advanced settings"
            rbtnComma = "Comma"
            rbtnDot = "Dot"
            ' Last assignment of the English branch. All caption fields are set by this point,
            ' whichever branch ran.
            lblDecimal = "Decimal separator"
        End If
    End Sub

End Class
