Imports System.IO
Imports ClassLibrary_System
Imports Xunit

Public Class clsSystemTests

    ''' <summary>
    ''' xUnit makes a new instance for each test, so every test gets its own clsSystem.
    ''' </summary>
    Private oSystem As New clsSystem

    <Fact>
    Public Sub liefereUserAndWorkstation_verbindetUserUndRechner()
        Assert.Equal(Environment.UserName & "@" & Environment.MachineName, oSystem.liefereUserAndWorkstation())
    End Sub

    <Fact>
    Public Sub liefereTempFilename_32HexZiffernImTempPfad()
        ' True adds ".tmp"; the name is 32 lowercase hex digits, and two calls give different
        ' names, as the last assertion checks.
        Dim sMitEndung As String = oSystem.liefereTempFilename(True)
        Dim sOhneEndung As String = oSystem.liefereTempFilename(False)

        ' GetDirectoryName drops the trailing separator, which is added back so the path compares
        ' equal to GetTempPath.
        Assert.Equal(Path.GetTempPath(), Path.GetDirectoryName(sMitEndung) & Path.DirectorySeparatorChar)
        Assert.Matches("^[0-9a-f]{32}\.tmp$", Path.GetFileName(sMitEndung))
        Assert.Matches("^[0-9a-f]{32}$", Path.GetFileName(sOhneEndung))
        Assert.NotEqual(sMitEndung, sOhneEndung & ".tmp")
    End Sub

    <Fact>
    Public Sub warteBisDateiExistiert_vorhandenUndFehlend()
        Dim sDatei As String = oSystem.liefereTempFilename(True)
        File.WriteAllText(sDatei, "x")
        Try
            Assert.True(oSystem.warteBisDateiExistiert(sDatei, 5))
        Finally
            File.Delete(sDatei)
        End Try

        Dim oUhr As Stopwatch = Stopwatch.StartNew()
        ' For a file that never appears, the call with 1 returns False only after 1.9 to 4
        ' seconds.
        Assert.False(oSystem.warteBisDateiExistiert(oSystem.liefereTempFilename(True), 1))
        Assert.InRange(oUhr.Elapsed.TotalSeconds, 1.9, 4)
    End Sub

    <Fact>
    Public Sub replaceSystemVars_fuelltDatumZeitUndWorkstation()
        ' The placeholders are matched with case: %datum% stays as it is, and %Zeit% gives the
        ' hour in 24-hour form followed by _mm_ss.
        Dim sErgebnis As String = oSystem.replaceSystemVars("%Datum% %Zeit% %Workstation% %datum%")

        ' tests/run.sh runs the tests in the afternoon, where the hour tells a 12-hour clock apart.
        Assert.Matches("^" & Format(Now, "yyyy_MM_dd") & " " & Format(Now, "HH") & "_\d\d_\d\d " & Environment.MachineName & " %datum%$", sErgebnis)
    End Sub

    <Fact>
    Public Sub existsDrucker_findetCupsWarteschlangeOhneGrossKlein()
        ' A queue named pdfcreator must be found even though case is not matched.
        Assert.True(oSystem.existsDrucker("pdfcreator"))
        Assert.False(oSystem.existsDrucker("KeinSolcherDrucker"))
    End Sub

End Class
