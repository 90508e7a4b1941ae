Imports ClassLibrary_Registry
Imports Microsoft.Win32
Imports Xunit

Public Class clsRegistryTests

    <Fact>
    Public Sub restore_stelltSchluesselWiederHer()
        ' A key name unique to this run under HKEY_CURRENT_USER; the Finally block removes the
        ' whole tree again.
        Dim sSchluessel As String = "Software\ClassLibraryTests_" & Guid.NewGuid().ToString("N")
        Dim sProgram As String = "HKEY_CURRENT_USER\" & sSchluessel & "\Program"
        Registry.SetValue(sProgram, "Alt", "vorher")

        Try
            Dim oReg As New clsRegistry("HKEY_CURRENT_USER\" & sSchluessel)
            oReg.setzeWert("Program", "Alt", "neu")
            ' Only the value from before the first change is kept, so restore brings back "vorher"
            ' and not "neu".
            oReg.setzeWert("Program", "Alt", "nochmal")
            oReg.setzeWert("Program", "Neu", "1")
            Assert.Equal("nochmal", Registry.GetValue(sProgram, "Alt", Nothing))
            Assert.Equal("1", Registry.GetValue(sProgram, "Neu", Nothing))

            ' "Neu" did not exist before the first setzeWert, so restore deletes it, and GetValue
            ' then returns Nothing.
            oReg.restore()

            Assert.Equal("vorher", Registry.GetValue(sProgram, "Alt", Nothing))
            Assert.Null(Registry.GetValue(sProgram, "Neu", Nothing))
        Finally
            Registry.CurrentUser.DeleteSubKeyTree(sSchluessel)
        End Try
    End Sub

End Class
