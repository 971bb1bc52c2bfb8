' Stand-in for the mail server's .NET API, written from the callers in src/: postoffices,
' mailboxes, address maps and domains, each a table of the configuration directory.
Namespace CylaTia.Administration

    ' A record read from or written to one table; "" and -1 in a field match any value.
    Public MustInherit Class TableRecord
        Implements IDisposable

        Public Host As String = ""

        Public Sub SetHost()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        Friend Shared Function Key(ByVal sValue As String) As String
            If String.IsNullOrEmpty(sValue) Then Return Nothing
            Return sValue
        End Function

        Friend Shared Function Key(ByVal lValue As Long) As String
            If lValue = -1 Then Return Nothing
            Return CStr(lValue)
        End Function
    End Class

    ' POSTOFFICES.TAB: name, account, status.
    Public Class Postoffice
        Inherits TableRecord
        Public Name As String = ""
        Public Account As String = ""
        Public Status As Long = -1

        Public Function GetPostoffice() As Long
            Dim oRow As String() = FindRow("POSTOFFICES", Key(Name), Key(Account), Key(Status))
            If oRow Is Nothing Then Return 0
            Name = Col(oRow, 0) : Account = Col(oRow, 1) : Status = Val(Col(oRow, 2))
            Return 1
        End Function
    End Class

    ' MAILBOXES.TAB: postoffice, mailbox, status, size, limit, time zone id.
    Public Class Mailbox
        Inherits TableRecord
        Public Postoffice As String = ""
        Public Mailbox As String = ""
        Public Status As Long = -1
        Public Size As Long = -1
        Public Limit As Long = -1

        Public Function GetMailbox() As Long
            Dim oRow As String() = FindRow("MAILBOXES", Postoffice, Mailbox)
            If oRow Is Nothing Then Return 0
            Status = Val(Col(oRow, 2)) : Size = Val(Col(oRow, 3)) : Limit = Val(Col(oRow, 4))
            Return 1
        End Function

        Public Function GetTimeZone() As String
            Dim oRow As String() = FindRow("MAILBOXES", Postoffice, Mailbox)
            If oRow Is Nothing Then Return ""
            Return Col(oRow, 5)
        End Function

        Public Function SetTimeZone(ByVal sTimeZone As String) As Long
            Dim oRows As List(Of String()) = ReadRows("MAILBOXES")
            Dim oRow As String() = oRows.FirstOrDefault(Function(r) Matches(r, {Postoffice, Mailbox}))
            If oRow Is Nothing Then Return 0
            If oRow.Length < 6 Then ReDim Preserve oRow(5) : oRows(oRows.FindIndex(Function(r) Matches(r, {Postoffice, Mailbox}))) = oRow
            oRow(5) = sTimeZone
            WriteRows("MAILBOXES", oRows.Select(Function(r) r.Select(Function(c) If(c, "")).ToArray()).ToList())
            Return 1
        End Function

        ' The minutes to add to the zone's time now to get UTC.
        Public Function GetGMTAdjustment(ByVal sTimeZone As String) As Long
            Dim oZone As InteropTimeZoneInfo = GetTimeZonebyID(sTimeZone)
            If oZone Is Nothing Then Return 0
            Return CLng(-oZone.GetUtcOffset(DateTime.UtcNow, DateTimeKind.Utc).TotalMinutes)
        End Function
    End Class

    ' ADDRESSMAPS.TAB: account, source address, destination address, scope, status, mailbox.
    Public Class AddressMap
        Inherits TableRecord
        Public Account As String = ""
        Public SourceAddress As String = ""
        Public DestinationAddress As String = ""
        Public Scope As String = ""
        Public Status As Long = -1
        Public Mailbox As String = ""

        ' The map whose source address is exactly SourceAddress.
        Public Function GetAddressMap() As Long
            Return Fill(FindRow("ADDRESSMAPS", Nothing, SourceAddress))
        End Function

        ' The first map matching the fields that are set.
        Public Function FindFirstAddressMap() As Long
            Return Fill(FindRow("ADDRESSMAPS", Key(Account), Key(SourceAddress), Key(DestinationAddress), Key(Scope), Key(Status), Key(Mailbox)))
        End Function

        Private Function Fill(ByVal oRow As String()) As Long
            If oRow Is Nothing Then Return 0
            Account = Col(oRow, 0) : SourceAddress = Col(oRow, 1) : DestinationAddress = Col(oRow, 2)
            Scope = Col(oRow, 3) : Status = Val(Col(oRow, 4)) : Mailbox = Col(oRow, 5)
            Return 1
        End Function
    End Class

    ' DOMAINS.TAB: domain name, status, account name, redirection status.
    Public Class Domain
        Inherits TableRecord
        Public DomainName As String = ""
        Public Status As Long = -1
        Public AccountName As String = ""
        Public DomainRedirectionStatus As Long = -1

        Public Function GetDomain() As Long
            Dim oRow As String() = FindRow("DOMAINS", DomainName)
            If oRow Is Nothing Then Return 0
            Status = Val(Col(oRow, 1)) : AccountName = Col(oRow, 2) : DomainRedirectionStatus = Val(Col(oRow, 3))
            Return 1
        End Function
    End Class

    Public Class Group
    End Class

    Public Class GroupMember
    End Class

    Public Class List
    End Class

    Public Class ListMember
    End Class

    Public Class POPAccess
    End Class

    Public Class POPRetriever
    End Class

    Public Class Server
    End Class

    Public Class SMTPAccess
    End Class

End Namespace
