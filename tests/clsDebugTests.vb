Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports ClassLibrary_Debug
Imports ClassLibrary_Debug.clsDebug
Imports MySql.Data.MySqlClient
Imports Xunit

' The database tests use the MariaDB server that tests/run.sh starts; its settings come from the
' environment variables DEBUG_DB_*.
Public Class clsDebugTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance of the class for each test, so every test writes to its own log
    ''' file, named by a fresh Guid; Dispose removes that file after the test.
    ''' </summary>
    Private sLogDatei As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".log")

    Public Sub Dispose() Implements IDisposable.Dispose
        ' File.Delete raises no error when the file is absent, so tests that never wrote a line
        ' still end cleanly.
        File.Delete(sLogDatei)
    End Sub

    ''' <summary>
    ''' File logging at Info level into this test's own file; database tests start from here too.
    ''' </summary>
    Private Function neuesDebug() As clsDebug
        Dim oDebug As New clsDebug
        oDebug.UseLogFile = True
        oDebug.LogFilePfad = sLogDatei
        oDebug.LogLevel = mrLogLevel.mrLogLevelInfo
        Return oDebug
    End Function

    Private Function neuesDebugMitDB() As clsDebug
        Dim oDebug As clsDebug = neuesDebug()
        ' The port is passed separately so that the last test can use the same settings with a
        ' port on which nothing listens.
        setzeDBEinstellungen(oDebug, Environment.GetEnvironmentVariable("DEBUG_DB_PORT"))
        oDebug.UseDB = True
        ' UseDB stays False when no connection can be made, so a missing database server makes
        ' each database test fail here and not at a later, less telling assertion.
        Assert.True(oDebug.UseDB)
        Return oDebug
    End Function

    Private Sub setzeDBEinstellungen(ByVal oDebug As clsDebug, ByVal sPort As String)
        oDebug.DBServer = Environment.GetEnvironmentVariable("DEBUG_DB_SERVER")
        oDebug.DBPort = sPort
        oDebug.DBUser = Environment.GetEnvironmentVariable("DEBUG_DB_USER")
        oDebug.DBPassWort = Environment.GetEnvironmentVariable("DEBUG_DB_PASSWORT")
        oDebug.DBName = Environment.GetEnvironmentVariable("DEBUG_DB_NAME")
    End Sub

    ' Reads the rows of a query on the process sProzessID, each row as its columns joined by "|".
    Private Function leseZeilen(ByVal sSQL As String, ByVal sProzessID As String) As List(Of String)
        Dim lZeilen As New List(Of String)
        ' A connection of its own, built from the same DEBUG_DB_* variables, reads back what
        ' clsDebug wrote.
        Using conVerbindung As New MySqlConnection("server=" & Environment.GetEnvironmentVariable("DEBUG_DB_SERVER") &
                                                   "; port=" & Environment.GetEnvironmentVariable("DEBUG_DB_PORT") &
                                                   "; user id=" & Environment.GetEnvironmentVariable("DEBUG_DB_USER") &
                                                   "; password=" & Environment.GetEnvironmentVariable("DEBUG_DB_PASSWORT") &
                                                   "; database=" & Environment.GetEnvironmentVariable("DEBUG_DB_NAME"))
            conVerbindung.Open()
            Dim command As New MySqlCommand(sSQL, conVerbindung)
            ' Every query passed in filters on @ProzessID, so rows of other processes and other
            ' test runs stay out.
            command.Parameters.AddWithValue("@ProzessID", sProzessID)
            Using oLeser As MySqlDataReader = command.ExecuteReader()
                While oLeser.Read()
                    Dim sSpalten(oLeser.FieldCount - 1) As String
                    For i As Integer = 0 To oLeser.FieldCount - 1
                        sSpalten(i) = oLeser.GetValue(i).ToString()
                    Next
                    ' The row with LogEbene 1, Meldungsart "Fehler:" and text "kurz" becomes
                    ' "1|Fehler:|kurz", the form the assertions compare against.
                    lZeilen.Add(String.Join("|", sSpalten))
                End While
            End Using
        End Using
        Return lZeilen
    End Function

    ' Waits up to 10 s until the background entries of the process stand in the database.
    Private Sub warteAufMeldungen(ByVal sProzessID As String, ByVal iAnzahl As Integer)
        Dim oUhr As Stopwatch = Stopwatch.StartNew()
        ' Polls every 20 ms; on timeout the loop just ends and the assertions that follow fail.
        Do While leseZeilen("SELECT * FROM meldungen WHERE ProzessID = @ProzessID", sProzessID).Count < iAnzahl And oUhr.ElapsedMilliseconds < 10000
            Threading.Thread.Sleep(20)
        Loop
    End Sub

    ''' <summary>
    ''' At LogLevel Warnungen the Info entry is left out of the file but is still counted and still
    ''' kept as the first Info entry.
    ''' </summary>
    <Fact>
    Public Sub logInfo_schreibtZeileMitEbeneUndArt_ueberLogLevelNurGezaehlt()
        Dim oDebug As clsDebug = neuesDebug()
        oDebug.LogLevel = mrLogLevel.mrLogLevelWarnungen

        oDebug.logInfo("erste Warnung", mrLogArt.mrLogArtWarnung)
        oDebug.logInfo("nicht geschrieben", mrLogArt.mrLogArtInfo)
        oDebug.logInfo("zweite Warnung", mrLogArt.mrLogArtWarnung)

        Dim sZeilen() As String = File.ReadAllLines(sLogDatei)
        Assert.Equal(2, sZeilen.Length)
        ' The line is a timestamp of the form yyyy_MM_dd_HH_mm_ss, the level as two digits, the
        ' kind with a colon, then the text.
        Assert.Matches("^\d{4}_\d\d_\d\d_\d\d_\d\d_\d\d 00 Warnung: erste Warnung$", sZeilen(0))
        Assert.EndsWith(" 00 Warnung: zweite Warnung", sZeilen(1))
        ' liefereAnzahlLogEintraege is compared with Long values,
        ' liefereAnzahlLogEintraegeLetzteEbene with Integer values.
        Assert.Equal(2L, oDebug.liefereAnzahlLogEintraege(mrLogArt.mrLogArtWarnung))
        Assert.Equal(1L, oDebug.liefereAnzahlLogEintraege(mrLogArt.mrLogArtInfo))
        Assert.Equal("erste Warnung", oDebug.liefereErstenEintrag(mrLogArt.mrLogArtWarnung))
        Assert.Equal("nicht geschrieben", oDebug.liefereErstenEintrag(mrLogArt.mrLogArtInfo))
    End Sub

    <Fact>
    Public Sub LogFileEinruecken_ruecktNachEbeneEin()
        Dim oDebug As clsDebug = neuesDebug()
        oDebug.IncLogEbene()
        oDebug.IncLogEbene()

        oDebug.logInfo("flach", mrLogArt.mrLogArtInfo)
        ' The setting applies from the next entry on: at level 2 the line gets four more spaces
        ' before "02", while the entry written before it stays flat.
        oDebug.LogFileEinruecken = True
        oDebug.logInfo("eingerueckt", mrLogArt.mrLogArtInfo)

        Dim sZeilen() As String = File.ReadAllLines(sLogDatei)
        Assert.Matches("^\S+ 02 Info: flach$", sZeilen(0))
        Assert.Matches("^\S+     02 Info: eingerueckt$", sZeilen(1))
    End Sub

    ''' <summary>
    ''' The level-0 entry "oben" is not counted; after DecLogEbene the counts are those of level 1,
    ''' which got 2 Info entries and 1 Fehler entry.
    ''' </summary>
    <Fact>
    Public Sub liefereAnzahlLogEintraegeLetzteEbene_zaehltDieVerlasseneEbene()
        Dim oDebug As clsDebug = neuesDebug()
        oDebug.logInfo("oben", mrLogArt.mrLogArtInfo)
        oDebug.IncLogEbene()
        oDebug.logInfo("unten 1", mrLogArt.mrLogArtInfo)
        oDebug.logInfo("unten 2", mrLogArt.mrLogArtInfo)
        oDebug.logInfo("unten Fehler", mrLogArt.mrLogArtFehler)
        oDebug.DecLogEbene()

        Assert.Equal(2, oDebug.liefereAnzahlLogEintraegeLetzteEbene(mrLogArt.mrLogArtInfo))
        Assert.Equal(1, oDebug.liefereAnzahlLogEintraegeLetzteEbene(mrLogArt.mrLogArtFehler))

        ' Going down again starts the level's counts anew.
        oDebug.IncLogEbene()
        oDebug.DecLogEbene()
        Assert.Equal(0, oDebug.liefereAnzahlLogEintraegeLetzteEbene(mrLogArt.mrLogArtInfo))
    End Sub

    ''' <summary>
    ''' The level is taken when logInfoAsync is called: the entry is made at level 1 even though
    ''' DecLogEbene runs straight after it, both in the file and in the LogEbene column.
    ''' </summary>
    <Fact>
    Public Sub logInfoAsync_nutztDieEbeneDesAufrufs()
        Dim oDebug As clsDebug = neuesDebugMitDB()
        oDebug.IncLogEbene()

        oDebug.logInfoAsync("im Hintergrund", mrLogArt.mrLogArtInfo)
        oDebug.DecLogEbene()

        ' The entry is written in the background, so the test waits for its database row before
        ' checking the count and the file.
        warteAufMeldungen(oDebug.ProzessID, 1)
        Assert.Equal(1, oDebug.liefereAnzahlLogEintraegeLetzteEbene(mrLogArt.mrLogArtInfo))
        Assert.EndsWith(" 01 Info: im Hintergrund", File.ReadAllLines(sLogDatei)(0))
        Assert.Equal({"1"}, leseZeilen("SELECT LogEbene FROM meldungen WHERE ProzessID = @ProzessID", oDebug.ProzessID))
        oDebug.Dispose()
    End Sub

    ''' <summary>
    ''' Each round makes one background and one direct warning, 20 rounds give 40 in the count, in
    ''' the file and in the database, while a further clsDebug object is made each round.
    ''' </summary>
    <Fact>
    Public Sub logInfoAsync_nebenLogInfoUndNeuemDebug_gehtNichtsVerloren()
        Dim oDebug As clsDebug = neuesDebugMitDB()

        ' The background entries run while the caller logs and while other clsDebug objects are made.
        For i As Integer = 1 To 20
            oDebug.logInfoAsync("Hintergrund " & i, mrLogArt.mrLogArtWarnung)
            oDebug.logInfo("Vordergrund " & i, mrLogArt.mrLogArtWarnung)
            Dim oWeiteres As New clsDebug
        Next

        warteAufMeldungen(oDebug.ProzessID, 40)
        Assert.Equal(40L, oDebug.liefereAnzahlLogEintraege(mrLogArt.mrLogArtWarnung))
        Assert.Equal(40, File.ReadAllLines(sLogDatei).Length)
        Assert.Equal(40, leseZeilen("SELECT * FROM meldungen WHERE ProzessID = @ProzessID", oDebug.ProzessID).Count)
        oDebug.Dispose()
    End Sub

    ''' <summary>
    ''' UseDB creates the process row with user@machine and the program name; Dispose before reading
    ''' lets all writes finish.
    ''' </summary>
    <Fact>
    Public Sub UseDB_legtProzessAn_logInfoSchreibtMeldungen()
        Dim oDebug As clsDebug = neuesDebugMitDB()
        Dim sProzessID As String = oDebug.ProzessID

        oDebug.IncLogEbene()
        oDebug.logInfo("kurz", mrLogArt.mrLogArtFehler)
        ' 300 characters are cut to 255, and a warning at the same level is stored just before the
        ' shortened text.
        oDebug.logInfo(New String("x"c, 300), mrLogArt.mrLogArtInfo)
        oDebug.Dispose()

        Assert.Equal({Environment.UserName & "@" & Environment.MachineName & "|" & oDebug.ProgrammName},
                     leseZeilen("SELECT Rechner, Programm FROM prozesse WHERE ProzessID = @ProzessID", sProzessID))
        Assert.Equal({"1|Fehler:|kurz",
                      "1|Warnung:|Achtung: Meldungstext laenger als 255 Zeichen, bitte reduzieren.",
                      "1|Info:|" & New String("x"c, 255)},
                     leseZeilen("SELECT LogEbene, Meldungsart, Meldungstext FROM meldungen WHERE ProzessID = @ProzessID", sProzessID))
    End Sub

    ''' <summary>
    ''' Both calls fill columns of the process's own row in prozesse, and no entry goes to
    ''' meldungen.
    ''' </summary>
    <Fact>
    Public Sub schreibeProzessKategorieUndDokumentDaten_fuellenDenProzess()
        Dim oDebug As clsDebug = neuesDebugMitDB()

        oDebug.schreibeProzessKategorie("PDF-Druck")
        oDebug.schreibeDokumentDaten("DRW", "4711", "02", "001")

        Assert.Equal({"PDF-Druck|DRW|4711|02|001"},
                     leseZeilen("SELECT Kategorie, Dokar, Doknr, Dokvr, Doktl FROM prozesse WHERE ProzessID = @ProzessID", oDebug.ProzessID))
        oDebug.Dispose()
    End Sub

    <Fact>
    Public Sub liefereZeitpunktLetzterLogEintrag_liefertZeitDerLetztenMeldung()
        Dim oDebug As clsDebug = neuesDebugMitDB()
        ' Before any entry the result is an empty string.
        Assert.Equal("", oDebug.liefereZeitpunktLetzterLogEintrag())

        ' The second of slack on each side covers the time taken by the call and the precision of
        ' the stored time.
        Dim dVorher As DateTime = DateTime.Now.AddSeconds(-1)
        oDebug.logInfo("Meldung", mrLogArt.mrLogArtInfo)
        Dim dZeitpunkt As DateTime = CDate(oDebug.liefereZeitpunktLetzterLogEintrag())

        Assert.InRange(dZeitpunkt, dVorher, DateTime.Now.AddSeconds(1))
        oDebug.Dispose()
    End Sub

    ''' <summary>
    ''' A second clsDebug given the same ProzessID before UseDB logs into the same process, but its
    ''' Dispose leaves Endzeit at the zero date; only the object that created the process sets it.
    ''' </summary>
    <Fact>
    Public Sub Dispose_setztEndzeitNurFuerDenEigenenProzess()
        Dim oEigen As clsDebug = neuesDebugMitDB()
        ' The CAST returns Endzeit as text, so the zero date comes back as the string compared
        ' below.
        Dim sSQL As String = "SELECT CAST(Endzeit AS CHAR) FROM prozesse WHERE ProzessID = @ProzessID"

        Dim oExtern As clsDebug = neuesDebug()
        setzeDBEinstellungen(oExtern, Environment.GetEnvironmentVariable("DEBUG_DB_PORT"))
        oExtern.ProzessID = oEigen.ProzessID
        oExtern.UseDB = True
        oExtern.logInfo("extern", mrLogArt.mrLogArtInfo)
        oExtern.Dispose()
        Assert.Equal({"0000-00-00 00:00:00"}, leseZeilen(sSQL, oEigen.ProzessID))
        Assert.Equal(1, leseZeilen("SELECT * FROM meldungen WHERE ProzessID = @ProzessID", oEigen.ProzessID).Count)

        oEigen.Dispose()
        ' Only the date part is compared, because the seconds of Endzeit can differ from Now.
        Assert.Equal(Format(Now, "yyyy-MM-dd"), leseZeilen(sSQL, oEigen.ProzessID)(0).Substring(0, 10))
    End Sub

    ''' <summary>
    ''' Once the connection stands, changing any database setting or the ProzessID raises
    ''' exClsDebugFehler.
    ''' </summary>
    <Fact>
    Public Sub Fehler_DBEinstellungenBeiVerbindungUndProzessIDZweimal()
        Dim oDebug As clsDebug = neuesDebugMitDB()

        Assert.Throws(Of exClsDebugFehler)(Sub() oDebug.DBServer = "x")
        Assert.Throws(Of exClsDebugFehler)(Sub() oDebug.DBPort = "1")
        Assert.Throws(Of exClsDebugFehler)(Sub() oDebug.DBUser = "x")
        Assert.Throws(Of exClsDebugFehler)(Sub() oDebug.DBPassWort = "x")
        Assert.Throws(Of exClsDebugFehler)(Sub() oDebug.DBName = "x")
        Assert.Throws(Of exClsDebugFehler)(Sub() oDebug.ProzessID = "1")
        oDebug.Dispose()
    End Sub

    <Fact>
    Public Sub Fehler_ServerAntwortetNicht_UseDBBleibtAusUndLogDateiMeldetEs()
        ' A port on which nothing listens.
        Dim oListener As New TcpListener(IPAddress.Loopback, 0)
        ' Port 0 lets the system pick a free port; stopping the listener straight away leaves the
        ' port closed.
        oListener.Start()
        Dim iPort As Integer = CType(oListener.LocalEndpoint, IPEndPoint).Port
        oListener.Stop()

        Dim oDebug As clsDebug = neuesDebug()
        setzeDBEinstellungen(oDebug, iPort.ToString())
        oDebug.UseDB = True

        ' The failed connection leaves UseDB False and writes a critical error at level 00 as the
        ' first line of the log file.
        Assert.False(oDebug.UseDB)
        Assert.EndsWith(" 00 krit. Fehler: Verbindung zur Fehler-Datenbank kann nicht hergestellt werden", File.ReadAllLines(sLogDatei)(0))
    End Sub

End Class
