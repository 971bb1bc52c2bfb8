''' <summary>
''' Keeps a tree's nodes in one Collection in display order, each node followed by its subtree. Add
''' finds where a node goes, fills in its tree fields and renumbers the nodes after it; Unload
''' detaches every node and starts an empty tree.
''' </summary>
Public Class ASPNodes
    Implements IEnumerable

    Private m_Nodes As Collection
    ''' <summary>
    ''' Deepest Level added; 0 for an empty tree.
    ''' </summary>
    Private m_LastLevel As Integer

    Public ReadOnly Property Count() As Integer
        Get
            Count = m_Nodes.Count
        End Get
    End Property

    ' 1-based index, or key; a key not in the tree gives Nothing
    Default Public ReadOnly Property Item(ByVal IndexOrKey As Object) As ASPNode
        Get
            If TypeOf IndexOrKey Is String Then
                If m_Nodes.Contains(IndexOrKey) Then
                    Item = m_Nodes(IndexOrKey)
                End If
            Else
                ' Other values go to the Collection as positions.
                Item = m_Nodes(IndexOrKey)
            End If
        End Get
    End Property

    Public ReadOnly Property LastLevel() As Integer
        Get
            LastLevel = m_LastLevel
        End Get
    End Property

    ' A root node when Relative is empty, else a child of the node keyed Relative. The nodes stay in
    ' display order: a node is followed by its subtree, so a new child goes after its relative's subtree.
    Public Function Add(Optional ByVal Relative As String = "", Optional ByVal Relationship As ASPTreeView.ASPCCTreeRelationship = ASPTreeView.ASPCCTreeRelationship.tvwChild, Optional ByVal Key As String = "", Optional ByVal Text As String = "", Optional ByVal Image As String = "", Optional ByVal ExpandedImage As String = "") As ASPNode
        Dim oNode As ASPNode
        Dim oRelative As ASPNode
        Dim tmpNode As ASPNode
        Dim Position As Integer
        Dim i As Integer
        oNode = New ASPNode
        oNode.Key = Key
        oNode.Text = Text
        oNode.Image = Image
        oNode.ExpandedImage = ExpandedImage
        oNode.Relative = ""
        If Relative <> "" Then
            ' A Relative not in the collection makes this throw before anything changes.
            oRelative = m_Nodes(Relative)
            oNode.Parent = oRelative
            oNode.Relative = oRelative.Key
            oNode.Level = oRelative.Level + 1
            oRelative.Children = oRelative.Children + 1
            ' Position ends on the last node of the relative's subtree, or on the relative when it
            ' has none: A(1), A's child B(2), root C(3) gives 2 for a new child of A.
            Position = oRelative.Index
            Do While Position < m_Nodes.Count
                If m_Nodes(Position + 1).Level <= oRelative.Level Then Exit Do
                Position = Position + 1
            Loop
        Else
            Position = m_Nodes.Count
        End If
        ' Clears LastNode on the new node's siblings, or on all roots when Relative is empty.
        For Each tmpNode In m_Nodes
            If tmpNode.Parent Is oNode.Parent Then tmpNode.LastNode = False
        Next
        oNode.LastNode = True
        ' Collection rejects a duplicate key but takes any number of Nothing keys.
        If Key = "" Then Key = Nothing
        If Position = m_Nodes.Count Then
            m_Nodes.Add(oNode, Key)
        Else
            m_Nodes.Add(oNode, Key, After:=Position)
        End If
        ' Each node from the new one on has moved one place, so its Index and ReIndex are
        ' rewritten.
        For i = Position + 1 To m_Nodes.Count
            m_Nodes(i).Index = i
            m_Nodes(i).ReIndex = i
        Next
        If oNode.Level > m_LastLevel Then m_LastLevel = oNode.Level
        Add = oNode
    End Function

    Public Function GetNodes() As IEnumerable
        GetNodes = m_Nodes
    End Function

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        GetEnumerator = m_Nodes.GetEnumerator()
    End Function

    ''' <summary>
    ''' Clears each node's parent link before dropping the collection.
    ''' </summary>
    Public Sub Unload()
        Dim tmpNode As ASPNode
        For Each tmpNode In m_Nodes
            tmpNode.Unload()
        Next
        m_Nodes = New Collection
        m_LastLevel = 0
    End Sub

    Public Sub New()
        m_Nodes = New Collection
    End Sub

End Class
