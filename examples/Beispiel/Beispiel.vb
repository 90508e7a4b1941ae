Imports ClassLibrary_Debug
Imports ClassLibrary_Debug.clsDebug
Imports ClassLibrary_System

' Uses ClassLibrary_System and ClassLibrary_Debug as a caller would.
' Start: mono Beispiel.exe "Text mit %Datum% und %Workstation%" Druckername
Module Beispiel

    ''' <summary>
    ''' Both arguments are optional and each is used only when given, so a run without arguments
    ''' prints just the user and workstation line before the logging part.
    ''' </summary>
    Sub Main(ByVal sArgumente() As String)
        Dim oSystem As New clsSystem
        Dim oDebug As New clsDebug

        Console.WriteLine("User@Workstation: " & oSystem.liefereUserAndWorkstation())
        If sArgumente.Length > 0 Then Console.WriteLine("Text: " & oSystem.replaceSystemVars(sArgumente(0)))
        If sArgumente.Length > 1 Then Console.WriteLine("Drucker """ & sArgumente(1) & """ vorhanden: " & oSystem.existsDrucker(sArgumente(1)))

        With oDebug
            ' The file name is appended to liefereTempPath without a separator of its own, so this
            ' path only lands inside the temp folder if the returned path ends with one.
            .LogFilePfad = oSystem.liefereTempPath() & "Beispiel.log"
            .UseLogFile = True
            .LogLevel = mrLogLevel.mrLogLevelInfo
            .logInfo("Beispiel gestartet", mrLogArt.mrLogArtInfo)
            ' The next two entries are made at level 1; DecLogEbene closes that level, so the
            ' counts printed under "davon in Ebene 1" come to one Info and one Warnung.
            .IncLogEbene()
            .logInfo("eine Warnung eine Ebene tiefer", mrLogArt.mrLogArtWarnung)
            .logInfo("eine Info eine Ebene tiefer", mrLogArt.mrLogArtInfo)
            .DecLogEbene()
            .logInfo("Beispiel beendet", mrLogArt.mrLogArtInfo)

            Console.WriteLine("Log-Datei: " & .LogFilePfad)
            Console.WriteLine("Einträge: Info " & .liefereAnzahlLogEintraege(mrLogArt.mrLogArtInfo) &
                              ", Warnung " & .liefereAnzahlLogEintraege(mrLogArt.mrLogArtWarnung))
            Console.WriteLine("davon in Ebene 1: Info " & .liefereAnzahlLogEintraegeLetzteEbene(mrLogArt.mrLogArtInfo) &
                              ", Warnung " & .liefereAnzahlLogEintraegeLetzteEbene(mrLogArt.mrLogArtWarnung))
            .Dispose()
        End With
    End Sub

End Module
