''' <summary>
''' Exposes the administration SMTPAccess under the CylaTia namespace without adding members.
''' </summary>
Public Class SMTPAccess
    Inherits CylaTia.Administration.SMTPAccess

End Class
