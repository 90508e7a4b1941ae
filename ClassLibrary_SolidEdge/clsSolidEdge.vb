' Drives a running Solid Edge instance through COM. It finds or starts the application, switches
' it to unattended mode, and prints the active draft either to a PDF printer or to a TIFF printer
' with a fixed output file. Each print path follows the same order: it finds the active draft
' through liefereDFT, which gets the application through liefereSE; it cycles the sheets of the
' first two sections and starts the full-screen command; then it checks that the printer exists.
' The PDF path rewrites the PDFCreator settings in the registry before printing and restores them
' afterwards through the shared objReg field, so those two helpers must always run as a pair.
' Every error is raised as exClsSolidEdgeFehler.
Imports System.Threading
Imports System.IO
Imports ClassLibrary_Debug.clsDebug
Imports SolidEdgeFramework
Imports SolidEdgeConstants
Imports ClassLibrary_System.clsSystem
Imports SolidEdgeDraft
Imports SolidEdgeFrameworkSupport
Imports System.runtime.interopservices


Partial Public Class clsSolidEdge

#Region " Constructor"
    ''' <summary>
    ''' COM type resolved once per instance from the Solid Edge ProgID. Type.GetTypeFromProgID
    ''' returns Nothing when the ProgID is not registered; starteSE then fails inside its Try and
    ''' reports that Solid Edge could not be started.
    ''' </summary>
    Private seType As Type
    Private Debug As ClassLibrary_Debug.clsDebug
    Public Sub New()
        'alle Klassen testen  
        Try
            ' Runs before any Solid Edge object is touched, so a missing interop reference comes
            ' out as exClsSolidEdgeFehler with the original exception kept as the inner exception.
            prüfeCodeAbhängigkeiten()
        Catch ex As Exception
            Throw New exClsSolidEdgeFehler("ActiveX-Prüfung fehlgeschlagen, es fehlen Verweise auf ActiveX-Komponenten im aufrufenden Assembly" & vbNewLine & " " & ex.Message, ex)
        End Try


        'seType initialisieren
        seType = Type.GetTypeFromProgID("SolidEdge.Application")

        'Debugger instantiieren
        Debug = New ClassLibrary_Debug.clsDebug
        ' This reads UseLogFile and DebugLevel before setPropertyDefaults_clsSolidEdge runs, so it
        ' gets the field defaults False and 0. Those are the same values the defaults method
        ' assigns. Setting these properties later passes them on to Debug.
        With Debug
            .UseDB = False
            .UseLogFile = Me.UseLogFile
            .LogFilePfad = New ClassLibrary_System.clsSystem().liefereTempPath & "ClassLibraray_SoliEdge.log"
            .LogLevel = Me.DebugLevel
            .UseDB = False
        End With
        'Propertydefaults setzen
        setPropertyDefaults_clsSolidEdge()
        setPropertyDefaults_clsSolidEdge_Draft()
    End Sub
    ''' <summary>
    ''' The three locals hold Nothing and are never used. They only reference types from the Solid
    ''' Edge interop libraries, so those assemblies must be resolvable for this method to run.
    ''' </summary>
    Private Sub prüfeCodeAbhängigkeiten()
        'überprüfe ob alle für diesen Code notwendigen Assemblies ordnungsgemäß verlinkt sind
        Try
            Dim seBlatt As SolidEdgeFrameworkSupport.TextBox = Nothing
            Dim seApp As SolidEdgeFramework.Application = Nothing
            Dim seDFT As SolidEdgeDraft.DraftDocument = Nothing
        Catch ex As Exception
            Throw New exClsSolidEdgeFehler("folgende ActiveX-Komponenten sind notwendig: " & vbNewLine & _
                                            """SolidEdgeFramework""" & vbNewLine & _
                                            """SolidEdgeFrameworkSupport""" & vbNewLine & _
                                            """SolidEdgeConstants""" & vbNewLine & _
                                            """SolidEdgeDraft""")
        End Try
    End Sub
#End Region

#Region " clsSolidEdge Properties"
    Private iDebugLevel As Integer
    Public Property DebugLevel() As Integer
        'Enthält den Detailierungsgrad der Debugausgaben
        Get
            Return iDebugLevel
        End Get
        Set(ByVal Value As Integer)
            iDebugLevel = Value
            ' Passed on at once so the logger's level always matches the property. This requires
            ' Debug to exist, which is why the constructor creates it before it sets the defaults.
            Debug.LogLevel = Value
        End Set
    End Property

    Private bUseLogFile As Boolean
    Public Property UseLogFile() As Boolean
        'Enthält den Grundwert der Debugausgaben
        Get
            Return bUseLogFile
        End Get
        Set(ByVal Value As Boolean)
            bUseLogFile = Value
            Debug.UseLogFile = Value
        End Set
    End Property

    ''' <summary>
    ''' Goes through the property setters rather than the fields, so the values also reach Debug.
    ''' Called before Debug exists, the setters would throw a NullReferenceException.
    ''' </summary>
    Private Sub setPropertyDefaults_clsSolidEdge()
        Me.DebugLevel = 0
        Me.UseLogFile = False
    End Sub
#End Region


#Region " Solid Edge allgemein "
    ''' <summary>
    ''' Only attaches to an instance that is already running (liefereSE with False) and never starts
    ''' one. After this call Solid Edge shows no alerts, accepts no user input and stays visible in
    ''' full screen, which suits automated printing.
    ''' </summary>
    Public Sub setzteMakroEinstellungen()
        Dim se As SolidEdgeFramework.Application 'seApp

        Try
            se = liefereSE(False)
        Catch ex As Exception
            Throw New exClsSolidEdgeFehler("SolidEdge muss gestartet sein")
        End Try

        With se
            .DisplayAlerts = False
            .DisplayFullScreen = True
            .Interactive = False
            .Visible = True
        End With

    End Sub
    ''' <summary>
    ''' GetActiveObject returns the running instance and throws when none exists. Only in that case,
    ''' and only when bStarteSE is True, is a new instance created. Every failure is raised as
    ''' exClsSolidEdgeFehler.
    ''' </summary>
    Public Function liefereSE(ByVal bStarteSE As Boolean) As SolidEdgeFramework.Application 'seApp
        Try
            liefereSE = Marshal.GetActiveObject("SolidEdge.Application")
        Catch
            If bStarteSE = True Then
                Try
                    liefereSE = starteSE()
                Catch ex As Exception
                    Throw New exClsSolidEdgeFehler("SolidEdge Applikation konnte nicht gefunden werden", ex)
                End Try
            Else
                Throw New exClsSolidEdgeFehler("SolidEdge Applikation konnte nicht gefunden werden")
            End If
        End Try
    End Function
    ''' <summary>
    ''' Creates a new Solid Edge process from seType. A Nothing seType or a failed COM activation
    ''' both end in the same message.
    ''' </summary>
    Private Function starteSE() As SolidEdgeFramework.Application
        Try
            starteSE = Activator.CreateInstance(seType)
        Catch ex As Exception
            Throw New exClsSolidEdgeFehler("SolidEdge konnte nicht gestartet werden")
        End Try
    End Function

    ''' <summary>
    ''' Attaches without starting. If no instance is running, or any later step including Quit
    ''' fails, the same "not started" message is raised.
    ''' </summary>
    Public Sub beendeSE()
        Try
            Dim seApp As SolidEdgeFramework.Application
            seApp = Me.liefereSE(False)
            With seApp
                ' Interactive and DisplayAlerts are switched back on before Quit, undoing
                ' setzteMakroEinstellungen.
                .Interactive = True
                .DisplayAlerts = True
                .Quit()
            End With
            ' Releases this class's reference to the COM object once the application has been told
            ' to quit.
            Marshal.ReleaseComObject(seApp)
        Catch ex As Exception
            Throw New exClsSolidEdgeFehler("SolidEdge war nicht gestartet")
        End Try

    End Sub
#End Region

    ''' <summary>
    ''' Registry backup for a single PDF print. It is set in erzeugePDF_PDFCreatorRegKeyErstellen
    ''' and cleared in erzeugePDF_PDFCreatorRegKeyZurücksetzen, so it is only non-Nothing between
    ''' those two calls.
    ''' </summary>
    Private objReg As ClassLibrary_Registry.clsRegistry

    ''' <summary>
    ''' Milliseconds, because the value goes straight to Thread.Sleep. With the default of 20, a
    ''' slow-mode attempt adds 4 × 20 = 80 ms.
    ''' </summary>
    Private iSlowModeTime_ausblendenHintergrundblätter As Integer
    Public Property SlowModeTime_ausblendenHintergrundblätter() As Integer
        'Enthält die Wartezeit zwischen den Hintergrunddeaktivierungsschritten
        Get
            Return iSlowModeTime_ausblendenHintergrundblätter
        End Get
        Set(ByVal Value As Integer)
            iSlowModeTime_ausblendenHintergrundblätter = Value
        End Set
    End Property

    Private sPDFCreatorRegKey As String
    Public Property PDFCreatorRegKey() As String
        'Enthält den RegistryKey von PDFCreator
        Get
            Return sPDFCreatorRegKey
        End Get
        Set(ByVal Value As String)
            sPDFCreatorRegKey = Value
        End Set
    End Property

    Private sPDFCreatorSettings As String
    Public Property PDFCreatorSettings() As String
        Get
            Return sPDFCreatorSettings
        End Get
        Set(ByVal Value As String)
            sPDFCreatorSettings = Value
        End Set
    End Property

    Private sDrucker_PDF_Name As String
    Public Property Drucker_PDF_Name() As String
        'Enthält den Name des PDF-Druckers
        Get
            Return sDrucker_PDF_Name
        End Get
        Set(ByVal Value As String)
            sDrucker_PDF_Name = Value
        End Set
    End Property

    Private iDrucker_PDF_maxZeit As Integer
    Public Property Drucker_PDF_maxZeit() As Integer
        'Enthält die maximale Zeit in Sekunden für eine PDF-Erstellung
        Get
            Return iDrucker_PDF_maxZeit
        End Get
        Set(ByVal Value As Integer)
            iDrucker_PDF_maxZeit = Value
        End Set
    End Property

    Private sDrucker_TIFF_SW_A4_Name As String
    Public Property Drucker_TIFF_SW_A4_Name() As String
        'Enthält den Name des TIFF-Druckers
        Get
            Return sDrucker_TIFF_SW_A4_Name
        End Get
        Set(ByVal Value As String)
            sDrucker_TIFF_SW_A4_Name = Value
        End Set
    End Property

    ''' <summary>
    ''' Fixed file the TIFF printer writes to. erzeugeTifA4 deletes it before printing and
    ''' afterwards moves it to the requested path.
    ''' </summary>
    Private sDrucker_TIFF_SW_A4_Output As String
    Public Property Drucker_TIFF_SW_A4_Output() As String
        'Enthält den Output-Filename des OnTime TIFF-Print
        Get
            Return sDrucker_TIFF_SW_A4_Output
        End Get
        Set(ByVal Value As String)
            sDrucker_TIFF_SW_A4_Output = Value
        End Set
    End Property

    Private iDrucker_TIFF_SW_A4_maxZeit As Integer
    Public Property Drucker_TIFF_SW_A4_maxZeit() As Integer
        'Enthält die maximale Zeit in Sekunden für die Erstellung einer Tiff-Datei
        Get
            Return iDrucker_TIFF_SW_A4_maxZeit
        End Get
        Set(ByVal Value As Integer)
            iDrucker_TIFF_SW_A4_maxZeit = Value
        End Set
    End Property

    ''' <summary>
    ''' Runs from the constructor after setPropertyDefaults_clsSolidEdge. Callers can override any
    ''' of these values afterwards and before printing.
    ''' </summary>
    Private Sub setPropertyDefaults_clsSolidEdge_Draft()
        '******************************
        'class properties
        '******************************
        Me.PDFCreatorRegKey = "HKEY_CURRENT_USER\Software\PDFCreator"
        Me.PDFCreatorSettings = "PDFCreatorSetting.xml"
        Me.Drucker_PDF_Name = "PDFCreator"
        Me.Drucker_PDF_maxZeit = 30
        Me.Drucker_TIFF_SW_A4_Name = "TIFF_SW_300_A4"
        Me.Drucker_TIFF_SW_A4_Output = "C:\TEMP\TIFF_SW_300_A4.TIF"
        Me.Drucker_TIFF_SW_A4_maxZeit = 10
        Me.SlowModeTime_ausblendenHintergrundblätter = 20
    End Sub

