''' <summary>
''' Adds no members; it re-exposes the inherited administration POPRetriever type.
''' </summary>
Public Class POPRetriever
    Inherits CylaTia.Administration.POPRetriever


End Class
