' Stand-in for the mail server's .NET API, written from the callers in src/: registry reads
' and the tab-separated tables of the configuration directory that the rest of the stand-in uses.
Imports Microsoft.Win32

Namespace CylaTia.Administration

    Public Module modTypes
        Public Const regkey_CylaTia As String = "SOFTWARE\CylaTia\CylaTia"
        Public Const regkey_ApplicationDirectory As String = "Application Directory"
        Public Const SW_SHOWNORMAL As Integer = 1
    End Module

    Public Class RegistryAccess
        ' A missing key or value gives the caller's default; the host names a remote machine and
        ' is not used here.
        Public Shared Function GetRegistryString(ByVal sKey As String, ByVal sValue As String, ByVal sDefault As String, ByVal sHost As String) As String
            Using oKey As RegistryKey = Registry.LocalMachine.OpenSubKey(sKey)
                If oKey Is Nothing Then Return sDefault
                Dim oValue As Object = oKey.GetValue(sValue)
                If oValue Is Nothing Then Return sDefault
                Return CStr(oValue)
            End Using
        End Function

        Public Shared Function GetRegistryLong(ByVal sKey As String, ByVal sValue As String, ByVal lDefault As Long, ByVal sHost As String) As Long
            Dim sResult As String = GetRegistryString(sKey, sValue, Nothing, sHost)
            If sResult Is Nothing OrElse Not IsNumeric(sResult) Then Return lDefault
            Return CLng(sResult)
        End Function
    End Class

    Public Module modRegistry
        Public Function GetRegistryString(ByVal sKey As String, ByVal sValue As String) As String
            Return RegistryAccess.GetRegistryString(sKey, sValue, "", "")
        End Function
    End Module

    Public Module modConfig
        Public Function GetMailConfigDirectory(ByVal sHost As String) As String
            Return RegistryAccess.GetRegistryString(regkey_CylaTia, "Configuration Directory", "", sHost)
        End Function
    End Module

    ' The tables of the configuration directory: one TAB-separated text file each, a row per line.
    Friend Module Tables
        Private ReadOnly oLock As New Object

        Friend Function TablePath(ByVal sTable As String) As String
            Return Path.Combine(GetMailConfigDirectory(""), sTable & ".TAB")
        End Function

        Friend Function ReadRows(ByVal sTable As String) As List(Of String())
            Return ReadFileRows(TablePath(sTable))
        End Function

        Friend Sub WriteRows(ByVal sTable As String, ByVal oRows As List(Of String()))
            WriteFileRows(TablePath(sTable), oRows)
        End Sub

        ' The rows of any TAB-separated file; none when it does not exist.
        Friend Function ReadFileRows(ByVal sFile As String) As List(Of String())
            Dim oRows As New List(Of String())
            SyncLock oLock
                If File.Exists(sFile) Then
                    For Each sLine As String In File.ReadAllLines(sFile)
                        If sLine.Length > 0 Then oRows.Add(sLine.Split(ControlChars.Tab))
                    Next
                End If
            End SyncLock
            Return oRows
        End Function

        Friend Sub WriteFileRows(ByVal sFile As String, ByVal oRows As List(Of String()))
            SyncLock oLock
                File.WriteAllLines(sFile, oRows.Select(Function(r) String.Join(ControlChars.Tab, r)))
            End SyncLock
        End Sub

        ' The column of a row, "" where the row is shorter.
        Friend Function Col(ByVal oRow As String(), ByVal n As Integer) As String
            If n < oRow.Length Then Return oRow(n)
            Return ""
        End Function

        Friend Function FindRow(ByVal sTable As String, ByVal ParamArray Keys As String()) As String()
            For Each oRow As String() In ReadRows(sTable)
                If Matches(oRow, Keys) Then Return oRow
            Next
            Return Nothing
        End Function

        ' A row matches when each key given (Nothing skips a column) equals its column, case aside.
        Friend Function Matches(ByVal oRow As String(), ByVal Keys As String()) As Boolean
            For i As Integer = 0 To Keys.Length - 1
                If Keys(i) IsNot Nothing AndAlso String.Compare(Col(oRow, i), Keys(i), True) <> 0 Then Return False
            Next
            Return True
        End Function
    End Module

End Namespace
