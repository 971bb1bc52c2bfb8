''' <summary>
''' Exposes the administration Server under the CylaTia namespace without adding members.
''' </summary>
Public Class Server
    Inherits CylaTia.Administration.Server

End Class
