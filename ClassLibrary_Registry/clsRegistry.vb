Imports Microsoft.Win32

''' <summary>
''' Holds the state of the values of a registry key before they are changed through setzeWert.
''' restore puts that state back: a value that was not there before is deleted again.
''' </summary>
Public Class clsRegistry

    Private Structure WertStruktur
        Dim sUnterschluessel As String
        Dim sName As String
        Dim oWert As Object
        Dim udArt As RegistryValueKind
    End Structure

    Private sSchluessel As String
    Private lAlteWerte As New List(Of WertStruktur)

    ''' <summary>
    ''' sRegKey is the full path of the key, e.g. "HKEY_CURRENT_USER\Software\PDFCreator".
    ''' </summary>
    Public Sub New(ByVal sRegKey As String)
        sSchluessel = sRegKey
    End Sub

    Public Sub setzeWert(ByVal sUnterschluessel As String, ByVal sName As String, ByVal sWert As String)
        Dim oKey As RegistryKey = oeffneSchluessel(sUnterschluessel)
        Dim strucWert As WertStruktur

        ' Only the state before the first change of a value is kept.
        If Not lAlteWerte.Exists(Function(o) o.sUnterschluessel = sUnterschluessel And o.sName = sName) Then
            strucWert = New WertStruktur()
            strucWert.sUnterschluessel = sUnterschluessel
            strucWert.sName = sName
            strucWert.oWert = oKey.GetValue(sName, Nothing, RegistryValueOptions.DoNotExpandEnvironmentNames)
            If Not IsNothing(strucWert.oWert) Then strucWert.udArt = oKey.GetValueKind(sName)
            lAlteWerte.Add(strucWert)
        End If

        oKey.SetValue(sName, sWert, RegistryValueKind.String)
        oKey.Close()
    End Sub

    Public Sub restore()
        Dim oKey As RegistryKey

        For Each strucWert As WertStruktur In lAlteWerte
            oKey = oeffneSchluessel(strucWert.sUnterschluessel)
            If IsNothing(strucWert.oWert) Then
                oKey.DeleteValue(strucWert.sName, False)
            Else
                oKey.SetValue(strucWert.sName, strucWert.oWert, strucWert.udArt)
            End If
            oKey.Close()
        Next
        lAlteWerte.Clear()
    End Sub

    Private Function oeffneSchluessel(ByVal sUnterschluessel As String) As RegistryKey
        Dim sPfad As String = sSchluessel & "\" & sUnterschluessel
        Dim iTrenner As Integer = sPfad.IndexOf("\")
        Dim oBasis As RegistryKey

        Select Case sPfad.Substring(0, iTrenner).ToUpper
            Case "HKEY_CURRENT_USER"
                oBasis = Registry.CurrentUser
            Case "HKEY_LOCAL_MACHINE"
                oBasis = Registry.LocalMachine
            Case Else
                Throw New exClsRegistryFehler("Registry-Zweig von """ & sPfad & """ unbekannt")
        End Select

        Return oBasis.CreateSubKey(sPfad.Substring(iTrenner + 1))
    End Function

End Class

Public Class exClsRegistryFehler : Inherits System.Exception

    Public Sub New(ByVal sMessage As String)
        MyBase.New(sMessage)
    End Sub

End Class
