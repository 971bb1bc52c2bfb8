Public Class ASPNodes
    Implements IEnumerable

    Private m_Nodes As New Collection

    Public ReadOnly Property Count() As Integer
        Get
            Count = m_Nodes.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal IndexOrKey As Object) As ASPNode
        Get
            Item = m_Nodes(IndexOrKey)
        End Get
    End Property

    Public Function GetNodes() As IEnumerable
        GetNodes = m_Nodes
    End Function

    Public ReadOnly Property LastLevel() As Integer
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        GetEnumerator = GetNodes().GetEnumerator()
    End Function

    Public Sub Unload()
        m_Nodes = New Collection
    End Sub
End Class
