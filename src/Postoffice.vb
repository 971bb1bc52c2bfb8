''' <summary>
''' Adds no members; it re-exposes the inherited administration Postoffice type.
''' </summary>
Public Class Postoffice
    Inherits CylaTia.Administration.Postoffice

End Class
