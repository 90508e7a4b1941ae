' Collects diagnostic messages into an optional append-only text file and an optional MySQL log
' database, and counts every message by kind and by nesting depth. Callers set the database fields
' and an optional external process id first, then switch UseDB on. That opens one unpooled
' connection and, without an external id, inserts a row into prozesse whose generated key tags
' every later message row. Each logInfo call, whether direct or queued through logInfoAsync and
' its helper thread, runs under one lock: it updates the counters, filters by LogLevel, then
' writes to the file and the database. Dispose stamps the process end time and closes the
' connection.
Imports MySql.Data.MySqlClient
Imports System.Threading
Imports System.IO

''' <summary>
''' One instance carries one logging session, with its counters, its nesting depth and at most one
''' open connection; the queue and both mutexes further down are shared by all instances.
''' </summary>
Public Class clsDebug

    Private bUseLogFile As Boolean
    Private sLogFilePfad As String
    Private bUseDB As Boolean
    ''' <summary>
    ''' Levels and kinds share numbers, so logInfo compares a kind directly with the level: a kind
    ''' is written only when its number is not above the level, e.g. LogLevel Warnungen (3) writes
    ''' Fehler (2) but drops Info (4).
    ''' </summary>
    Public Enum mrLogLevel
        mrLogLevelNichts = 0
        mrLogLevelkritischeFehler = 1
        mrLogLevelFehler = 2
        mrLogLevelWarnungen = 3
        mrLogLevelInfo = 4
    End Enum
    ''' <summary>
    ''' Values double as indices into lCounter, sErsterEintrag and the first dimension of
    ''' lCounterEbenen; Header (0) has no text label and passes every level, even Nichts.
    ''' </summary>
    Public Enum mrLogArt
        mrLogArtHeader = 0
        mrLogArtkritischeFehler = 1
        mrLogArtFehler = 2
        mrLogArtWarnung = 3
        mrLogArtInfo = 4
    End Enum
    Private udLogLevel As clsDebug.mrLogLevel
    'Logging-Counter für die einzelnen Log-Arten (krit. Fehler, Fehler, Warnung, Info)
    Private lCounter() As Integer
    ''' <summary>
    ''' Counts per kind (first index) and depth (second); the column at depth+1 keeps the counts of
    ''' the deeper level last left, which liefereAnzahlLogEintraegeLetzteEbene reads.
    ''' </summary>
    Private lCounterEbenen(0, 0) As Integer
    ''' <summary>
    ''' Text of the first message of each kind, stored before level filtering and before any
    ''' truncation for the database.
    ''' </summary>
    Private sErsterEintrag() As String

    ''' <summary>
    ''' Current nesting depth, never below 0; used for file indentation and the LogEbene column.
    ''' </summary>
    Private lAktuelleLogEbene As Integer
    Private oSperreLogInfo As New Object

    Private conConnection As MySqlConnection
    Private sLogProzessID As String
    ''' <summary>
    ''' Set after the first failed insert into meldungen; from then on logInfo no longer writes to
    ''' the database for this instance.
    ''' </summary>
    Private bDBError As Boolean
    Private bLogFileEinruecken As Boolean

    Private sProgrammName As String
    ''' <summary>
    ''' True when ProzessID came from the caller; then UseDB creates no prozesse row and Dispose
    ''' leaves its end time alone.
    ''' </summary>
    Private bProcessCreatedExternal As Boolean = False

    Private sDBServer As String
    Private sDBUser As String
    Private sDBPassWort As String
    Private sDBPort As String
    Private sDBName As String

    ''' <summary>
    ''' Order matters: UseDB is set False before the DB setters because they throw while it is True.
    ''' The defaults log only Header entries, and the program name and log file sit beside the
    ''' executing assembly, named after it with .exe and .log.
    ''' </summary>
    Public Sub New()
        LogLevel = mrLogLevel.mrLogLevelNichts
        UseLogFile = False
        UseDB = False
        DBServer = "debugdb.example"
        DBUser = "debug"
        DBPassWort = "<DB_PASSWORD>"
        DBPort = "3306"
        DBName = "Debug"
        bLogFileEinruecken = False
        ProgrammName = AppDomain.CurrentDomain.BaseDirectory & Reflection.Assembly.GetExecutingAssembly.GetName.Name & ".exe"

        LogFilePfad = AppDomain.CurrentDomain.BaseDirectory & Reflection.Assembly.GetExecutingAssembly.GetName.Name & ".log"

        ' All three arrays get upper bound 4, one slot per mrLogArt; lCounterEbenen starts with
        ' depths 0 and 1 so that reading depth+1 at depth 0 stays in range.
        ReDim lCounter(mrLogArt.mrLogArtInfo)
        lAktuelleLogEbene = 0
        ReDim lCounterEbenen(mrLogArt.mrLogArtInfo, lAktuelleLogEbene + 1)
        ReDim sErsterEintrag(mrLogArt.mrLogArtInfo)
        Dim lZaehler As Integer
        For lZaehler = 0 To lCounter.Length - 1
            lCounter(lZaehler) = 0
            lCounterEbenen(lZaehler, lAktuelleLogEbene) = 0
            lCounterEbenen(lZaehler, lAktuelleLogEbene + 1) = 0
            sErsterEintrag(lZaehler) = ""
        Next
    End Sub

    ' Flag: Has Dispose already been called?
    Dim bDisposed As Boolean = False

    ''' <summary>
    ''' Touches the database only when UseDB is on; a failed end-time update closes the connection
    ''' and rethrows, so the later close and reset are skipped.
    ''' </summary>
    Public Sub Dispose()
        If UseDB Then
            'bei einem externe angelegten Prozess, insbesondere bei meinem Debug-Forumlar kein Endzeitpunkt setzen
            If Not bProcessCreatedExternal Then
                Dim strSQL As String
                Dim command As MySqlCommand

                strSQL = "UPDATE Prozesse SET Endzeit = @Endzeit WHERE ProzessID = @ProzessID"
                command = New MySqlCommand(strSQL, conConnection)
                ' Times are sent as text in MySQL datetime form, like every database timestamp
                ' this class writes.
                command.Parameters.AddWithValue("@Endzeit", Format(Now(), "yyyy-MM-dd HH:mm:ss"))
                command.Parameters.AddWithValue("@ProzessID", sLogProzessID)
                Try
                    command.ExecuteNonQuery()
                Catch
                    ' The connection is closed also when the end time cannot be written.
                    conConnection.Close()
                    Throw
                End Try

                command = Nothing
            End If

            Try
                conConnection.Close()
            Catch ex As Exception
                logInfo("Verbindung zur Fehler-Datenbank kann nicht geschlossen werden", mrLogArt.mrLogArtWarnung)
            End Try

            conConnection = Nothing

        End If

        bDisposed = True
    End Sub

    Public Property UseLogFile() As Boolean
        Get
            UseLogFile = bUseLogFile
        End Get
        Set(ByVal Value As Boolean)

            bUseLogFile = Value

        End Set
    End Property

    Public Property LogLevel() As mrLogLevel
        Get
            LogLevel = udLogLevel
        End Get
        Set(ByVal Value As mrLogLevel)

            udLogLevel = Value

        End Set
    End Property

    Public Property LogFilePfad() As String
        Get
            Return sLogFilePfad
        End Get
        Set(ByVal Value As String)

            sLogFilePfad = Value

        End Set
    End Property


    Public Property UseDB() As Boolean
        Get
            UseDB = bUseDB
        End Get
        Set(ByVal Value As Boolean)
            Dim sVerbindungsString As String

            bUseDB = Value
            If bUseDB Then
                ' pooling=false makes Close end the physical connection instead of returning it to
                ' a pool.
                sVerbindungsString = "server=" & sDBServer & "; user id=" & sDBUser & "; password=" & sDBPassWort & "; port=" & sDBPort & "; database=" & sDBName & "; pooling=false"
                'https://dev.mysql.com/doc/dev/connector-net/6.2/html/T_MySql_Data_MySqlClient_MySqlPoolManager.htm

                Try
                    conConnection = New MySqlConnection(sVerbindungsString)
                    conConnection.Open()
                    ' A ProzessID set by the caller beforehand suppresses the new prozesse row,
                    ' and the caller's id is then used for all message rows.
                    If ProzessID = "" Then
                        sLogProzessID = liefereNeuLogProzessID()
                    End If
                Catch ex As MySqlException
                    ' Only MySqlException is caught; the flag is reset before logging, so the
                    ' critical-error entry goes to the file only.
                    bUseDB = False
                    ' Open may have worked before the process row failed.
                    conConnection.Close()
                    logInfo("Verbindung zur Fehler-Datenbank kann nicht hergestellt werden", mrLogArt.mrLogArtkritischeFehler)
                End Try

            Else
                Try
                    ' Closing is skipped when no connection exists, as with the constructor's
                    ' initial UseDB = False.
                    If Not (IsNothing(conConnection)) Then
                        If conConnection.State = ConnectionState.Open Then
                            conConnection.Close()
                        End If
                    End If
                Catch ex As Exception
                    bUseDB = False
                    logInfo("Verbindung zur Fehler-Datenbank kann nicht geschlossen werden", mrLogArt.mrLogArtWarnung)
                End Try
                conConnection = Nothing
            End If

        End Set
    End Property

    Public Property LogFileEinruecken() As Boolean
        Get
            LogFileEinruecken = bLogFileEinruecken
        End Get
        Set(ByVal Value As Boolean)
            bLogFileEinruecken = Value
        End Set
    End Property

    Public Property ProgrammName() As String
        Get
            Return sProgrammName
        End Get
        Set(ByVal Value As String)
            sProgrammName = Value
        End Set
    End Property

    ''' <summary>
    ''' Write-only; like the other four DB setters it refuses changes while UseDB is on, because the
    ''' open connection was built from the old values.
    ''' </summary>
    Public WriteOnly Property DBServer() As String
        Set(ByVal Value As String)
            If Not UseDB Then
                sDBServer = Value
            Else
                Throw (New exClsDebugFehler("Der DB-Server kann nur bei geschlossener Datenbankverbindung gesetzt werden"))
            End If
        End Set
    End Property

    Public WriteOnly Property DBUser() As String
        Set(ByVal Value As String)
            If Not UseDB Then
                sDBUser = Value
            Else
                Throw (New exClsDebugFehler("Der DB-User kann nur bei geschlossener Datenbankverbindung gesetzt werden"))
            End If
        End Set
    End Property

    Public WriteOnly Property DBPassWort() As String
        Set(ByVal Value As String)
            If Not UseDB Then
                sDBPassWort = Value
            Else
                Throw (New exClsDebugFehler("Das DB-Passwort kann nur bei geschlossener Datenbankverbindung gesetzt werden"))
            End If
        End Set
    End Property

    Public WriteOnly Property DBPort() As String
        Set(ByVal Value As String)
            If Not UseDB Then
                sDBPort = Value
            Else
                Throw (New exClsDebugFehler("Der DB-Port kann nur bei geschlossener Datenbankverbindung gesetzt werden"))
            End If
        End Set
    End Property

    Public WriteOnly Property DBName() As String
        Set(ByVal Value As String)
            If Not UseDB Then
                sDBName = Value
            Else
                Throw (New exClsDebugFehler("Der DB-Name kann nur bei geschlossener Datenbankverbindung gesetzt werden"))
            End If
        End Set
    End Property


    ''' <summary>
    ''' Can be set once, and only while empty; setting it after UseDB has created a row throws, so
    ''' an external id must come before UseDB = True.
    ''' </summary>
    Public Property ProzessID() As String
        Get
            ProzessID = sLogProzessID
        End Get
        Set(ByVal Value As String)
            If sLogProzessID = "" Then
                bProcessCreatedExternal = True
                sLogProzessID = Value
            Else
                Throw (New exClsDebugFehler("ProzessID schon gesetzt"))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reads column depth+1. Example: IncLogEbene to depth 1, two warnings logged, DecLogEbene back
    ''' to 0; this returns 2 for mrLogArtWarnung until the next IncLogEbene clears that column.
    ''' </summary>
    Public Function liefereAnzahlLogEintraegeLetzteEbene(ByVal udLogArt As mrLogArt) As Integer
        liefereAnzahlLogEintraegeLetzteEbene = lCounterEbenen(udLogArt, lAktuelleLogEbene + 1)
    End Function

    ''' <summary>
    ''' Clears the counts of the new depth and of the one below it, and grows the second dimension
    ''' when depth+1 would exceed it: from bounds (4,1), entering depth 1 grows it to (4,2). ReDim
    ''' Preserve may change only the last dimension, which is the depth dimension here.
    ''' </summary>
    Public Sub IncLogEbene()
        Dim uLogZaehler As Integer

        lAktuelleLogEbene = lAktuelleLogEbene + 1
        If UBound(lCounterEbenen, 2) <= lAktuelleLogEbene Then
            'zu kleines Array wird auf die benötigte Größe vergrößert
            ReDim Preserve lCounterEbenen(UBound(lCounterEbenen, 1), lAktuelleLogEbene + 1)
        End If
        For uLogZaehler = LBound(lCounterEbenen, 1) To UBound(lCounterEbenen, 1)
            lCounterEbenen(uLogZaehler, lAktuelleLogEbene) = 0
            lCounterEbenen(uLogZaehler, lAktuelleLogEbene + 1) = 0
        Next
    End Sub

    ''' <summary>
    ''' Stops at 0 and leaves the counts of the depth just left in place for
    ''' liefereAnzahlLogEintraegeLetzteEbene.
    ''' </summary>
    Public Sub DecLogEbene()
        If lAktuelleLogEbene > 0 Then
            lAktuelleLogEbene = lAktuelleLogEbene - 1
        End If
    End Sub

    ''' <summary>
    ''' Header and any other value get an empty label.
    ''' </summary>
    Private Function cStrlogArt(ByVal udLogArt As mrLogArt) As String
        Select Case udLogArt
            Case mrLogArt.mrLogArtkritischeFehler
                cStrlogArt = "krit. Fehler:"
            Case mrLogArt.mrLogArtFehler
                cStrlogArt = "Fehler:"
            Case mrLogArt.mrLogArtWarnung
                cStrlogArt = "Warnung:"
            Case mrLogArt.mrLogArtInfo
                cStrlogArt = "Info:"
            Case Else
                cStrlogArt = ""
        End Select
    End Function

    ''' <summary>
    ''' Empty until a message of that kind arrives.
    ''' </summary>
    Public Function liefereErstenEintrag(ByVal udLogArt As mrLogArt) As String
        liefereErstenEintrag = sErsterEintrag(udLogArt)
    End Function


    Public Function liefereAnzahlLogEintraege(ByVal udLogArt As mrLogArt) As Long
        liefereAnzahlLogEintraege = lCounter(udLogArt)
    End Function

    ''' <summary>
    ''' iLogEbene must lie within the second dimension of lCounterEbenen, which IncLogEbene keeps at
    ''' least one above the current depth.
    ''' </summary>
    Public Overloads Sub logInfo(ByVal sInfo As String, ByVal udLogArt As mrLogArt, ByVal iLogEbene As Integer)
        ' The thread of logInfoAsync runs this too: counters, first entries and the connection are
        ' used by one thread at a time.
        SyncLock oSperreLogInfo
            lCounter(udLogArt) = lCounter(udLogArt) + 1
            ' Counted at iLogEbene, the depth captured at the call, also for queued entries.
            lCounterEbenen(udLogArt, iLogEbene) = lCounterEbenen(udLogArt, iLogEbene) + 1
            ' The first message is recorded once, on the call that raises the counter to 1.
            If lCounter(udLogArt) = 1 Then
                sErsterEintrag(udLogArt) = sInfo
            End If

            ' Logging ausschalten (nur die erstellten Statistiken werden ausgegeben)
            'aber vorher die LogEbenen setzen ******
            If udLogArt > udLogLevel Then
                Exit Sub
            End If

            sInfo = InfoErgaenzung(sInfo)

            If bUseLogFile Then                         'eingerückt wird, wenn "Logfile einrücken" gesetzt ist und die Log-Art für den Debug-Log auch führt
                schreibeLogDatei(sInfo, udLogArt, iLogEbene)
            End If

            ' The error reported by schreibeLogDB re-enters logInfo on the same thread, which
            ' SyncLock allows, and because bDBError is already set it reaches only the file.
            If bUseDB And Not bDBError Then
                schreibeLogDB(sInfo, cStrlogArt(udLogArt), iLogEbene)
            End If

        End SyncLock
    End Sub

    ''' <summary>
    ''' Uses the depth current at call time.
    ''' </summary>
    Public Overloads Sub logInfo(ByVal sInfo As String, ByVal udLogArt As mrLogArt)
        logInfo(sInfo, udLogArt, lAktuelleLogEbene)
    End Sub

    ''' <summary>
    ''' Queued form of one call, holding the depth captured when logInfoAsync ran.
    ''' </summary>
    Private Structure LogEintragStruktur
        Dim sInfo As String
        Dim udLogArt As mrLogArt
        Dim iLogEbene As Integer
    End Structure

    Private Overloads Sub logInfo(ByVal strucLogInfo As LogEintragStruktur)
        logInfo(strucLogInfo.sInfo, strucLogInfo.udLogArt, strucLogInfo.iLogEbene)
    End Sub

    ''' <summary>
    ''' Shared by all instances; each logInfoAsync call adds one entry and starts one thread that
    ''' removes one.
    ''' </summary>
    Private Shared queueLogs As New Queue
    ' Made once for all instances, so that no constructor replaces a mutex another thread holds.
    Private Shared mutexLogDatei As New Mutex()
    Private Shared mutexLogInfoAsync As New Mutex()

    'die Veranlassung für die gleichzeitige Nutzung der Datei kommt aus dem Dropbox-Sync-Dienst.
    'Wenn dort ein Fehler auftritt wird diesr sofort von der Datei gemeldet.
    'in der Regel ist aber zeitnah die Fehler-Ursche durch den Dropbox-Sync-Dienst behoben, so dass nachfolgende Zugriffe ohne Probleme erfolgen werden.

    Private Sub schreibeLogDB(ByVal sInfo As String, ByVal sLogArt As String, ByVal iLogEbene As Integer)
        Dim sSQL As String
        Dim command As MySqlCommand
        Dim sZeitpunkt As String

        ' Example of the length check: a 300-character text first produces one extra warning row,
        ' whose own text is under 255 characters so the recursion ends there, then is cut to its
        ' first 255 characters.
        sZeitpunkt = Format(Now(), "yyyy-MM-dd HH:mm:ss")

        'prüfen, ob die Anzahl der Zeichen der Meldung größer 255 ist; wenn ja, wird 1 Meldung geschrieben, welche darauf hinweist; Zeichenkette in der Meldung wird gekürzt
        If Len(sInfo) > 255 Then
            'Meldung via Debug-Log über das zu langes Stringst in die Datenbank schreiben
            'Achtung: Rekursionsschleife!
            schreibeLogDB("Achtung: Meldungstext laenger als 255 Zeichen, bitte reduzieren.", cStrlogArt(mrLogArt.mrLogArtWarnung))

            'Meldungstext kürzen
            sInfo = sInfo.Substring(0, 255)

        End If

        ' Each message becomes one meldungen row tagged with this session's ProzessID.
        sSQL = "INSERT INTO meldungen (ProzessID, LogEbene, Zeitpunkt, Meldungsart, Meldungstext) VALUES (@ProzessID, @LogEbene, @Zeitpunkt, @Meldungsart, @Meldungstext)"
        command = New MySqlCommand(sSQL, conConnection)
        command.Parameters.AddWithValue("@ProzessID", sLogProzessID)
        command.Parameters.AddWithValue("@LogEbene", iLogEbene)
        command.Parameters.AddWithValue("@Zeitpunkt", sZeitpunkt)
        command.Parameters.AddWithValue("@Meldungsart", sLogArt)
        command.Parameters.AddWithValue("@Meldungstext", sInfo)

        Try
            command.ExecuteNonQuery()
        Catch ex As Exception
            ' The flag is set before logging, so the nested logInfo does not try the database
            ' again.
            bDBError = True
            logInfo("In Fehler-Datenbank kann nicht geschrieben werden", mrLogArt.mrLogArtFehler)
        End Try

        command = Nothing

    End Sub

    ''' <summary>
    ''' Uses the current depth, not the depth of the message being written.
    ''' </summary>
    Private Sub schreibeLogDB(ByVal sInfo As String, ByVal sLogArt As String)
        schreibeLogDB(sInfo, sLogArt, lAktuelleLogEbene)
    End Sub

    Private Sub schreibeLogDatei(ByVal sInfo As String, ByVal udLogArt As mrLogArt, ByVal iLogEbene As Integer)
        Dim sLogEbene As String
        Dim sLogEintrag As String
        Dim wsStreamWriter As StreamWriter

        If bLogFileEinruecken Then
            sLogEbene = Space(2 * iLogEbene)
        Else
            sLogEbene = ""
        End If


        ' Example: depth 2 with indentation on gives the timestamp, four spaces, then " 02
        ' Warnung: text"; without indentation only the padded level number shows the depth.
        sLogEintrag = Format(Now(), "yyyy_MM_dd_HH_mm_ss") & sLogEbene & " " & Format(iLogEbene, "00") & " " & cStrlogArt(udLogArt) & " " & sInfo

        ' The shared mutex serializes appends from all instances and threads in the process; every
        ' open or write failure is swallowed, so the release below is still reached.
        mutexLogDatei.WaitOne()

        Try
            'Log-Datei zum Anfügen öffnen
            wsStreamWriter = New StreamWriter(sLogFilePfad, True)

            ' The file is opened in append mode for each entry and closed in Finally, so no handle
            ' stays open between entries.
            Try
                wsStreamWriter.WriteLine(sLogEintrag)
            Catch ex As Exception

            Finally
                wsStreamWriter.Close()
            End Try
        Catch ex As Exception

        End Try

        mutexLogDatei.ReleaseMutex()

    End Sub

    Private Sub schreibeLogDatei(ByVal sInfo As String, ByVal udLogArt As mrLogArt)
        schreibeLogDatei(sInfo, udLogArt, lAktuelleLogEbene)
    End Sub

    'Eintrag in Logdatei wird asynchron durchgeführt (eigener Thread wird angestossen)

    'Der Thread (logInfoAsyncHelper) liest alle verfügbaren Lofdateieinträge aus und
    'schreibt diese in Ruhe in die Datei. So wird Parallelität bwz. Echtzeit-crash wahrscheinlich vermieden.

    'Die Log-Ebene wird zum ausführungszeitpunkt des Threads vom Hauptprogramm abgefragt,
    'wenn das Hauptprogramm ohne warten weiterläuft und die Log-Ebene sich ändert werden die logAsync-Einträge falsch aufgezeichnet
    'lösung: Vorher mit der Log-Ebene aus der globalen Variable wird sichergestellt, so dass diese bei der Abarbeitung des asynchronen Eintrages verwendet wird.
    Public Sub logInfoAsync(ByVal sInfo As String, ByVal udLogArt As mrLogArt)
        Dim asyncThread As Thread
        Dim strucLogInfo As LogEintragStruktur

        'Für den Fall, dass sich die Log-Eintrage im Hintergrund überschreiten, wird die Log-Ebene mit dem Eintrag schon zwischengespeichert
        'Wird der Zeitpunkt zur Abfrage der Log-Ebene zur Ausführung bestimmt, kann es sein, dass das Programm die Log-Ebene schon wieder verändert haben..
        strucLogInfo = New LogEintragStruktur()
        strucLogInfo.sInfo = sInfo
        strucLogInfo.udLogArt = udLogArt
        strucLogInfo.iLogEbene = lAktuelleLogEbene

        ' The enqueue and each helper's dequeue-and-write hold the same mutex, so entries are
        ' written in the order they were queued, whatever order the threads start in.
        mutexLogInfoAsync.WaitOne()
        queueLogs.Enqueue(strucLogInfo)

        mutexLogInfoAsync.ReleaseMutex()

        'ein neuer Thread wird angestossen. Der neue Thread ruft die Routine logInfoAsyncHelper() auf.
        asyncThread = New Thread(AddressOf logInfoAsyncHelper)
        asyncThread.Name = "logInfoAsync"
        ' Returns without waiting; the entry may be written after the caller has continued.
        asyncThread.Start()

    End Sub

    ''' <summary>
    ''' Takes the oldest queued entry, not necessarily the one its starter added, and writes it
    ''' while still holding the mutex.
    ''' </summary>
    Private Sub logInfoAsyncHelper()
        Dim strucLogInfo As LogEintragStruktur

        mutexLogInfoAsync.WaitOne()

        strucLogInfo = CType(queueLogs.Dequeue(), LogEintragStruktur)
        logInfo(strucLogInfo)

        mutexLogInfoAsync.ReleaseMutex()
    End Sub

    ''' <summary>
    ''' Returns the text unchanged; logInfo passes every unfiltered message through it before
    ''' writing.
    ''' </summary>
    Private Function InfoErgaenzung(ByVal sInfo As String) As String
        InfoErgaenzung = sInfo
    End Function

    ''' <summary>
    ''' Called only from the UseDB setter with an open connection; a MySqlException here reaches
    ''' that setter, which switches database logging off again.
    ''' </summary>
    Private Function liefereNeuLogProzessID() As String
        Dim sSQL As String
        Dim command As MySqlCommand
        Dim sZeitpunkt As String
        Dim sProgramm As String
        Dim sUserWorkStation As String
        Dim oclsSystem As ClassLibrary_System.clsSystem

        sProgramm = ProgrammName

        oclsSystem = New ClassLibrary_System.clsSystem
        sUserWorkStation = oclsSystem.liefereUserAndWorkstation()
        oclsSystem = Nothing

        sZeitpunkt = Format(Now(), "yyyy-MM-dd HH:mm:ss")
        ' ProzessID is sent as NULL and read back with LAST_INSERT_ID on the same connection; the
        ' zero Endzeit stays until Dispose writes the real end time, and Rechner receives the user
        ' and workstation text.
        sSQL = "INSERT INTO prozesse (ProzessID, Rechner, Startzeit, Programm, Endzeit) VALUES (NULL, @Rechner, @Startzeit, @Programm, '0000-00-00 00:00:00')"
        command = New MySqlCommand(sSQL, conConnection)
        command.Parameters.AddWithValue("@Rechner", sUserWorkStation)
        command.Parameters.AddWithValue("@Startzeit", sZeitpunkt)
        command.Parameters.AddWithValue("@Programm", sProgramm)
        command.ExecuteNonQuery()

        sSQL = "SELECT Last_Insert_ID() AS id"
        command = New MySqlCommand(sSQL, conConnection)
        liefereNeuLogProzessID = CStr(command.ExecuteScalar())

    End Function

    ''' <summary>
    ''' Does nothing unless UseDB is on; query errors propagate to the caller.
    ''' </summary>
    Public Sub schreibeProzessKategorie(ByVal sInfo As String)
        If UseDB Then
            Dim strSQL As String
            Dim command As MySqlCommand

            strSQL = "UPDATE Prozesse SET Kategorie = @Kategorie WHERE ProzessID = @ProzessID"
            command = New MySqlCommand(strSQL, conConnection)
            command.Parameters.AddWithValue("@Kategorie", sInfo)
            command.Parameters.AddWithValue("@ProzessID", sLogProzessID)
            command.ExecuteNonQuery()

            command = Nothing
        End If

    End Sub

    Public Function liefereZeitpunktLetzterLogEintrag() As String
        Return liefereZeitpunktLetzterLogEintrag(ProzessID)
    End Function

    ''' <summary>
    ''' An empty id returns at once without a query; any exception from the query yields the empty
    ''' string.
    ''' </summary>
    Public Function liefereZeitpunktLetzterLogEintrag(ByVal sProzessID As String) As String
        Dim strRueckgabe As String
        Dim strSQL As String
        Dim command As MySqlCommand

        strRueckgabe = ""
        If sProzessID = "" Then
            liefereZeitpunktLetzterLogEintrag = ""
            Exit Function
        End If

        strSQL = "SELECT max(Zeitpunkt) AS Zeitpunkt FROM meldungen WHERE ProzessID = @ProzessID"
        command = New MySqlCommand(strSQL, conConnection)
        command.Parameters.AddWithValue("@ProzessID", sProzessID)
        Try
            strRueckgabe = CStr(command.ExecuteScalar())
        Catch ex As Exception
        End Try
        command = Nothing
        liefereZeitpunktLetzterLogEintrag = strRueckgabe

    End Function

    ''' <summary>
    ''' Same rules as schreibeProzessKategorie: it runs only with UseDB on, and errors reach the
    ''' caller.
    ''' </summary>
    Public Sub schreibeDokumentDaten(ByVal sDokar As String, ByVal sDokNr As String, ByVal sDokVr As String, ByVal sDoktl As String)
        If UseDB Then
            Dim strSQL As String
            Dim command As MySqlCommand

            strSQL = "UPDATE Prozesse SET Dokar=@Dokar, Doknr=@Doknr, Dokvr=@Dokvr, Doktl=@Doktl WHERE ProzessID = @ProzessID"
            command = New MySqlCommand(strSQL, conConnection)
            command.Parameters.AddWithValue("@Dokar", sDokar)
            command.Parameters.AddWithValue("@Doknr", sDokNr)
            command.Parameters.AddWithValue("@Dokvr", sDokVr)
            command.Parameters.AddWithValue("@Doktl", sDoktl)
            command.Parameters.AddWithValue("@ProzessID", sLogProzessID)
            command.ExecuteNonQuery()

            command = Nothing
        End If

    End Sub

End Class

''' <summary>
''' Raised by clsDebug for misuse, such as changing connection settings while UseDB is on or setting
''' ProzessID twice.
''' </summary>
Public Class exClsDebugFehler
    Inherits Exception

    Private Const c_sMessage As String = "undefinierter Fehler"

    ''' <summary>
    ''' Without a message the fixed default text is used, here and in the overload that takes only
    ''' an inner exception.
    ''' </summary>
    Public Sub New()
        MyBase.New(c_sMessage)
    End Sub

    Public Sub New(ByVal sMessage As String)
        MyBase.New(sMessage)
    End Sub

    Public Sub New(ByVal inner As Exception)
        MyBase.New(c_sMessage, inner)
    End Sub

    Public Sub New(ByVal sMessage As String, ByVal inner As Exception)
        MyBase.New(sMessage, inner)
    End Sub

End Class
