''' <summary>
''' Adds no members; it re-exposes the inherited administration POPAccess type.
''' </summary>
Public Class POPAccess
    Inherits CylaTia.Administration.POPAccess

End Class
