' Stand-in for the mail server's .NET API, written from the callers in src/: system options,
' kept in OPTIONS.TAB of the configuration directory (scope, query, name, value).
Namespace CylaTia.Administration

    Public Class SystemOption
        Implements IDisposable

        Public Scope As Long
        Public Query As String = ""
        Public ValueName As String = ""
        Public Value As String = ""

        ' 1 and Value filled when the option exists; else 0 and Value empty. A query or name of
        ' Nothing (e.g. no account in the session) is "" and matches no other row.
        Public Function GetOption() As Long
            Dim oRow As String() = FindRow("OPTIONS", CStr(Scope), If(Query, ""), If(ValueName, ""))
            If oRow Is Nothing Then
                Value = ""
                Return 0
            End If
            Value = Col(oRow, 3)
            Return 1
        End Function

        Public Shared Function GetSystemOption(ByVal lScope As Long, ByVal sQuery As String, ByVal sName As String, ByVal sDefault As String, ByVal sHost As String, ByVal oSO As SystemOption) As String
            Using oOption As New SystemOption With {.Scope = lScope, .Query = sQuery, .ValueName = sName}
                If oOption.GetOption() = 1 Then Return oOption.Value
            End Using
            Return sDefault
        End Function

        Public Shared Function SetSystemOption(ByVal lScope As Long, ByVal sQuery As String, ByVal sName As String, ByVal sValue As String, ByVal sHost As String) As Long
            Dim oRows As List(Of String()) = ReadRows("OPTIONS")
            oRows.RemoveAll(Function(r) Matches(r, {CStr(lScope), sQuery, sName}))
            oRows.Add({CStr(lScope), sQuery, sName, sValue})
            WriteRows("OPTIONS", oRows)
            Return 1
        End Function

        ' IPCOUNTRY.TAB: address prefix, country code; the longest prefix of the address wins, "" when
        ' none.
        Public Shared Function GetCountryCodeByIPAddress(ByVal sIPAddress As String) As String
            Dim oRow As String() = ReadRows("IPCOUNTRY").Where(Function(r) sIPAddress.StartsWith(Col(r, 0))).OrderByDescending(Function(r) Col(r, 0).Length).FirstOrDefault()
            If oRow Is Nothing Then Return ""
            Return Col(oRow, 1)
        End Function

        ' 0 when the postoffice's or the mailbox's option "<service>-DeniedCountries" (country codes
        ' separated by commas) names the country, else 1.
        Public Shared Function CountryIsPermitted(ByVal sCountry As String, ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sService As String) As Long
            For Each sDenied As String In {GetSystemOption(1, sPostoffice, sService & "-DeniedCountries", "", "", Nothing),
                                           GetSystemOption(2, sPostoffice & "/" & sMailbox, sService & "-DeniedCountries", "", "", Nothing)}
                If sDenied.Split(","c).Any(Function(c) String.Compare(c.Trim(), sCountry, True) = 0) Then Return 0
            Next
            Return 1
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ' Option reads of an application over OPTIONS.TAB: the mailbox's own option (scope 2), then its
    ' postoffice's (scope 1), then the application's server-wide option (scope 0, query = the
    ' application, e.g. "WebMail").
    Public Class Options
        ' The mailbox's own option, or the default.
        Public Shared Function GetMailboxOption(ByRef oSO As SystemOption, ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sName As String, ByVal sDefault As String, ByVal bFlag As Boolean) As String
            Return SystemOption.GetSystemOption(2, sPostoffice & "/" & sMailbox, sName, sDefault, "", oSO)
        End Function

        Public Shared Function GetOptionValue(ByVal sName As String, ByVal sPostoffice As String, ByVal sMailbox As String, ByVal oDefault As Object, ByVal sApplication As String, ByVal n As Long, ByVal oSO As SystemOption) As Object
            Dim sValue As String = FindOption(sName, sPostoffice, sMailbox, sApplication)
            If sValue Is Nothing Then Return oDefault
            Return sValue
        End Function

        ' "" when no level holds the option.
        Public Shared Function GetStringOptionValue(ByVal sName As String, ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sApplication As String) As String
            Return If(FindOption(sName, sPostoffice, sMailbox, sApplication), "")
        End Function

        Public Shared Function GetOptionString(ByVal sName As String, ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sApplication As String) As String
            Return If(FindOption(sName, sPostoffice, sMailbox, sApplication), "")
        End Function

        ' The first level that holds the option; a level is asked only when its names are given.
        ' Nothing when none holds it.
        Private Shared Function FindOption(ByVal sName As String, ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sApplication As String) As String
            Using oOption As New SystemOption With {.ValueName = sName}
                If Not String.IsNullOrEmpty(sPostoffice) AndAlso Not String.IsNullOrEmpty(sMailbox) Then
                    oOption.Scope = 2 : oOption.Query = sPostoffice & "/" & sMailbox
                    If oOption.GetOption() = 1 Then Return oOption.Value
                End If
                If Not String.IsNullOrEmpty(sPostoffice) Then
                    oOption.Scope = 1 : oOption.Query = sPostoffice
                    If oOption.GetOption() = 1 Then Return oOption.Value
                End If
                oOption.Scope = 0 : oOption.Query = If(sApplication, "")
                If oOption.GetOption() = 1 Then Return oOption.Value
            End Using
            Return Nothing
        End Function
    End Class

End Namespace
