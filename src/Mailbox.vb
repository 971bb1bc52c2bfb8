''' <summary>
''' Inherits CylaTia.Administration.Mailbox unchanged, adding no members of its own.
''' </summary>
Public Class Mailbox
    Inherits CylaTia.Administration.Mailbox

End Class
