Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices
Imports ClassLibrary_Debug
Imports ClassLibrary_System


Public Class clsSolidEdge_RevMan

  ' Variable für Type
  Private rvType As Type

  ' Declarations Debug
  Private Debug As clsDebug
  Private iDebugLevel As Integer
  Private bUseLogFile As Boolean


  Public Sub New()

    Try

      prüfeCodeAbhängigkeiten()
    Catch ex As Exception
      ' The original exception is kept as the inner exception.
      Throw New exClsSolidEdge_RevManagerFehler("ActiveX-Prüfung fehlgeschlagen, es fehlen Verweise auf ActiveX-Komponenten im aufrufenden Assembly" & vbNewLine & " " & ex.Message, ex)

    End Try

    ' RevisionManager Type holen
    rvType = Type.GetTypeFromProgID("RevisionManager.Application")

    ' Initialisiere Debug
    Debug = New clsDebug

    ' These reads run before the defaults below are applied, so Debug gets the field start
    ' values 0 and False. Setting DebugLevel or UseLogFile later passes them on to Debug.
    With Debug
      .UseDB = False
      .UseLogFile = UseLogFile
      .LogFilePfad = (New clsSystem).liefereTempPath & "ClassLibraray_SoliEdgeRevManager.log"
      .LogLevel = CType(DebugLevel, clsDebug.mrLogLevel)
    End With

    Debug.UseDB = False

    ' Setzte Standart einstellungen
    setPropertyDefaults_clsSolidEdge_RevManager()

  End Sub

  ' Prüfen ob die Abhängigkeiten vorhanden sind
  ' werfen einer eigeien Exception wenn die Verweise im Assembly, Projek oder in der Solution nicht vorhanden sind
  ' Die Verweise müssen eingebunden sein damit diese Prüfung greift, im anderen Fall sind die referenzierten Datentypen ja schon nicht aufzulösen 
  ' und der Fehler trifft anderen ober/vorher auf.
  Private Sub prüfeCodeAbhängigkeiten()

    Try

      Dim fw As RevisionManager.Application = Nothing


    Catch ex As Exception
      Throw New exClsSolidEdge_RevManagerFehler("folgende ActiveX-Komponenten sind notwendig: " & vbNewLine & """SolidEdgeRevisionManager""")

    End Try

  End Sub

  ' Debug Level
  Public Property DebugLevel() As Integer
    Get
      Return iDebugLevel
    End Get
    Set(ByVal Value As Integer)
      iDebugLevel = Value
      Debug.LogLevel = CType(Value, clsDebug.mrLogLevel)
    End Set
  End Property

  ' Use logfile ?
  Public Property UseLogFile() As Boolean
    Get
      Return bUseLogFile
    End Get
    Set(ByVal Value As Boolean)
      bUseLogFile = Value
      Debug.UseLogFile = Value
    End Set
  End Property

  ' Default Einstellungen setzen
  Private Sub setPropertyDefaults_clsSolidEdge_RevManager()
    DebugLevel = 0
    UseLogFile = False
  End Sub

  ' Setzte die Makro Einstellungen
  Public Sub setzteMakroEinstellungen()

    ' Hole RevisionManager Application
    Dim RevMan As RevisionManager.Application
    Try
      ' False means no new instance is started here, so the caller must start one beforehand.
      RevMan = liefereRevisionManager(False)
    Catch ex As Exception
      Throw New exClsSolidEdge_RevManagerFehler("RevisionManager muss gestartet sein")
    End Try

    ' FehlerMeldungen verhindern da Applikation, dann unsichtbar
    RevMan.DisplayAlerts = 0
    RevMan.Visible = 0

  End Sub

  ' Liefere Instanz auf RevisionManager Application
  Public Function liefereRevisionManager(ByVal bStarteRevisionManager As Boolean) As RevisionManager.Application

    ' Must match the ProgID used for rvType in New, or attaching and starting target different
    ' servers.
    Const CRevMan As String = "RevisionManager.Application"

    ' Ob RevisionManager bereits geöffnet ist, nachsehen
    Dim myRevMan As RevisionManager.Application
    Try
      ' Attaches only to an instance already registered as running. Any failure here leads to a
      ' start attempt only when bStarteRevisionManager is True.
      myRevMan = CType(Marshal.GetActiveObject(CRevMan), RevisionManager.Application)
    Catch ex As Exception
      If bStarteRevisionManager Then
        ' Try open
        Try
          myRevMan = starteRevisionManager()
        Catch ex2 As Exception
          Throw New exClsSolidEdge_RevManagerFehler("RevisionManager Applikation konnte nicht gefunden werden", ex2)
        End Try
      Else
        Throw New exClsSolidEdge_RevManagerFehler("RevisionManager Applikation konnte nicht gefunden werden")
      End If
    End Try

    Return myRevMan

  End Function

  ' Starte RevisionManager Application
  Private Function starteRevisionManager() As RevisionManager.Application

    Try
      ' If the ProgID is not registered, rvType is Nothing and CreateInstance throws, which ends
      ' up as the wrapped error below.
      Return CType(Activator.CreateInstance(rvType), RevisionManager.Application)
    Catch ex As Exception
      Throw New exClsSolidEdge_RevManagerFehler("RevisionManager konnte nicht gestartet werden")
    End Try

  End Function

  ' Beendet eine Revisions Manager Instanz
  Public Sub beendeRevisionManager()
    Try
      Dim RevMan As RevisionManager.Application = liefereRevisionManager(False)
      ' -1 is the COM value for True, so alerts are switched back on before Quit.
      RevMan.DisplayAlerts = -1
      RevMan.Quit()

      Marshal.ReleaseComObject(RevMan)
    Catch ex As Exception
      ' Every failure in this block is reported as "not started", including a failing Quit.
      Throw New exClsSolidEdge_RevManagerFehler("RevisionManager war nicht gestartet")
    End Try
  End Sub

  ' Liefere Struktur an geöffnetem Dokument aus
  Structure SEDocStructur
    Dim sPfad As String     ' Dokumentenpfad
    Dim sDokArt As String   ' Dokumentenart
    Dim sDokNr As String    ' Dokumentennummer
    Dim sDokTd As String    ' Dokumententitel
    Dim sDokVr As String    ' Dokumentenrevision
    Dim iAnzahl As Integer  ' Anzahl der Verlinkungen
    Dim subNodes As Collection  ' Enthält  Unterstruckturen
  End Structure

  ' Liefere Links für  Soliedge Dokument
  Public Function liefereLinks(ByVal sSEDokument As String) As Collection

    Dim links As New Collection

    ' Revison Manager Instanz starten

    ' Document ordnen

    Dim document As RevisionManager.Document = CType(liefereRevisionManager(True).Open(sSEDokument), RevisionManager.Document)

    ' Chollect the unique documents
    Dim collLinks As RevisionManager.LinkedDocuments = CType(document.LinkedDocuments(1), RevisionManager.LinkedDocuments)

    ' The COM collection is 1-based; with no links the loop is skipped and an empty Collection
    ' is returned.
    For iCntr As Integer = 1 To collLinks.Count

      Dim linkedDocument As RevisionManager.Document = CType(collLinks(iCntr), RevisionManager.Document)

      ' Fülle Struktur
      Dim tmpStruktur As New SEDocStructur
      tmpStruktur.sPfad = linkedDocument.FullName
      ' Only the path and use count are filled; the other fields and subNodes stay Nothing.
      tmpStruktur.iAnzahl = linkedDocument.Occurrences

      ' The structure is boxed on Add, so callers get a copy and changes to it do not reach the
      ' stored entry.
      links.Add(tmpStruktur)

    Next iCntr

    Return links

  End Function

End Class

Public Class exClsSolidEdge_RevManagerFehler : Inherits Exception


  Private Const c_sMessage As String = "undefinierter Fehler"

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
