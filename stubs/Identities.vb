' Stand-in for the mail server's .NET API, written from the callers in src/: a mailbox's sender
' identities, kept in IDENTITIES.TAB in the mailbox's folder
' (<config>\Postoffices\<postoffice>\mailboxes\<mailbox>), a row per identity: id, email address.
Namespace CylaTia.Administration

    Public Class Identity
        Friend ID As String = ""
        Friend Email As String = ""

        Public Function GetEmail() As String
            Return Email
        End Function
    End Class

    Public Class IdentityCollection
        Friend ReadOnly Items As New List(Of Identity)

        ' Nothing when no identity has the id.
        Public Function GetIdentityByID(ByVal sID As String) As Identity
            Return Items.FirstOrDefault(Function(i) String.Compare(i.ID, sID, True) = 0)
        End Function
    End Class

    Public Class IdentitiesManager
        Private ReadOnly sFile As String

        Public Sub New(ByVal sPostoffice As String, ByVal sMailbox As String)
            sFile = CylaTia.Common.GetFolderPath(CylaTia.Common.GetPostofficeRoot(sPostoffice), sMailbox, "IDENTITIES.TAB")
        End Sub

        ' 1 with the mailbox's identities read, 0 when it has no identities file.
        Public Function DeSerializeIdentitiesData(ByRef oIdentities As IdentityCollection) As Long
            If Not File.Exists(sFile) Then Return 0
            oIdentities = New IdentityCollection
            For Each sLine As String In File.ReadAllLines(sFile)
                Dim aCols As String() = sLine.Split(ControlChars.Tab)
                If aCols.Length >= 2 Then oIdentities.Items.Add(New Identity With {.ID = aCols(0), .Email = aCols(1)})
            Next
            Return 1
        End Function
    End Class

End Namespace