#Region " Solid Edge Draft Background "
    ''' <summary>
    ''' Tries the fast pass first. On any exception it repeats the whole sequence in slow mode,
    ''' which starts again from section 1. Only if the slow pass also fails is an error raised, and
    ''' that error suggests raising the wait time.
    ''' </summary>
    Public Sub ausblendenHintergrundblätter()
        Dim seDFT As SolidEdgeDraft.DraftDocument 'seDraft

        Try
            seDFT = liefereDFT()
        Catch ex As Exception
            Throw New exClsSolidEdgeFehler("kein aktives Draft gefunden")
        End Try

        Try
            ausblendenHintergrundblätter(seDFT, False)
        Catch ex1 As Exception
            Try
                ausblendenHintergrundblätter(seDFT, True)
            Catch ex2 As Exception
                Throw New exClsSolidEdgeFehler("Ausblenden der Hintergrundblätter nicht möglich. Es kann versucht werden SlowModeTime_ausblendenHintergrundblätter zu erhöhen")
            End Try
        End Try
    End Sub
    ''' <summary>
    ''' Activates sheet 1 of section 1, then sheet 1 of section 2, then sheet 1 of section 1 again,
    ''' and finally starts the full-screen command on the owning application. The draft must
    ''' therefore have at least two sections, each with at least one sheet. With bSlowMode, each of
    ''' the four steps waits SlowModeTime_ausblendenHintergrundblätter ms.
    ''' </summary>
    Public Sub ausblendenHintergrundblätter(ByRef seDFT As SolidEdgeDraft.DraftDocument, ByVal bSlowMode As Boolean)

        seDFT.Sections.Item(1).Sheets.Item(1).Activate()
        If bSlowMode = True Then System.Threading.Thread.Sleep(SlowModeTime_ausblendenHintergrundblätter)
        seDFT.Sections.Item(2).Sheets.Item(1).Activate()
        If bSlowMode = True Then System.Threading.Thread.Sleep(SlowModeTime_ausblendenHintergrundblätter)
        seDFT.Sections.Item(1).Sheets.Item(1).Activate()
        If bSlowMode = True Then System.Threading.Thread.Sleep(SlowModeTime_ausblendenHintergrundblätter)
        ' Parent of the draft document is the application, which runs the command.
        seDFT.Parent.StartCommand(SolidEdgeConstants.SolidEdgeCommandConstants.seCmdFullScreen) ' = SolidEdgeCommandConstants seCmdFullScreen
        If bSlowMode = True Then System.Threading.Thread.Sleep(SlowModeTime_ausblendenHintergrundblätter)
    End Sub

    ''' <summary>
    ''' Passed as the orientation argument of PrintOut. Every print method here uses sePortrait.
    ''' </summary>
    Public Enum enumSEPrinterObjectConstants As Integer
        sePortrait = 1
        seLandscape = 2
    End Enum

    ''' <summary>
    ''' Chooses which sheet collection liefereSheet indexes into. Members have no explicit values,
    ''' so they are 0 to 3 in the order shown.
    ''' </summary>
    Public Enum enumSESheetZuordnung As Integer
        seSheetZuordnung_global
        seSheetZuordnung_Zeichenblätter
        seSheetZuordnung_Hintergrund
        seSheetZuordnung_ModelSpace
    End Enum

    ''' <summary>
    ''' Order matters: the file check, the background step and the printer check all come before the
    ''' registry is changed. A failure in any of them leaves the PDFCreator settings untouched.
    ''' </summary>
    Public Sub erzeugePDF(ByVal sPDFPfad As String)
        ' An existing file would be taken for the print at once.
        If File.Exists(sPDFPfad) = True Then Throw New exClsSolidEdgeFehler("Datei """ & sPDFPfad & """ existiert bereits")

        ausblendenHintergrundblätter()

        Dim clsSystem As New ClassLibrary_System.clsSystem

        If clsSystem.existsDrucker(Me.Drucker_PDF_Name) = False Then Throw New exClsSolidEdgeFehler("Drucker """ & Me.Drucker_PDF_Name & """ auf diesem System nicht vorhanden")

        erzeugePDF_PDFCreatorRegKeyErstellen(sPDFPfad)

        Try
            ' seSheetCurrent prints only the sheet that is active now, which after
            ' ausblendenHintergrundblätter is sheet 1 of section 1.
            liefereDFT.PrintOut(Drucker_PDF_Name, 1, clsSolidEdge.enumSEPrinterObjectConstants.sePortrait, , 1, False, , SolidEdgeConstants.PrintRangeConstants.seSheetCurrent, , True, True)
        Catch ex As Exception
            erzeugePDF_PDFCreatorRegKeyZurücksetzen()
            Throw
        End Try

        ' Waits up to Drucker_PDF_maxZeit seconds (default 30) for the PDF to appear. The registry
        ' is restored on the failed print, the timeout path and the success path.
        If clsSystem.warteBisDateiExistiert(sPDFPfad, Drucker_PDF_maxZeit) = False Then
            erzeugePDF_PDFCreatorRegKeyZurücksetzen()
            Throw New exClsSolidEdgeFehler("PDF-Dokument """ & sPDFPfad & """ wurde vom Drucker nicht erstellt")
        End If

        erzeugePDF_PDFCreatorRegKeyZurücksetzen()
    End Sub
    ''' <summary>
    ''' Deletes an existing file only when bÜberschreiben is True, and does so before delegating.
    ''' The single-argument overload then finds no file and goes ahead.
    ''' </summary>
    Public Sub erzeugePDF(ByVal SPDFPfad As String, ByVal bÜberschreiben As Boolean)
        Dim ex0 As Exception

        If File.Exists(SPDFPfad) = True Then
            If bÜberschreiben = True Then
                Try
                    File.Delete(SPDFPfad)
                Catch ex0
                    Throw New exClsSolidEdgeFehler("Datei """ & SPDFPfad & """ kann nicht überschrieben werden")
                End Try
            Else
                Throw New exClsSolidEdgeFehler("Datei """ & SPDFPfad & """ existiert bereits")
            End If
        End If

        erzeugePDF(SPDFPfad)
    End Sub
    ''' <summary>
    ''' Same flow as the single-sheet overload, but it prints the sheets chosen by sSeiten, using
    ''' the seSelectedSheets range.
    ''' </summary>
    Public Sub erzeugePDF(ByVal sPDFPfad As String, ByVal sSeiten As String)
        If File.Exists(sPDFPfad) = True Then Throw New exClsSolidEdgeFehler("Datei """ & sPDFPfad & """ existiert bereits")

        ausblendenHintergrundblätter()

        Dim clsSystem As New ClassLibrary_System.clsSystem

        If clsSystem.existsDrucker(Me.Drucker_PDF_Name) = False Then Throw New exClsSolidEdgeFehler("Drucker """ & Me.Drucker_PDF_Name & """ auf diesem System nicht vorhanden")

        erzeugePDF_PDFCreatorRegKeyErstellen(sPDFPfad)

        Try
            liefereDFT.PrintOut(Drucker_PDF_Name, 1, clsSolidEdge.enumSEPrinterObjectConstants.sePortrait, , 1, False, , SolidEdgeConstants.PrintRangeConstants.seSelectedSheets, sSeiten, True, True)
        Catch ex As Exception
            erzeugePDF_PDFCreatorRegKeyZurücksetzen()
            Throw
        End Try

        If clsSystem.warteBisDateiExistiert(sPDFPfad, Drucker_PDF_maxZeit) = False Then
            erzeugePDF_PDFCreatorRegKeyZurücksetzen()
            Throw New exClsSolidEdgeFehler("PDF-Dokument """ & sPDFPfad & """ wurde vom Drucker nicht erstellt")
        End If

        erzeugePDF_PDFCreatorRegKeyZurücksetzen()
    End Sub
    ''' <summary>
    ''' Overwrite variant of the page-range overload. The delete happens before any printer or Solid
    ''' Edge check, so a later failure leaves no file at the path.
    ''' </summary>
    Public Sub erzeugePDF(ByVal SPDFPfad As String, ByVal sSeiten As String, ByVal bÜberschreiben As Boolean)
        Dim ex0 As Exception

        If File.Exists(SPDFPfad) = True Then
            If bÜberschreiben = True Then
                Try
                    File.Delete(SPDFPfad)
                Catch ex0
                    Throw New exClsSolidEdgeFehler("Datei """ & SPDFPfad & """ kann nicht überschrieben werden")
                End Try
            Else
                Throw New exClsSolidEdgeFehler("Datei """ & SPDFPfad & """ existiert bereits")
            End If
        End If

        erzeugePDF(SPDFPfad, sSeiten)
    End Sub
    ''' <summary>
    ''' Switches PDFCreator to auto-save, so that it saves the next print without asking as
    ''' sPDFPfad. objReg keeps the values as they were before.
    ''' </summary>
    Private Sub erzeugePDF_PDFCreatorRegKeyErstellen(ByVal sPDFPfad As String)
        ' Creates a new backup object for each print; the restore in
        ' erzeugePDF_PDFCreatorRegKeyZurücksetzen depends on this instance.
        objReg = New ClassLibrary_Registry.clsRegistry(Me.PDFCreatorRegKey)
        With objReg
            .setzeWert("Program", "UseAutosave", "1")
            .setzeWert("Program", "UseAutosaveDirectory", "1")
            ' For "C:\Out\plan.pdf", the directory written is "C:\Out" and the file name "plan".
            ' erzeugePDF still waits for the full path "C:\Out\plan.pdf".
            .setzeWert("Program", "AutosaveDirectory", Path.GetDirectoryName(sPDFPfad))
            .setzeWert("Program", "AutosaveFilename", Path.GetFileNameWithoutExtension(sPDFPfad))
            ' 0 = PDF
            .setzeWert("Program", "AutosaveFormat", "0")
        End With
    End Sub
    ''' <summary>
    ''' Must only be called after erzeugePDF_PDFCreatorRegKeyErstellen, because objReg is Nothing
    ''' otherwise. Clearing it marks the pair as finished.
    ''' </summary>
    Private Sub erzeugePDF_PDFCreatorRegKeyZurücksetzen()
        objReg.restore()
        objReg = Nothing
    End Sub

    ''' <summary>
    ''' A file left at the fixed path by an earlier call would be taken for the next print.
    ''' </summary>
    Private Sub erzeugeTifA4_AusgabeLöschen()
        Try
            If File.Exists(Drucker_TIFF_SW_A4_Output) = True Then File.Delete(Drucker_TIFF_SW_A4_Output)
        Catch delete As Exception
            Throw New exClsSolidEdgeFehler("Datei """ & Drucker_TIFF_SW_A4_Output & """ kann nicht gelöscht werden", delete)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the PDF path, this does not check sTiffPfad before printing. File.Move throws if the
    ''' target exists, so an existing file is only found after the print and the TIFF stays at the
    ''' fixed output path.
    ''' </summary>
    Public Sub erzeugeTifA4(ByVal sTiffPfad As String)
        ausblendenHintergrundblätter()

        Dim clsSystem As New ClassLibrary_System.clsSystem 'ClsSystem

        If clsSystem.existsDrucker(Me.Drucker_TIFF_SW_A4_Name) = False Then Throw New exClsSolidEdgeFehler("Drucker """ & Me.Drucker_TIFF_SW_A4_Name & """ auf diesem System nicht vorhanden")

        ' Clears the fixed output path before printing, so the wait below can only succeed on a
        ' file from this print.
        erzeugeTifA4_AusgabeLöschen()

        liefereDFT.PrintOut(Drucker_TIFF_SW_A4_Name, 1, clsSolidEdge.enumSEPrinterObjectConstants.sePortrait, , 1, False, , SolidEdgeConstants.PrintRangeConstants.seSheetCurrent, , True, True)

        ' Waits up to Drucker_TIFF_SW_A4_maxZeit (default 10) for the printer to write the fixed
        ' output file.
        If clsSystem.warteBisDateiExistiert(Drucker_TIFF_SW_A4_Output, Drucker_TIFF_SW_A4_maxZeit) = False Then
            Throw New exClsSolidEdgeFehler("Tiffdokument """ & Drucker_TIFF_SW_A4_Output & """ wurde vom Drucker nicht erstellt")
        End If

        Try
            ' Move rather than copy, so the fixed output path is empty again for the next call.
            System.IO.File.Move(Drucker_TIFF_SW_A4_Output, sTiffPfad)
        Catch rename As Exception
            Throw New exClsSolidEdgeFehler("Tiff konnte nicht in """ & sTiffPfad & """ umbenannt werden", rename)
        End Try
    End Sub
    ''' <summary>
    ''' Removes an existing target first when bÜberschreiben is True, so the Move in the
    ''' single-argument overload cannot collide.
    ''' </summary>
    Public Sub erzeugeTifA4(ByVal sTiffPfad As String, ByVal bÜberschreiben As Boolean)
        If File.Exists(sTiffPfad) = True Then
            If bÜberschreiben = True Then
                Try
                    File.Delete(sTiffPfad)
                Catch delete As Exception
                    Throw New exClsSolidEdgeFehler("Datei """ & sTiffPfad & """ kann nicht überschrieben werden")
                End Try
            Else
                Throw New exClsSolidEdgeFehler("Datei """ & sTiffPfad & """ existiert bereits")
            End If
        End If

        erzeugeTifA4(sTiffPfad)
    End Sub
    ''' <summary>
    ''' Page-range form of the TIFF print: seSelectedSheets with sSeiten, and otherwise the same
    ''' delete, print, wait and move steps.
    ''' </summary>
    Public Sub erzeugeTifA4(ByVal sTiffPfad As String, ByVal sSeiten As String)
        ausblendenHintergrundblätter()

        Dim clsSystem As New ClassLibrary_System.clsSystem 'ClsSystem

        If clsSystem.existsDrucker(Me.Drucker_TIFF_SW_A4_Name) = False Then Throw New exClsSolidEdgeFehler("Drucker """ & Me.Drucker_TIFF_SW_A4_Name & """ auf diesem System nicht vorhanden")

        erzeugeTifA4_AusgabeLöschen()

        liefereDFT.PrintOut(Drucker_TIFF_SW_A4_Name, 1, clsSolidEdge.enumSEPrinterObjectConstants.sePortrait, , 1, False, , SolidEdgeConstants.PrintRangeConstants.seSelectedSheets, sSeiten, True, True)
        If clsSystem.warteBisDateiExistiert(Drucker_TIFF_SW_A4_Output, Drucker_TIFF_SW_A4_maxZeit) = False Then
            Throw New exClsSolidEdgeFehler("Tiffdokument """ & Drucker_TIFF_SW_A4_Output & """ wurde vom Drucker nicht erstellt")
        End If

        Try
            System.IO.File.Move(Drucker_TIFF_SW_A4_Output, sTiffPfad)
        Catch rename As Exception
            Throw New exClsSolidEdgeFehler("Tiff konnte nicht in """ & sTiffPfad & """ umbenannt werden", rename)
        End Try
    End Sub
    ''' <summary>
    ''' Overwrite variant of the page-range TIFF print. It deletes the target before delegating.
    ''' </summary>
    Public Sub erzeugeTifA4(ByVal sTiffPfad As String, ByVal sSeiten As String, ByVal bÜberschreiben As Boolean)
        If File.Exists(sTiffPfad) = True Then
            If bÜberschreiben = True Then
                Try
                    File.Delete(sTiffPfad)
                Catch delete As Exception
                    Throw New exClsSolidEdgeFehler("Datei """ & sTiffPfad & """ kann nicht überschrieben werden")
                End Try
            Else
                Throw New exClsSolidEdgeFehler("Datei """ & sTiffPfad & """ existiert bereits")
            End If
        End If

        erzeugeTifA4(sTiffPfad, sSeiten)
    End Sub

    ''' <summary>
    ''' Never starts Solid Edge. Each call gets the running instance again through GetActiveObject,
    ''' which the print methods do more than once per print. Any active document type other than a
    ''' draft is rejected.
    ''' </summary>
    Public Function liefereDFT() As SolidEdgeDraft.DraftDocument 'seDraft
        Dim seApp As SolidEdgeFramework.Application
        Try
            seApp = liefereSE(False)
        Catch ex As Exception
            Throw New exClsSolidEdgeFehler("SE ist nicht gestartet")
        End Try

        If seApp.ActiveDocumentType = SolidEdgeConstants.DocumentTypeConstants.igDraftDocument Then
            Return seApp.ActiveDocument
        Else
            Throw New exClsSolidEdgeFehler("kein Draft in SE geöffnet")
        End If
    End Function

    ''' <summary>
    ''' Returns the draft's active sheet, after making sure the draft has at least one sheet.
    ''' </summary>
    Public Function liefereSheet() As SolidEdgeDraft.Sheet
        Dim seDFT As SolidEdgeDraft.DraftDocument 'seDraft
        seDFT = liefereDFT()
        If seDFT.Sheets.Count > 0 Then
            Return seDFT.ActiveSheet
        Else
            Throw New exClsSolidEdgeFehler("aktuelles Draft enthält keine Sheets")
        End If
    End Function

    ''' <summary>
    ''' The index is passed unchecked to the chosen collection, so an out-of-range number fails
    ''' inside Solid Edge and is not wrapped. global indexes all sheets of the draft, Zeichenblätter
    ''' the working section, and Hintergrund the background section.
    ''' </summary>
    Public Function liefereSheet(ByVal iSheetNummer As Integer, ByVal udtSheetZuordnung As enumSESheetZuordnung) As SolidEdgeDraft.Sheet
        Select Case udtSheetZuordnung
            Case clsSolidEdge.enumSESheetZuordnung.seSheetZuordnung_global
                Return liefereDFT.Sheets.Item(iSheetNummer)
            Case clsSolidEdge.enumSESheetZuordnung.seSheetZuordnung_Zeichenblätter
                Dim seSection As SolidEdgeDraft.Section = liefereDFT().Sections.WorkingSection
                Return seSection.Sheets.Item(iSheetNummer)
            Case clsSolidEdge.enumSESheetZuordnung.seSheetZuordnung_Hintergrund
                Dim seSection As SolidEdgeDraft.Section = liefereDFT().Sections.BackgroundSection
                Return seSection.Sheets.Item(iSheetNummer)
            Case clsSolidEdge.enumSESheetZuordnung.seSheetZuordnung_ModelSpace
                ' ModelSpace is reached by position, as the third section, and not through a named
                ' property.
                Dim seSection As SolidEdgeDraft.Section = liefereDFT().Sections.Item(3)
                Return seSection.Sheets.Item(iSheetNummer)
            ' Reached only by an integer cast to the enum that matches none of its four members.
            Case Else
                Throw New exClsSolidEdgeFehler("Sheetzuordnung unbekannt")
        End Select
    End Function

    Public Sub aktiviereSheet(ByVal iSheetNummer As Integer)
        ' Rejects numbers above the sheet count and below 1. The number is then used as the
        ' one-based index into all sheets of the draft.
        If liefereDFT().Sheets.Count < iSheetNummer Then Throw New exClsSolidEdgeFehler("SheetNummer größer als Anzahl Blätter")
        If iSheetNummer < 1 Then Throw New exClsSolidEdgeFehler("SheetNummer muss mindestens 1 sein")
        liefereDFT().Sheets.Item(iSheetNummer).Activate()
    End Sub

    ''' <summary>
    ''' Range checks come only from the sheet collection chosen in liefereSheet, not from this
    ''' method.
    ''' </summary>
    Public Sub aktiviereSheet(ByVal iSheetNummer As Integer, ByVal udtSheetZuordnung As enumSESheetZuordnung)
        liefereSheet(iSheetNummer, udtSheetZuordnung).Activate()
    End Sub

    ''' <summary>
    ''' Activates a sheet the caller already holds, with no check that it belongs to the active
    ''' draft.
    ''' </summary>
    Public Sub aktiviereSheet(ByRef seSheet As SolidEdgeDraft.Sheet)
        seSheet.Activate()
    End Sub


#End Region
End Class

''' <summary>
''' Exception type for every error this class raises. Most throw sites give a German message; some
''' also pass the underlying exception as the inner exception.
''' </summary>
Public Class exClsSolidEdgeFehler : Inherits Exception
    ''' <summary>
    ''' Message used by the constructors that take no message text.
    ''' </summary>
    Private Const c_sMessage As String = "undefinierter Fehler"

#Region " Constructors "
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
#End Region

End Class
