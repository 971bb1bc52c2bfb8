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
            Throw New NotImplementedException()
        End Function

        Public Function GetGMTAdjustment(ByVal sTimeZone As String) As Long
            Throw New NotImplementedException()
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

        Public Function GetAddressMap() As Long
            Throw New NotImplementedException()
        End Function

        Public Function FindFirstAddressMap() As Long
            Throw New NotImplementedException()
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
            Throw New NotImplementedException()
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
