' Provides helpers that query the running environment: user and machine names, the application and
' temp folders, unique temp file names, sleeping, waiting for a file to appear, placeholder
' substitution in text, and checking for an installed printer. The temp-file, combined-name and
' placeholder methods reuse the class's own name and path helpers. A separate exception type
' supplies a default message when none is given.
Imports System.Drawing.Printing
Imports System.Runtime.CompilerServices
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports Microsoft.Win32
Imports System.IO

Public Class clsSystem

    Public Function ermittleUserName() As String
        Return Environment.UserName
    End Function

    Public Function ermittleMaschinenName() As String
        Return Environment.MachineName
    End Function

    Public Function liefereUserAndWorkstation() As String
        Return Me.ermittleUserName() & "@" & Me.ermittleMaschinenName
    End Function

    Public Function liefereApplicationPath() As String
        ' GetDirectoryName returns the folder without a trailing separator, unlike
        ' liefereTempPath.
        Return IO.Path.GetDirectoryName(System.Reflection.Assembly.GetEntryAssembly.Location)
    End Function

    Public Function liefereTempFilename(ByVal bWithExtension As Boolean) As String
        ' Removing the hyphens leaves 32 hex characters. GetTempPath already ends with a
        ' separator, so plain concatenation gives a full path.
        Dim sTempFilename As String = System.Guid.NewGuid().ToString()
        sTempFilename = sTempFilename.Replace("-", "")
        If bWithExtension Then sTempFilename += ".tmp"
        Return Me.liefereTempPath() & sTempFilename
    End Function

    Public Function liefereTempPath() As String
        Return System.IO.Path.GetTempPath
    End Function

    Public Sub Pause(ByVal iMSec As Integer)
        Call System.Threading.Thread.Sleep(iMSec)
    End Sub

    Public Function warteBisDateiExistiert(ByVal sDateiPfad As String, ByVal lMaxSekunden As Long) As Boolean
        Dim dStartDat As DateTime = DateTime.Now()
        ' The file is polled once per second, and zero or negative seconds skip the loop entirely.
        Do While (((DateTime.Now.Ticks - dStartDat.Ticks) < (lMaxSekunden * TimeSpan.TicksPerSecond)) And (Not System.IO.File.Exists(sDateiPfad)))
            Call Me.Pause(1000)
        Loop
        ' This extra second is always spent, even when the file existed on entry. The call
        ' therefore takes at least one second.
        Call Me.Pause(1000)
        Return System.IO.File.Exists(sDateiPfad)
    End Function

    Public Function replaceSystemVars(ByVal sText As String) As String

        ' hole Datum, Format jjjj_mm_tt
        Dim sFind As String
        Dim sTextVar As String
        sFind = Format(Now, "yyyy_MM_dd")
        ' VB Replace compares binary by default, so placeholders must match case exactly;
        ' "%datum%" stays unchanged.
        sTextVar = Replace(sText, "%Datum%", sFind)

        ' hole Zeit, Format HH_mm_ss
        sFind = Format(Now, "HH_mm_ss")
        sTextVar = Replace(sTextVar, "%Zeit%", sFind)

        sFind = Me.ermittleMaschinenName()
        sTextVar = Replace(sTextVar, "%Workstation%", sFind)

        replaceSystemVars = sTextVar

    End Function

    Public Function IsInIDE() As Boolean
        Return System.Diagnostics.Debugger.IsAttached
    End Function

    Public Function existsDrucker(ByVal sDruckerName As String) As Boolean

        Dim bGefunden As Boolean
        Dim sPrinterName As String

        bGefunden = False
        ' The upper-cased names make the match case-insensitive. It stops at the first hit and
        ' returns False when no printers are installed.
        For Each sPrinterName In PrinterSettings.InstalledPrinters
            If sPrinterName.ToUpper = sDruckerName.ToUpper Then
                bGefunden = True
                Exit For
            End If
        Next

        existsDrucker = bGefunden

    End Function

End Class

''' <summary>
''' The parameterless and inner-only constructors fall back to the fixed default message.
''' </summary>
Public Class exClsSystemFehler : Inherits System.Exception

    Const c_sMessage As String = "undefinierter Fehler"

    Public Sub New()
        MyBase.New(c_sMessage)
    End Sub

    Public Sub New(ByVal sMessage As String)
        MyBase.New(sMessage)
    End Sub

    Public Sub New(ByVal inner As System.Exception)
        MyBase.New(c_sMessage, inner)
    End Sub

    Public Sub New(ByVal sMessage As String, ByVal inner As System.Exception)
        MyBase.New(sMessage, inner)
    End Sub

End Class
