''' <summary>
''' Holds one tree node: display values that callers set and read back, and tree-position values
''' filled in by ASPNodes.Add. Add sets Parent, Relative, Level and Children through the Friend
''' setters, keeps Index and ReIndex equal to the node's 1-based place in the collection, and gives
''' LastNode to the node it adds. Unload clears only the parent link, and ASPNodes.Unload calls it
''' on each node before dropping the collection.
''' </summary>
Public Class ASPNode

    ''' <summary>
    ''' The node keeps an empty key as given, but Add passes it to the collection as Nothing, so
    ''' such a node is reachable only by position.
    ''' </summary>
    Private m_Key As String
    ''' <summary>
    ''' Text through m_ForeColor, and the flags down to m_Expanded, are only stored and returned
    ''' here; this class derives nothing from them.
    ''' </summary>
    Private m_Text As String
    Private m_Image As String
    Private m_ExpandedImage As String
    Private m_URL As String
    Private m_Target As String
    Private m_ToolTipText As String
    Private m_DHTML As String
    Private m_CheckBoxDHTML As String
    Private m_CSS_Class As String
    Private m_ForeColor As String
    Private m_Bold As Boolean
    Private m_Checked As Boolean
    Private m_HasCheckBox As Boolean
    Private m_Expanded As Boolean
    ''' <summary>
    ''' Add raises it by one for each child attached to this node, so it counts direct children, not
    ''' the whole subtree.
    ''' </summary>
    Private m_Children As Integer
    ''' <summary>
    ''' 0 for a root, as Integer's default, and the parent's Level + 1 for a child; Add compares
    ''' levels to find where a subtree ends.
    ''' </summary>
    Private m_Level As Integer
    ''' <summary>
    ''' Nothing for a root; Add compares it by reference to pick out siblings when it moves
    ''' LastNode.
    ''' </summary>
    Private m_Parent As ASPNode
    ''' <summary>
    ''' The parent's key, or empty for a root; Add sets it together with m_Parent.
    ''' </summary>
    Private m_Relative As String
    ''' <summary>
    ''' Add places a child after its relative's subtree and a root at the end, so the flagged node
    ''' is the last sibling in display order.
    ''' </summary>
    Private m_LastNode As Boolean
    ''' <summary>
    ''' Add reads the relative's Index as a collection position, so it must match the node's real
    ''' place: a child of A added to A(1), A's child B(2), root C(3) goes in at 3, and C is
    ''' renumbered to 4.
    ''' </summary>
    Private m_Index As Integer
    ''' <summary>
    ''' Add writes it with the same value as m_Index whenever it renumbers a node.
    ''' </summary>
    Private m_ReIndex As Integer
    Private m_FullPath As String
    Private m_URLNavigateTree As Boolean
    Private m_URLKeepTreeState As Boolean
    Private m_IsInQueryString As Boolean

    Public Property Key() As String
        Get
            Key = m_Key
        End Get
        Set(ByVal Value As String)
            m_Key = Value
        End Set
    End Property

    Public Property Text() As String
        Get
            Text = m_Text
        End Get
        Set(ByVal Value As String)
            m_Text = Value
        End Set
    End Property

    Public Property Image() As String
        Get
            Image = m_Image
        End Get
        Set(ByVal Value As String)
            m_Image = Value
        End Set
    End Property

    Public Property ExpandedImage() As String
        Get
            ExpandedImage = m_ExpandedImage
        End Get
        Set(ByVal Value As String)
            m_ExpandedImage = Value
        End Set
    End Property

    Public Property URL() As String
        Get
            URL = m_URL
        End Get
        Set(ByVal Value As String)
            m_URL = Value
        End Set
    End Property

    Public Property Target() As String
        Get
            Target = m_Target
        End Get
        Set(ByVal Value As String)
            m_Target = Value
        End Set
    End Property

    Public Property ToolTipText() As String
        Get
            ToolTipText = m_ToolTipText
        End Get
        Set(ByVal Value As String)
            m_ToolTipText = Value
        End Set
    End Property

    Public Property DHTML() As String
        Get
            DHTML = m_DHTML
        End Get
        Set(ByVal Value As String)
            m_DHTML = Value
        End Set
    End Property

    Public Property CheckBoxDHTML() As String
        Get
            CheckBoxDHTML = m_CheckBoxDHTML
        End Get
        Set(ByVal Value As String)
            m_CheckBoxDHTML = Value
        End Set
    End Property

    Public Property CSS_Class() As String
        Get
            CSS_Class = m_CSS_Class
        End Get
        Set(ByVal Value As String)
            m_CSS_Class = Value
        End Set
    End Property

    Public Property ForeColor() As String
        Get
            ForeColor = m_ForeColor
        End Get
        Set(ByVal Value As String)
            m_ForeColor = Value
        End Set
    End Property

    Public Property Bold() As Boolean
        Get
            Bold = m_Bold
        End Get
        Set(ByVal Value As Boolean)
            m_Bold = Value
        End Set
    End Property

    Public Property Checked() As Boolean
        Get
            Checked = m_Checked
        End Get
        Set(ByVal Value As Boolean)
            m_Checked = Value
        End Set
    End Property

    Public Property HasCheckBox() As Boolean
        Get
            HasCheckBox = m_HasCheckBox
        End Get
        Set(ByVal Value As Boolean)
            m_HasCheckBox = Value
        End Set
    End Property

    Public Property Expanded() As Boolean
        Get
            Expanded = m_Expanded
        End Get
        Set(ByVal Value As Boolean)
            m_Expanded = Value
        End Set
    End Property

    Public Property Children() As Integer
        Get
            Children = m_Children
        End Get
        Friend Set(ByVal Value As Integer)
            m_Children = Value
        End Set
    End Property

    Public Property Level() As Integer
        Get
            Level = m_Level
        End Get
        Friend Set(ByVal Value As Integer)
            m_Level = Value
        End Set
    End Property

    Public Property Parent() As ASPNode
        Get
            Parent = m_Parent
        End Get
        Friend Set(ByVal Value As ASPNode)
            m_Parent = Value
        End Set
    End Property

    Public Property Relative() As String
        Get
            Relative = m_Relative
        End Get
        Friend Set(ByVal Value As String)
            m_Relative = Value
        End Set
    End Property

    Public Property LastNode() As Boolean
        Get
            LastNode = m_LastNode
        End Get
        Set(ByVal Value As Boolean)
            m_LastNode = Value
        End Set
    End Property

    Public Property Index() As Integer
        Get
            Index = m_Index
        End Get
        Set(ByVal Value As Integer)
            m_Index = Value
        End Set
    End Property

    Public Property ReIndex() As Integer
        Get
            ReIndex = m_ReIndex
        End Get
        Set(ByVal Value As Integer)
            m_ReIndex = Value
        End Set
    End Property

    Public Property FullPath() As String
        Get
            FullPath = m_FullPath
        End Get
        Set(ByVal Value As String)
            m_FullPath = Value
        End Set
    End Property

    Public Property URLNavigateTree() As Boolean
        Get
            URLNavigateTree = m_URLNavigateTree
        End Get
        Set(ByVal Value As Boolean)
            m_URLNavigateTree = Value
        End Set
    End Property

    Public Property URLKeepTreeState() As Boolean
        Get
            URLKeepTreeState = m_URLKeepTreeState
        End Get
        Set(ByVal Value As Boolean)
            m_URLKeepTreeState = Value
        End Set
    End Property

    Public Property IsInQueryString() As Boolean
        Get
            IsInQueryString = m_IsInQueryString
        End Get
        Set(ByVal Value As Boolean)
            m_IsInQueryString = Value
        End Set
    End Property

    Public Sub Unload()
        m_Parent = Nothing
    End Sub

End Class
