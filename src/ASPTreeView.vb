''' <summary>
''' Renders a list of nodes as HTML tree markup for a web page and keeps the tree's state in the
''' query string and the posted form: which nodes are expanded, which node is selected, and which
''' checkboxes are ticked. Callers pass in the request and response through RunWithinCOM, fill
''' Nodes, set the display properties, then call Show. Show reads the page URL, the user agent and
''' three query parameters, settles each node's Expanded flag and the selected node, lets
''' RenderIntialise build the shared m_QueryString, and passes each visible node to RenderNode.
''' RenderNode picks helpers by Style; they fill three ByRef strings that Show joins into one line,
''' which is either written to the response or collected in m_Source. ViewSource returns that
''' collected markup instead of writing it.
''' </summary>
Public Class ASPTreeView

    Public Enum ASPCCTreeRelationship
        tvwChild = 4
    End Enum

    ''' <summary>
    ''' Values 0 to 7 choose the helper chain in RenderNode. Values 0 and 1 use plain bullet
    ''' indentation, 2 and 3 use plus and minus images, and 4 to 7 use tree-line images. Odd values
    ''' also draw the node picture. Only 6 and 7 make the tree-line joint of a parent a clickable
    ''' expander; 4 and 5 draw it as a plain image.
    ''' </summary>
    Public Enum ASPCCTreeStyle
        tvwTextOnly = 0
        tvwPictureText = 1
        tvwPlusMinusText = 2
        tvwPlusPictureText = 3
        tvwTreelinesText = 4
        tvwTreelinesPictureText = 5
        tvwTreelinesPlusMinusText = 6
        tvwTreelinesPlusMinusPictureText = 7
    End Enum

    ''' <summary>
    ''' With tvwRootLines, level-0 nodes get their own expander or line column. With tvwTreeLines,
    ''' lines start at level 1. Show switches tvwTreeLines to tvwRootLines for styles 0 and 1.
    ''' </summary>
    Public Enum ASPCCTreeLineStyle
        tvwTreeLines = 0
        tvwRootLines = 1
    End Enum

    ''' <summary>
    ''' Created on first use by the Nodes getter. Show and the render helpers index it both by
    ''' 1-based position and by key string, for example m_Nodes(ComponentName) and
    ''' m_Nodes(tmpNode.Relative).
    ''' </summary>
    Private m_Nodes As ASPNodes
    ''' <summary>
    ''' Set by Show from the request, or from a default. RenderIntialise, the multi-expand pass and
    ''' the FullPath build all read it, so it must be set before they run.
    ''' </summary>
    Private m_SelectedNode As ASPNode
    ''' <summary>
    ''' Holds only the page file name, cut from the request URL by Show. Every expander and
    ''' selection link starts with it, which keeps those links relative to the current page.
    ''' </summary>
    Private m_URL As String
    Private m_ImagePath As String
    ''' <summary>
    ''' Placed between ancestor texts when Show builds FullPath for the selected node.
    ''' </summary>
    Private m_PathSeparator As String
    Private m_LicenseKey As String
    Private m_AutoScroll As Boolean
    Private m_Class As String
    ''' <summary>
    ''' Class attribute text for the node being rendered. Show resets it for each node, and the
    ''' anchor-building helpers copy it into their tags.
    ''' </summary>
    Private m_ReClass As String
    Private m_SingleSelect As Boolean
    Private m_Style As ASPCCTreeStyle
    ''' <summary>
    ''' m_LineStyle is the working value, which Show may switch to root lines for styles 0 and 1.
    ''' m_IsLineStyle keeps the caller's choice, and the LineStyle getter returns that.
    ''' </summary>
    Private m_LineStyle As ASPCCTreeLineStyle
    Private m_IsLineStyle As ASPCCTreeLineStyle
    ''' <summary>
    ''' When True, Show appends markup to m_Source instead of writing it to the response. ViewSource
    ''' sets it, and the up-level client tree path forces it on inside Show.
    ''' </summary>
    Private m_ViewSource As Boolean
    ''' <summary>
    ''' Markup buffer filled in collecting mode. ViewSource returns it, and a direct Show on the
    ''' up-level path writes it to the response in one piece at the end.
    ''' </summary>
    Private m_Source As String
    ''' <summary>
    ''' Built by RenderIntialise on each Show. It is either empty or starts with "?", and it carries
    ''' the expanded-key list followed by the user pairs. Render helpers place it directly after
    ''' m_URL in every generated link.
    ''' </summary>
    Private m_QueryString As String
    ''' <summary>
    ''' Extra name=value pairs, joined by "&amp;", gathered from the QueryString property and from
    ''' KeepComponent. They are carried into every generated link and into the state suffix that is
    ''' added to node URLs.
    ''' </summary>
    Private m_UserQueryString As String
    ''' <summary>
    ''' Names the three query parameters. The ID itself holds the comma list of expanded keys, "s"
    ''' plus the ID holds the selected key, and the ID plus "Exp" holds the Y or N toggle. Show
    ''' turns an empty ID into "Node".
    ''' </summary>
    Private m_ComponentID As String
    ''' <summary>
    ''' Attribute template for expander anchors. #TVK# and #TV# become the node key, #TVI# becomes
    ''' its index, #PAGE# becomes the page file name, and #QUERYSTRING# becomes the query part the
    ''' link's HREF would carry.
    ''' </summary>
    Private m_NavDHTML As String
    ''' <summary>
    ''' When True, expander anchors get no HREF, so only the NavDHTML attributes handle the click.
    ''' </summary>
    Private m_ForceNavDHTML As Boolean
    Private m_CheckBoxes As Boolean
    ''' <summary>
    ''' The caller's request for a client-side tree: every node is emitted and nested in DIVs that
    ''' an ExpCol script call shows or hides. Show clears this flag when the browser check fails,
    ''' and the cleared value stays for later calls.
    ''' </summary>
    Private m_UpLevelClientTree As Boolean
    Private m_CancelBrowserChecks As Boolean
    ''' <summary>
    ''' True only while ViewSource runs. It makes Show keep the wrapper DIVs already in m_Source and
    ''' skip the final write to the response.
    ''' </summary>
    Private m_WasViewSource As Boolean
    ''' <summary>
    ''' Inline style text placed on the tv_pos wrapper DIV.
    ''' </summary>
    Private m_Position As String
    Private m_Visible As Boolean
    ''' <summary>
    ''' Comma-terminated keys collected by Show, with at most one key per parent. RenderIntialise
    ''' adds the parents of these keys to the expanded list, so links on a first request keep those
    ''' branches open.
    ''' </summary>
    Private m_InitialExpandQuery As String
    Private m_ExpandAll As Boolean
    ''' <summary>
    ''' Late-bound request and response objects, supplied by RunWithinCOM and released by OnEndPage
    ''' or Unload. Show, SelectedItem, KeepComponent and the checkbox helpers all read Request, so
    ''' none of them can run until it is set.
    ''' </summary>
    Private Response As Object
    Private Request As Object

    ''' <summary>
    ''' Opens every node, but only on a request that names no selected node. Once the request
    ''' carries a selection, Show clears the initial Expanded flags and this setting has no effect.
    ''' </summary>
    Public Property ExpandAll() As Boolean
        Get
            ExpandAll = m_ExpandAll
        End Get
        Set(ByVal Value As Boolean)
            m_ExpandAll = Value
        End Set
    End Property

    Public Property Position() As String
        Get
            Position = m_Position
        End Get
        Set(ByVal Value As String)
            m_Position = Value
        End Set
    End Property

    Public Property Visible() As Boolean
        Get
            Visible = m_Visible
        End Get
        Set(ByVal Value As Boolean)
            m_Visible = Value
        End Set
    End Property

    Public Property CancelBrowserChecks() As Boolean
        Get
            CancelBrowserChecks = m_CancelBrowserChecks
        End Get
        Set(ByVal Value As Boolean)
            m_CancelBrowserChecks = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting True only asks for the client-side tree. Unless CancelBrowserChecks is set, Show may
    ''' turn it back to False after the user-agent test, and the getter then reports False.
    ''' </summary>
    Public Property UpLevelClientTree() As Boolean
        Get
            UpLevelClientTree = m_UpLevelClientTree
        End Get
        Set(ByVal Value As Boolean)
            m_UpLevelClientTree = Value
        End Set
    End Property

    ''' <summary>
    ''' When True, each node gets a checkbox named tv_chk_node_ plus its index. The checkbox's state
    ''' on later posts comes from the form value, or from the node's Checked value when the tree's
    ''' hidden field was not posted.
    ''' </summary>
    Public Property CheckBoxes() As Boolean
        Get
            CheckBoxes = m_CheckBoxes
        End Get
        Set(ByVal Value As Boolean)
            m_CheckBoxes = Value
        End Set
    End Property

    Public Property NavDHTML() As String
        Get
            NavDHTML = m_NavDHTML
        End Get
        Set(ByVal Value As String)
            m_NavDHTML = Value
        End Set
    End Property

    Public Property ForceNavDHTML() As Boolean
        Get
            ForceNavDHTML = m_ForceNavDHTML
        End Get
        Set(ByVal Value As Boolean)
            m_ForceNavDHTML = Value
        End Set
    End Property

    Public Property ComponentID() As String
        Get
            ComponentID = m_ComponentID
        End Get
        Set(ByVal Value As String)
            m_ComponentID = Value
        End Set
    End Property

    ''' <summary>
    ''' When True, only the selected path stays open. Show skips reopening the listed keys, and
    ''' RenderIntialise leaves the expanded list out of links, so m_QueryString then carries only
    ''' the user pairs.
    ''' </summary>
    Public Property SingleSelect() As Boolean
        Get
            SingleSelect = m_SingleSelect
        End Get
        Set(ByVal Value As Boolean)
            m_SingleSelect = Value
        End Set
    End Property

    Public Property PathSeparator() As String
        Get
            PathSeparator = m_PathSeparator
        End Get
        Set(ByVal Value As String)
            m_PathSeparator = Value
        End Set
    End Property

    ''' <summary>
    ''' Write-only and cumulative: each non-blank value is appended after an "&amp;", so setting
    ''' "a=1" and then "b=2" leaves "&amp;a=1&amp;b=2". Setting it again adds pairs rather than
    ''' replacing them.
    ''' </summary>
    Public WriteOnly Property QueryString() As String
        Set(ByVal Value As String)
            If Trim(Value) <> "" Then
                m_UserQueryString = m_UserQueryString & "&" & Value
            End If
        End Set
    End Property

    Public Property LicenseKey() As String
        Get
            LicenseKey = m_LicenseKey
        End Get
        Set(ByVal Value As String)
            m_LicenseKey = Value
        End Set
    End Property

    Public Property AutoScrolling() As Boolean
        Get
            AutoScrolling = m_AutoScroll
        End Get
        Set(ByVal Value As Boolean)
            m_AutoScroll = Value
        End Set
    End Property

    ''' <summary>
    ''' Adds a trailing slash so image file names can be appended directly: "images" becomes
    ''' "images/". An empty path stays empty, and image names then resolve relative to the page.
    ''' </summary>
    Public Property ImagePath() As String
        Get
            ImagePath = m_ImagePath
        End Get
        Set(ByVal Value As String)
            m_ImagePath = Value
            If Len(m_ImagePath) > 0 Then
                If Right(m_ImagePath, 1) <> "/" Then
                    m_ImagePath = m_ImagePath & "/"
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Default class for node anchors and text. A node's own CSS_Class replaces it for that node
    ''' only.
    ''' </summary>
    Public Property CSS_Class() As String
        Get
            CSS_Class = m_Class
        End Get
        Set(ByVal Value As String)
            m_Class = Value
        End Set
    End Property

    Public Property Style() As ASPCCTreeStyle
        Get
            Style = m_Style
        End Get
        Set(ByVal Value As ASPCCTreeStyle)
            m_Style = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the caller's choice from m_IsLineStyle, so callers never see Show's switch of
    ''' m_LineStyle to root lines.
    ''' </summary>
    Public Property LineStyle() As ASPCCTreeLineStyle
        Get
            LineStyle = m_IsLineStyle
        End Get
        Set(ByVal Value As ASPCCTreeLineStyle)
            m_LineStyle = Value
            m_IsLineStyle = m_LineStyle
        End Set
    End Property

    ''' <summary>
    ''' The getter creates an empty collection on first use, so nodes can be added through it with
    ''' no setup. The setter takes a whole collection and clears Expanded, LastNode and FullPath on
    ''' every node. Show derives these from the request, RenderTextTreeLines sets LastNode itself,
    ''' and FullPath is built by prepending to its current value.
    ''' </summary>
    Public Property Nodes()
        Get
            If m_Nodes Is Nothing Then
                m_Nodes = New ASPNodes
            End If
            Nodes = m_Nodes
        End Get
        Set(ByVal Value)
            Dim i As Integer
            m_Nodes = Value
            For i = 1 To m_Nodes.Count
                m_Nodes(i).Expanded = False
                m_Nodes(i).LastNode = False
                m_Nodes(i).FullPath = ""
            Next
        End Set
    End Property

    ''' <summary>
    ''' Until Show has chosen a node, this looks one up the same way Show does. It uses the key in
    ''' "s" plus the ID ("sNode" for an empty ID), or the first node when that parameter is empty.
    ''' Under Resume Next a failed lookup leaves the result Nothing. The result is not stored, and
    ''' Nothing is returned while Nodes was never created.
    ''' </summary>
    Public ReadOnly Property SelectedItem() As ASPNode
        Get
            Dim ComponentName As String
            Dim LastSelectedItem As String
            On Error Resume Next
            If m_SelectedNode Is Nothing Then
                If Not m_Nodes Is Nothing Then
                    ComponentName = m_ComponentID
                    If ComponentName = "" Then ComponentName = "Node"
                    LastSelectedItem = Request.QueryString("s" & ComponentName)
                    If LastSelectedItem <> "" Then
                        SelectedItem = m_Nodes(LastSelectedItem)
                    Else
                        SelectedItem = m_Nodes(1)
                    End If
                End If
            Else
                SelectedItem = m_SelectedNode
            End If
        End Get
    End Property

    ''' <summary>
    ''' Releases the request and response at the end of a page. Show needs RunWithinCOM to supply
    ''' them again before it can run.
    ''' </summary>
    Public Sub OnEndPage()
        Response = Nothing
        Request = Nothing
    End Sub

    ''' <summary>
    ''' Runs a full Show in collecting mode and returns the markup instead of writing it. Clearing
    ''' both flags afterwards also undoes Show's own switch of m_ViewSource to True on the up-level
    ''' path. Show changes node URLs in place, so a ViewSource followed by a Show on the same nodes
    ''' adds the state suffix twice.
    ''' </summary>
    Public Function ViewSource() As String
        m_ViewSource = True
        m_WasViewSource = True
        Show()
        ViewSource = m_Source
        m_ViewSource = False
        m_WasViewSource = False
    End Function


    ''' <summary>
    ''' Writes the whole tree for the current request and returns 1. The steps run in a fixed order:
    ''' wrapper DIVs, page name and browser check, reading the state parameters, per-node expansion
    ''' and selection, the multi-expand pass, RenderIntialise, then one RenderNode per visible node.
    ''' Later steps read what earlier ones set, such as ReIndex, m_SelectedNode and m_QueryString.
    ''' The default selection reads node 1.
    ''' </summary>
    Public Function Show() As Integer
        Dim SelectedList
        Dim Query As String
        Dim bTreeLine As Boolean, IsUpLevel As Boolean, ExitFor As Boolean
        Dim IEVersion#
        Dim URLLen As Integer, URLFilePos As Integer, FileLen As Integer
        Dim ComponentName As String
        Dim tmpHrefStart As String, tmpHrefEnd As String, tmpImage As String, qs As String
        Dim tmpSource As String, tmpHref As String
        Dim tmpNode As ASPNode
        Dim LastNode As ASPNode
        Dim NodeXRef As Integer
        Dim i As Integer
        Dim tmpStyle As String, tmpKey As String, tmpExpCol As String
        Dim tmpQueryString As String
        ' In collecting mode the wrapper DIVs start m_Source; otherwise they go straight to the
        ' response. Visible=False hides the whole tree with display:none while still emitting it.
        If m_ViewSource Then
            If m_Visible = False Then
                m_Source = "<div id=tv_vis style=""display:none"">"
            Else
                m_Source = "<div id=tv_vis >"
            End If
            ' m_Position is copied verbatim into the style attribute: "position:absolute;top:10px"
            ' gives <div id=tv_pos style="position:absolute;top:10px">.
            If m_Position <> "" Then
                m_Source = m_Source & "<div id=tv_pos style=""" & m_Position & """>"
            Else
                m_Source = m_Source & "<div id=tv_pos >"
            End If
        Else
            If m_Visible = False Then
                Response.Write("<div id=tv_vis style=""display:none"">")
            Else
                Response.Write("<div id=tv_vis >")
            End If
            If m_Position <> "" Then
                Response.Write("<div id=tv_pos style=""" & m_Position & """>")
            Else
                Response.Write("<div id=tv_pos >")
            End If
        End If
        ' Scans back to the last "/" and keeps only the text after it, so links stay relative to
        ' the current page: "/app/tree.aspx" gives "tree.aspx". A URL without any "/" is used
        ' whole.
        m_URL = Request.ServerVariables("URL")
        URLLen = Len(m_URL)
        For URLFilePos = URLLen To 1 Step -1
            If Mid(m_URL, URLFilePos, 1) = "/" Then
                m_URL = Right(m_URL, Len(m_URL) - URLFilePos)
                Exit For
            End If
        Next

        ' From here on, a runtime error resumes at the next statement until the multi-select pass
        ' switches handling off. A failed parse or lookup therefore leaves its variable at the
        ' previous value instead of stopping the render.
        On Error Resume Next
        ' The up-level tree is kept only for agents that pass these tests. With
        ' CancelBrowserChecks set, the caller's UpLevelClientTree value is used unchanged.
        If m_CancelBrowserChecks = False Then
            If m_UpLevelClientTree Then
                ' Reads the single character after "Opera" plus one separator: "Opera/9.80" gives
                ' 9 and keeps the up-level tree, while "Opera/7.5" gives 7 and clears it. If
                ' Double.Parse raises, IEVersion stays 0, so the next test clears the tree.
                URLFilePos = InStr(1, Request.ServerVariables("HTTP_USER_AGENT"), "Opera")
                If URLFilePos Then
                    IEVersion# = Double.Parse(Mid(Request.ServerVariables("HTTP_USER_AGENT"), URLFilePos + Len("Opera") + 1, 1))
                    If IEVersion# < 8 Then
                        m_UpLevelClientTree = False
                    End If
                Else
                    ' Takes three characters after "Firefox/". "Firefox/1.0.7" reads 1.0, which is
                    ' below 1.5, so the up-level tree is cleared; "Firefox/3.6" reads 3.6 and
                    ' keeps it.
                    If InStr(1, Request.ServerVariables("HTTP_USER_AGENT"), "Firefox/") Then
                        URLFilePos = InStr(1, Request.ServerVariables("HTTP_USER_AGENT"), "Firefox/")
                        IEVersion# = Double.Parse(Mid(Request.ServerVariables("HTTP_USER_AGENT"), URLFilePos + Len("Firefox/"), 3))
                        If IEVersion# < 1.5 Then
                            m_UpLevelClientTree = False
                        End If
                    Else
                        ' An agent naming MSIE 6 or MSIE 5 keeps the tree. For other MSIE agents,
                        ' Val reads the number after "MSIE " up to the first non-numeric
                        ' character: "MSIE 4.01;" gives 4.01, stored as 4, which clears the tree,
                        ' while "MSIE 7.0" gives 7 and keeps it. An agent with none of Opera,
                        ' Firefox or MSIE clears it.
                        URLFilePos = InStr(1, Request.ServerVariables("HTTP_USER_AGENT"), "MSIE 6")
                        If URLFilePos = 0 Then
                            URLFilePos = InStr(1, Request.ServerVariables("HTTP_USER_AGENT"), "MSIE 5")
                            If URLFilePos = 0 Then
                                URLFilePos = InStr(1, Request.ServerVariables("HTTP_USER_AGENT"), "MSIE")
                                If URLFilePos = 0 Then
                                    m_UpLevelClientTree = False
                                Else
                                    If IsNumeric(Mid(Request.ServerVariables("HTTP_USER_AGENT"), URLFilePos + 5, 1)) Then
                                        URLFilePos = Val(Mid(Request.ServerVariables("HTTP_USER_AGENT"), URLFilePos + 5))
                                        If URLFilePos < 5 Then
                                            m_UpLevelClientTree = False
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If

        ' An empty ID becomes "Node" and leaves the Exp parameter unprefixed, so the default tree
        ' uses "Node", "sNode" and "Exp". An ID such as "Menu" uses "Menu", "sMenu" and "MenuExp".
        If m_ComponentID = "" Then
            m_ComponentID = "Node"
            tmpStyle = ""
        Else
            tmpStyle = m_ComponentID
        End If

        ' Styles 0 and 1 draw no line images, so tree lines become root lines. RenderTextBullet
        ' then also indents level-1 nodes by 16 pixels.
        If m_LineStyle = ASPCCTreeLineStyle.tvwTreeLines And (m_Style = ASPCCTreeStyle.tvwTextOnly Or m_Style = ASPCCTreeStyle.tvwPictureText) Then
            m_LineStyle = ASPCCTreeLineStyle.tvwRootLines
        End If

        ' ComponentName is the selected key, Query is the comma list of expanded keys, and
        ' tmpExpCol is the "Y" or "N" sent by the last expander click. A missing parameter gives
        ' an empty value, and the tests below treat it as no selection or no toggle.
        ComponentName = Request.QueryString("s" & m_ComponentID)
        Query = Request.QueryString(m_ComponentID)
        tmpExpCol = Request.QueryString(tmpStyle & "Exp")
        ' Rebuilds the current state as a suffix for node URLs that keep tree state. With the
        ' default ID, Query "a,b", user pairs "&x=1", selected "c" and toggle "Y", it reads
        ' "Node=a%2cb&x=1&sNode=c&Exp=Y". Without user pairs, the "&" goes before "sNode" instead,
        ' giving "Node=a%2cb&sNode=c&Exp=Y".
        tmpQueryString = m_ComponentID & "=" & System.Web.HttpUtility.UrlEncode(Query)
        If Left(m_UserQueryString, 1) <> "&" Then
            tmpQueryString = tmpQueryString & "&"
        End If
        tmpQueryString = tmpQueryString & m_UserQueryString
        If m_UserQueryString = "" Then
            tmpQueryString = tmpQueryString & "s" & m_ComponentID & "=" & System.Web.HttpUtility.UrlEncode(ComponentName)
        Else
            tmpQueryString = tmpQueryString & "&s" & m_ComponentID & "=" & System.Web.HttpUtility.UrlEncode(ComponentName)
        End If
        tmpQueryString = tmpQueryString & "&" & tmpStyle & "Exp=" & System.Web.HttpUtility.UrlEncode(tmpExpCol)
        ' Each node gets its collection position as ReIndex and Index. The render helpers use
        ' ReIndex for element ids and check boxes, and find the next node as ReIndex + 1, so this
        ' numbering must be in place before rendering.
        For i = 1 To m_Nodes.Count
            m_Nodes(i).ReIndex = i
            m_Nodes(i).Index = i
            ' A URL that keeps tree state gets the suffix after "?", or after "&" if it already
            ' has a query: "page.aspx" becomes "page.aspx?Node=...". For nodes that navigate the
            ' tree only leaves are changed, because the render loop replaces a parent's URL with
            ' an expander link. The URL is changed in place, so every Show appends the suffix
            ' again.
            If Not m_Nodes(i).URLNavigateTree Then
                If m_Nodes(i).URLKeepTreeState Then
                    If m_Nodes(i).URL <> "" Then
                        NodeXRef = InStr(1, m_Nodes(i).URL, "?")
                        If NodeXRef = 0 Then
                            m_Nodes(i).URL = m_Nodes(i).URL & "?"
                        Else
                            m_Nodes(i).URL = m_Nodes(i).URL & "&"
                        End If
                        m_Nodes(i).URL = m_Nodes(i).URL & tmpQueryString
                    End If
                End If
            Else
                If m_Nodes(i).URLKeepTreeState Then
                    If m_Nodes(i).Children = 0 Then
                        If m_Nodes(i).URL <> "" Then
                            NodeXRef = InStr(1, m_Nodes(i).URL, "?")
                            If NodeXRef = 0 Then
                                m_Nodes(i).URL = m_Nodes(i).URL & "?"
                            Else
                                m_Nodes(i).URL = m_Nodes(i).URL & "&"
                            End If
                            m_Nodes(i).URL = m_Nodes(i).URL & tmpQueryString
                        End If
                    End If
                End If
            End If
            ' When the request names a selected node, initial Expanded flags are cleared so the
            ' request alone decides. Without a selection, ExpandAll opens every node, and one key
            ' per parent goes into m_InitialExpandQuery. Under ExpandAll that key comes from the
            ' deepest level only; otherwise it comes from any expanded node that has a parent.
            ' IsInQueryString on the parent stops a second sibling from being recorded.
            If m_Nodes(i).Expanded Or m_ExpandAll Then
                If Len(ComponentName) Then
                    m_Nodes(i).Expanded = False
                Else
                    If m_ExpandAll Then
                        m_Nodes(i).Expanded = True
                        If m_Nodes(i).Level = m_Nodes.LastLevel Then
                            If Not m_Nodes(i).Parent Is Nothing Then
                                If Not m_Nodes(i).Parent.IsInQueryString Then
                                    m_InitialExpandQuery = m_InitialExpandQuery & m_Nodes(i).Key & ","
                                    m_Nodes(i).Parent.IsInQueryString = True
                                End If
                            End If
                        End If
                    Else
                        If Not m_Nodes(i).Parent Is Nothing Then
                            If Not m_Nodes(i).Parent.IsInQueryString Then
                                m_InitialExpandQuery = m_InitialExpandQuery & m_Nodes(i).Key & ","
                                m_Nodes(i).Parent.IsInQueryString = True
                            End If
                        End If
                    End If
                End If
            End If
            ' Runs for the selected node, and, when the request names none, for each node that is
            ' still expanded. With a selection, the step above has cleared every Expanded flag, so
            ' the only node that gets here is the one whose key matches.
            If (Not (Len(ComponentName) = 0) And ComponentName = m_Nodes(i).Key) Or (m_Nodes(i).Expanded) Then
                ' Reached only for the selected node. It opens on Exp=Y and closes on anything
                ' else, including a missing Exp.
                If Not m_Nodes(i).Expanded Then
                    LastNode = m_Nodes(ComponentName)
                    If tmpExpCol = "Y" Then
                        LastNode.Expanded = True
                    Else
                        LastNode.Expanded = False
                    End If
                    m_SelectedNode = LastNode
                Else
                    ' Reached only when the request names no selection. A node whose key differs
                    ' from that empty selection is itself closed, but the climb below opens all
                    ' its ancestors, so an initially expanded node ends up showing its parents
                    ' opened. The first such node that has a parent makes that parent the selected
                    ' node.
                    LastNode = m_Nodes(i)
                    If LastNode.Key <> ComponentName Then
                        LastNode.Expanded = False
                    Else
                        m_SelectedNode = LastNode
                        If tmpExpCol = "N" Then
                            LastNode.Expanded = False
                        End If
                    End If
                    If Not LastNode.Parent Is Nothing Then
                        If m_SelectedNode Is Nothing Then m_SelectedNode = LastNode.Parent
                    End If
                End If
                ' Opens every ancestor of the node. For the selected node it also builds FullPath
                ' by prepending each ancestor's text and the separator: for A > B > C with
                ' separator "\", the path grows "B\", then "A\B\", and finally "A\B\C". This
                ' depends on FullPath starting empty, which the Nodes setter ensures.
                tmpKey = LastNode.Key
                Do While Not LastNode.Parent Is Nothing
                    tmpNode = LastNode.Parent
                    tmpNode.Expanded = True
                    If tmpKey = ComponentName Then
                        m_SelectedNode.FullPath = tmpNode.Text & m_PathSeparator & m_SelectedNode.FullPath
                    End If
                    LastNode = tmpNode
                Loop
                If tmpKey = ComponentName Then
                    m_SelectedNode.FullPath = m_SelectedNode.FullPath & m_SelectedNode.Text
                End If

            End If
        Next
        ' With multiple expansion allowed, every listed key except the selected one is reopened
        ' together with its ancestors. If the selected node is closed, a listed key below it is
        ' skipped, so the collapse holds: with P closed and its child P1 in the list, reopening P1
        ' would reopen P, so P1 is left alone.
        If m_SingleSelect = False Then
            SelectedList = Split(Query, ",")
            For NodeXRef = 0 To UBound(SelectedList)
                ExitFor = False
                If CStr(SelectedList(NodeXRef)) <> ComponentName Then
                    On Error Resume Next
                    ' The lookup runs under Resume Next so a key the collection rejects does not
                    ' stop the render. Error handling goes back to normal once a node is found.
                    LastNode = m_Nodes(SelectedList(NodeXRef))
                    If Not LastNode Is Nothing Then
                        On Error GoTo 0
                        If m_SelectedNode.Expanded = False And (LastNode.Level > m_SelectedNode.Level) Then
                            Do While Not LastNode.Parent Is Nothing
                                If LastNode.Parent.Key = m_SelectedNode.Key Then
                                    ExitFor = True
                                    Exit Do
                                End If
                                LastNode = LastNode.Parent
                            Loop
                        End If
                        If Not ExitFor Then
                            LastNode = m_Nodes(SelectedList(NodeXRef))
                            LastNode.Expanded = True
                            Do While Not LastNode.Parent Is Nothing
                                tmpNode = LastNode.Parent
                                tmpNode.Expanded = True
                                LastNode = tmpNode
                            Loop
                        End If
                    End If
                End If
            Next
        End If
        ' When neither the request nor an expanded node chose a selection, the first node is
        ' selected and its FullPath is just its own text.
        If m_SelectedNode Is Nothing Then
            m_SelectedNode = m_Nodes(1)
            m_SelectedNode.FullPath = m_Nodes(1).Text
        End If
        ' Must come after the selection logic, because RenderIntialise builds the expanded list
        ' from m_SelectedNode and m_InitialExpandQuery.
        RenderIntialise()
        ' The up-level tree is always assembled in m_Source so each line can be rewritten before
        ' it is sent.
        If m_UpLevelClientTree Then m_ViewSource = True
        m_ReClass = "Class=""" & m_Class & """"
        If m_ViewSource Then
            ' Under ViewSource the wrapper DIVs are already in m_Source and are kept. Otherwise
            ' the buffer starts afresh, because the wrappers were written straight to the
            ' response.
            m_Source = IIf(m_WasViewSource, m_Source, "") & "<nobr><span " & m_ReClass & " >"
        Else
            Response.Write("<nobr><span " & m_ReClass & " >")
        End If
        NodeXRef = 0
        LastNode = Nothing
        ' Renders nodes in collection order. NodeXRef counts them from 1 so the up-level leaf
        ' logic can look ahead with m_Nodes(NodeXRef + 1).
        For Each tmpNode In m_Nodes.GetNodes()
            ' A parent that navigates the tree gets a URL that toggles it: Exp=N when open, Exp=Y
            ' when closed. With m_URL "tree.aspx", m_QueryString "?Node=a" and key "k" on an open
            ' node, it becomes "tree.aspx?Node=a&sNode=k&Exp=N".
            If tmpNode.URLNavigateTree Then
                If tmpNode.Children > 0 Then
                    ' The "?" goes into this node's link only; m_URL stays as it is for the next
                    ' node and for the plus/minus links, which add their own.
                    tmpHref = m_URL
                    If Left(m_QueryString, 1) <> "?" Then
                        tmpHref = m_URL & "?"
                    End If
                    If tmpNode.Expanded Then
                        tmpNode.URL = tmpHref & m_QueryString & "&s" & m_ComponentID & "=" & tmpNode.Key & "&" & tmpStyle & "Exp=N"
                    Else
                        tmpNode.URL = tmpHref & m_QueryString & "&s" & m_ComponentID & "=" & tmpNode.Key & "&" & tmpStyle & "Exp=Y"
                    End If
                End If
            End If
            ' A node may override the tree's CSS class. m_ReClass carries the choice into the
            ' anchors that the helpers build for this node.
            If tmpNode.CSS_Class <> "" Then
                m_ReClass = "Class=""" & tmpNode.CSS_Class & """"
            Else
                m_ReClass = "Class=""" & m_Class & """"
            End If
            ' A node's script attributes may contain #TVI#, which is replaced by the node's index
            ' so the script can find the node's elements. The result is stored back on the node,
            ' so later calls find no placeholder left.
            tmpNode.CheckBoxDHTML = Replace(tmpNode.CheckBoxDHTML, "#TVI#", tmpNode.ReIndex)
            tmpNode.DHTML = Replace(tmpNode.DHTML, "#TVI#", tmpNode.ReIndex)
            NodeXRef = NodeXRef + 1
            ' IsUpLevel records whether the node's child DIV starts visible in the up-level
            ' layout.
            If m_UpLevelClientTree Then
                If tmpNode.Expanded Then
                    IsUpLevel = True
                Else
                    IsUpLevel = False
                End If
            End If
            ' A node is drawn when it is a root, is itself expanded, or belongs to the up-level
            ' tree, which emits every node. Otherwise it is drawn only if the node found in the
            ' collection under its Relative value is expanded.
            bTreeLine = tmpNode.Level = 0 Or tmpNode.Expanded Or m_UpLevelClientTree
            If Not bTreeLine Then
                If m_Nodes(tmpNode.Relative).Expanded Then
                    bTreeLine = True
                End If
            End If
            If bTreeLine Then
                tmpHrefStart = ""
                tmpHrefEnd = ""
                qs = ""
                ' RenderNode fills three parts: the lead-in with the opening anchor, the picture,
                ' and the text with its closing tags. Joined with <BR>, they form one line.
                RenderNode(tmpNode, tmpHrefStart, tmpHrefEnd, qs)
                If m_ViewSource Then
                    If m_UpLevelClientTree Then
                        ' In the up-level tree each line is reworked so children sit inside a DIV
                        ' that the browser shows or hides without another request.
                        tmpSource = tmpHrefStart & tmpHrefEnd & qs & "<BR>"
                        If tmpNode.Children > 0 Then
                            ' The first anchor in the line, up to its closing ">", is swapped
                            ' further down for one whose onclick calls ExpCol. The call passes the
                            ' image path, the expander image suffix, both node pictures and the
                            ' key. Replace changes every copy of that tag in the line.
                            FileLen = InStr(1, tmpSource, "<A")
                            URLFilePos = InStr(FileLen, tmpSource, ">")
                            tmpHref = Mid(tmpSource, FileLen, URLFilePos - FileLen + 1)
                            ' The suffix is the text between tv_minus or tv_plus and ".gif". For
                            ' "tv_minusdots.gif" starting at 1, ".gif" is at 13, so Mid takes 13 -
                            ' 8 - 1 = 4 characters from 9, giving "dots". A plain tv_plus.gif
                            ' gives an empty suffix, and "own" is passed when neither image is
                            ' present.
                            FileLen = InStr(1, tmpSource, "tv_minus")
                            If FileLen <> 0 Then
                                URLFilePos = InStr(FileLen, tmpSource, ".gif")
                                tmpImage = Mid(tmpSource, FileLen + 8, URLFilePos - 8 - FileLen)
                            Else
                                FileLen = InStr(1, tmpSource, "tv_plus")
                                If FileLen <> 0 Then
                                    URLFilePos = InStr(FileLen, tmpSource, ".gif")
                                    tmpImage = Mid(tmpSource, FileLen + 7, URLFilePos - 7 - FileLen)
                                Else
                                    tmpImage = "own"
                                End If
                            End If
                            tmpSource = Replace(tmpSource, tmpHref, "<A id=tv_" & tmpNode.ReIndex & " onclick=""ExpCol(this,'" & m_ImagePath & "','" & tmpImage & "','" & tmpNode.Image & "','" & tmpNode.ExpandedImage & "','" & tmpNode.Key & "')"">")

                            ' The <BR> becomes the opening child DIV, hidden unless the node is
                            ' expanded. Every parent except the first node is preceded by an empty
                            ' DIV that ends the previous line.
                            If IsUpLevel Then
                                tmpSource = Replace(tmpSource, "<BR>", "<DIV>")
                            Else
                                tmpSource = Replace(tmpSource, "<BR>", "<DIV style='display:none'>")
                            End If

                            If m_Nodes(1).Key <> tmpNode.Key Then
                                tmpSource = "<DIV></DIV>" & tmpSource
                            End If

                            FileLen = 0
                        Else
                            ' A leaf ends with an empty DIV and then closes as many child DIVs as
                            ' the next node climbs out of. Starting at the parent, ancestors are
                            ' passed until one has the next node's Relative as its key. For a leaf
                            ' under A > B > C followed by a child of A, C and B are passed, so two
                            ' DIVs close. After the last node, Level DIVs close.
                            tmpSource = Replace(tmpSource, "<BR>", "<DIV></DIV>")
                            URLFilePos = 0
                            If Not tmpNode.Parent Is Nothing Then
                                If NodeXRef < m_Nodes.Count Then
                                    LastNode = tmpNode.Parent
                                    Do While LastNode.Key <> m_Nodes(NodeXRef + 1).Relative
                                        LastNode = LastNode.Parent
                                        URLFilePos = URLFilePos + 1
                                        ' The step past the root also counts, so a leaf under root
                                        ' A followed by another root closes A's DIV.
                                        If LastNode Is Nothing Then
                                            Exit Do
                                        End If
                                    Loop
                                Else
                                    URLFilePos = tmpNode.Level
                                End If
                            End If
                            If URLFilePos > 0 Then
                                For FileLen = 1 To URLFilePos
                                    tmpSource = tmpSource & "</DIV>"
                                Next
                                tmpSource = tmpSource & "<DIV></DIV>"
                            End If
                        End If
                        m_Source = m_Source & tmpSource
                    Else
                        ' Collecting without the up-level tree keeps the simple layout of one <BR>
                        ' per line.
                        m_Source = m_Source & tmpHrefStart & tmpHrefEnd & qs & "<BR>"
                    End If
                Else
                    Response.Write(tmpHrefStart & tmpHrefEnd & qs & "<BR>")
                End If
            End If
        Next
        If m_UpLevelClientTree Then
            m_Source = m_Source & "</div>"
        End If
        ' The hidden tv_hid field marks a post as coming from a page showing this tree. The
        ' checkbox helpers fall back to a node's Checked value only when this field is missing.
        If m_ViewSource Then
            m_Source = m_Source & "<input type=hidden name=tv_hid value=on >"
            m_Source = m_Source & "</div>"
            m_Source = m_Source & "</div>"
        Else
            Response.Write("<input type=hidden name=tv_hid value=on >")
            Response.Write("</div>")
            Response.Write("</div>")
        End If

        ' A direct Show on the up-level path writes the collected markup once, here. Under
        ' ViewSource the markup is only returned.
        If m_ViewSource Then
            m_Source = m_Source & "</span></nobr>"
            If Not m_WasViewSource Then
                If m_UpLevelClientTree Then
                    Response.Write(m_Source)
                End If
            End If
        Else
            Response.Write("</span></nobr>")
        End If
        LastNode = Nothing
        tmpNode = Nothing
        SelectedList = Nothing

        ' The return value is fixed at 1 and carries no status.
        Show = 1
    End Function

    ''' <summary>
    ''' Renders the same way as the parameterless Show but writes to the HttpResponse passed in,
    ''' which hides the Response field inside this method. The request still comes from the Request
    ''' field. The browser checks differ: they run without Resume Next, any Opera agent clears the
    ''' up-level tree, and an agent without MSIE clears it. m_Source restarts at the span opener,
    ''' and nodes are taken from the collection directly.
    ''' </summary>
    Public Function Show(ByRef Response As System.Web.HttpResponse) As Integer
        Dim SelectedList
        Dim Query As String
        Dim bTreeLine As Boolean, IsUpLevel As Boolean, ExitFor As Boolean
        Dim URLLen As Integer, URLFilePos As Integer, FileLen As Integer
        Dim ComponentName As String
        Dim tmpHrefStart As String, tmpHrefEnd As String, tmpImage As String, qs As String
        Dim tmpSource As String, tmpHref As String
        Dim tmpNode As ASPNode
        Dim LastNode As ASPNode
        Dim NodeXRef As Integer
        Dim i As Integer
        Dim tmpStyle As String, tmpKey As String, tmpExpCol As String
        Dim tmpQueryString As String
        If m_ViewSource Then
            If m_Visible = False Then
                m_Source = "<div id=tv_vis style=""display:none"">"
            Else
                m_Source = "<div id=tv_vis >"
            End If
            If m_Position <> "" Then
                m_Source = m_Source & "<div id=tv_pos style=""" & m_Position & """>"
            Else
                m_Source = m_Source & "<div id=tv_pos >"
            End If
        Else
            If m_Visible = False Then
                Response.Write("<div id=tv_vis style=""display:none"">")
            Else
                Response.Write("<div id=tv_vis >")
            End If
            If m_Position <> "" Then
                Response.Write("<div id=tv_pos style=""" & m_Position & """>")
            Else
                Response.Write("<div id=tv_pos >")
            End If
        End If
        m_URL = Request.ServerVariables("URL")
        URLLen = Len(m_URL)
        For URLFilePos = URLLen To 1 Step -1
            If Mid(m_URL, URLFilePos, 1) = "/" Then
                m_URL = Right(m_URL, Len(m_URL) - URLFilePos)
                Exit For
            End If
        Next

        If m_CancelBrowserChecks = False Then
            If m_UpLevelClientTree Then
                ' Every Opera agent clears the up-level tree here, whatever its version. Firefox
                ' agents have no separate test, so they fall through to the MSIE tests and clear
                ' it too.
                URLFilePos = InStr(1, Request.ServerVariables("HTTP_USER_AGENT"), "Opera")
                If URLFilePos Then
                    m_UpLevelClientTree = False
                Else
                    URLFilePos = InStr(1, Request.ServerVariables("HTTP_USER_AGENT"), "MSIE 6")
                    If URLFilePos = 0 Then
                        URLFilePos = InStr(1, Request.ServerVariables("HTTP_USER_AGENT"), "MSIE 5")
                        If URLFilePos = 0 Then
                            URLFilePos = InStr(1, Request.ServerVariables("HTTP_USER_AGENT"), "MSIE")
                            If URLFilePos = 0 Then
                                m_UpLevelClientTree = False
                            Else
                                If IsNumeric(Mid(Request.ServerVariables("HTTP_USER_AGENT"), URLFilePos + 5, 1)) Then
                                    URLFilePos = Val(Mid(Request.ServerVariables("HTTP_USER_AGENT"), URLFilePos + 5))
                                    If URLFilePos < 5 Then
                                        m_UpLevelClientTree = False
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If

        If m_ComponentID = "" Then
            m_ComponentID = "Node"
            tmpStyle = ""
        Else
            tmpStyle = m_ComponentID
        End If

        If m_LineStyle = ASPCCTreeLineStyle.tvwTreeLines And (m_Style = ASPCCTreeStyle.tvwTextOnly Or m_Style = ASPCCTreeStyle.tvwPictureText) Then
            m_LineStyle = ASPCCTreeLineStyle.tvwRootLines
        End If

        ComponentName = Request.QueryString("s" & m_ComponentID)
        Query = Request.QueryString(m_ComponentID)
        tmpExpCol = Request.QueryString(tmpStyle & "Exp")
        tmpQueryString = m_ComponentID & "=" & System.Web.HttpUtility.UrlEncode(Query)
        If Left(m_UserQueryString, 1) <> "&" Then
            tmpQueryString = tmpQueryString & "&"
        End If
        tmpQueryString = tmpQueryString & m_UserQueryString
        If m_UserQueryString = "" Then
            tmpQueryString = tmpQueryString & "s" & m_ComponentID & "=" & System.Web.HttpUtility.UrlEncode(ComponentName)
        Else
            tmpQueryString = tmpQueryString & "&s" & m_ComponentID & "=" & System.Web.HttpUtility.UrlEncode(ComponentName)
        End If
        tmpQueryString = tmpQueryString & "&" & tmpStyle & "Exp=" & System.Web.HttpUtility.UrlEncode(tmpExpCol)
        ' The node pass is the same as in Show: it sets indices, appends state suffixes to URLs,
        ' decides expansion and selection, and builds FullPath, all by changing the nodes in
        ' place.
        For i = 1 To m_Nodes.Count
            m_Nodes(i).ReIndex = i
            m_Nodes(i).Index = i
            If Not m_Nodes(i).URLNavigateTree Then
                If m_Nodes(i).URLKeepTreeState Then
                    If m_Nodes(i).URL <> "" Then
                        NodeXRef = InStr(1, m_Nodes(i).URL, "?")
                        If NodeXRef = 0 Then
                            m_Nodes(i).URL = m_Nodes(i).URL & "?"
                        Else
                            m_Nodes(i).URL = m_Nodes(i).URL & "&"
                        End If
                        m_Nodes(i).URL = m_Nodes(i).URL & tmpQueryString
                    End If
                End If
            Else
                If m_Nodes(i).URLKeepTreeState Then
                    If m_Nodes(i).Children = 0 Then
                        If m_Nodes(i).URL <> "" Then
                            NodeXRef = InStr(1, m_Nodes(i).URL, "?")
                            If NodeXRef = 0 Then
                                m_Nodes(i).URL = m_Nodes(i).URL & "?"
                            Else
                                m_Nodes(i).URL = m_Nodes(i).URL & "&"
                            End If
                            m_Nodes(i).URL = m_Nodes(i).URL & tmpQueryString
                        End If
                    End If
                End If
            End If
            If m_Nodes(i).Expanded Or m_ExpandAll Then
                If Len(ComponentName) Then
                    m_Nodes(i).Expanded = False
                Else
                    If m_ExpandAll Then
                        m_Nodes(i).Expanded = True
                        If m_Nodes(i).Level = m_Nodes.LastLevel Then
                            If Not m_Nodes(i).Parent Is Nothing Then
                                If Not m_Nodes(i).Parent.IsInQueryString Then
                                    m_InitialExpandQuery = m_InitialExpandQuery & m_Nodes(i).Key & ","
                                    m_Nodes(i).Parent.IsInQueryString = True
                                End If
                            End If
                        End If
                    Else
                        If Not m_Nodes(i).Parent Is Nothing Then
                            If Not m_Nodes(i).Parent.IsInQueryString Then
                                m_InitialExpandQuery = m_InitialExpandQuery & m_Nodes(i).Key & ","
                                m_Nodes(i).Parent.IsInQueryString = True
                            End If
                        End If
                    End If
                End If
            End If
            If (Not (Len(ComponentName) = 0) And ComponentName = m_Nodes(i).Key) Or (m_Nodes(i).Expanded) Then
                If Not m_Nodes(i).Expanded Then
                    LastNode = m_Nodes(ComponentName)
                    If tmpExpCol = "Y" Then
                        LastNode.Expanded = True
                    Else
                        LastNode.Expanded = False
                    End If
                    m_SelectedNode = LastNode
                Else
                    LastNode = m_Nodes(i)
                    If LastNode.Key <> ComponentName Then
                        LastNode.Expanded = False
                    Else
                        m_SelectedNode = LastNode
                        If tmpExpCol = "N" Then
                            LastNode.Expanded = False
                        End If
                    End If
                    If Not LastNode.Parent Is Nothing Then
                        If m_SelectedNode Is Nothing Then m_SelectedNode = LastNode.Parent
                    End If
                End If
                tmpKey = LastNode.Key
                Do While Not LastNode.Parent Is Nothing
                    tmpNode = LastNode.Parent
                    tmpNode.Expanded = True
                    If tmpKey = ComponentName Then
                        m_SelectedNode.FullPath = tmpNode.Text & m_PathSeparator & m_SelectedNode.FullPath
                    End If
                    LastNode = tmpNode
                Loop
                If tmpKey = ComponentName Then
                    m_SelectedNode.FullPath = m_SelectedNode.FullPath & m_SelectedNode.Text
                End If

            End If
        Next
        If m_SingleSelect = False Then
            SelectedList = Split(Query, ",")
            For NodeXRef = 0 To UBound(SelectedList)
                ExitFor = False
                If CStr(SelectedList(NodeXRef)) <> ComponentName Then
                    On Error Resume Next
                    LastNode = m_Nodes(SelectedList(NodeXRef))
                    If Not LastNode Is Nothing Then
                        On Error GoTo 0
                        If m_SelectedNode.Expanded = False And (LastNode.Level > m_SelectedNode.Level) Then
                            Do While Not LastNode.Parent Is Nothing
                                If LastNode.Parent.Key = m_SelectedNode.Key Then
                                    ExitFor = True
                                    Exit Do
                                End If
                                LastNode = LastNode.Parent
                            Loop
                        End If
                        If Not ExitFor Then
                            LastNode = m_Nodes(SelectedList(NodeXRef))
                            LastNode.Expanded = True
                            Do While Not LastNode.Parent Is Nothing
                                tmpNode = LastNode.Parent
                                tmpNode.Expanded = True
                                LastNode = tmpNode
                            Loop
                        End If
                    End If
                End If
            Next
        End If
        If m_SelectedNode Is Nothing Then
            m_SelectedNode = m_Nodes(1)
            m_SelectedNode.FullPath = m_Nodes(1).Text
        End If
        RenderIntialise()
        If m_UpLevelClientTree Then m_ViewSource = True
        m_ReClass = "Class=""" & m_Class & """"
        If m_ViewSource Then
            ' Starts m_Source with the span opener, so in collecting mode the wrapper DIVs placed
            ' in m_Source above are replaced rather than kept.
            m_Source = "<nobr><span " & m_ReClass & " >"
        Else
            Response.Write("<nobr><span " & m_ReClass & " >")
        End If
        NodeXRef = 0
        For Each tmpNode In m_Nodes
            If tmpNode.URLNavigateTree Then
                If tmpNode.Children > 0 Then
                    ' The "?" goes into this node's link only; m_URL stays as it is for the next
                    ' node and for the plus/minus links, which add their own.
                    tmpHref = m_URL
                    If Left(m_QueryString, 1) <> "?" Then
                        tmpHref = m_URL & "?"
                    End If
                    If tmpNode.Expanded Then
                        tmpNode.URL = tmpHref & m_QueryString & "&s" & m_ComponentID & "=" & tmpNode.Key & "&" & tmpStyle & "Exp=N"
                    Else
                        tmpNode.URL = tmpHref & m_QueryString & "&s" & m_ComponentID & "=" & tmpNode.Key & "&" & tmpStyle & "Exp=Y"
                    End If
                End If
            End If
            If tmpNode.CSS_Class <> "" Then
                m_ReClass = "Class=""" & tmpNode.CSS_Class & """"
            Else
                m_ReClass = "Class=""" & m_Class & """"
            End If
            tmpNode.CheckBoxDHTML = Replace(tmpNode.CheckBoxDHTML, "#TVI#", tmpNode.ReIndex)
            tmpNode.DHTML = Replace(tmpNode.DHTML, "#TVI#", tmpNode.ReIndex)
            NodeXRef = NodeXRef + 1
            If m_UpLevelClientTree Then
                If tmpNode.Expanded Then
                    IsUpLevel = True
                Else
                    IsUpLevel = False
                End If
            End If
            bTreeLine = tmpNode.Level = 0 Or tmpNode.Expanded Or m_UpLevelClientTree
            If Not bTreeLine Then
                If m_Nodes(tmpNode.Relative).Expanded Then
                    bTreeLine = True
                End If
            End If
            If bTreeLine Then
                tmpHrefStart = ""
                tmpHrefEnd = ""
                qs = ""
                RenderNode(tmpNode, tmpHrefStart, tmpHrefEnd, qs)
                If m_ViewSource Then
                    If m_UpLevelClientTree Then
                        ' Same up-level rewrite as in Show: the expander anchor is swapped for an
                        ' ExpCol call, <BR> becomes a child DIV, and each leaf closes the DIVs
                        ' that the next node leaves.
                        tmpSource = tmpHrefStart & tmpHrefEnd & qs & "<BR>"
                        If tmpNode.Children > 0 Then
                            FileLen = InStr(1, tmpSource, "<A")
                            URLFilePos = InStr(FileLen, tmpSource, ">")
                            tmpHref = Mid(tmpSource, FileLen, URLFilePos - FileLen + 1)
                            FileLen = InStr(1, tmpSource, "tv_minus")
                            If FileLen <> 0 Then
                                URLFilePos = InStr(FileLen, tmpSource, ".gif")
                                tmpImage = Mid(tmpSource, FileLen + 8, URLFilePos - 8 - FileLen)
                            Else
                                FileLen = InStr(1, tmpSource, "tv_plus")
                                If FileLen <> 0 Then
                                    URLFilePos = InStr(FileLen, tmpSource, ".gif")
                                    tmpImage = Mid(tmpSource, FileLen + 7, URLFilePos - 7 - FileLen)
                                Else
                                    tmpImage = "own"
                                End If
                            End If
                            tmpSource = Replace(tmpSource, tmpHref, "<A id=tv_" & tmpNode.ReIndex & " onclick=""ExpCol(this,'" & m_ImagePath & "','" & tmpImage & "','" & tmpNode.Image & "','" & tmpNode.ExpandedImage & "','" & tmpNode.Key & "')"">")

                            If IsUpLevel Then
                                tmpSource = Replace(tmpSource, "<BR>", "<DIV>")
                            Else
                                tmpSource = Replace(tmpSource, "<BR>", "<DIV style='display:none'>")
                            End If

                            If m_Nodes(1).Key <> tmpNode.Key Then
                                tmpSource = "<DIV></DIV>" & tmpSource
                            End If

                            FileLen = 0
                        Else
                            tmpSource = Replace(tmpSource, "<BR>", "<DIV></DIV>")
                            URLFilePos = 0
                            If Not tmpNode.Parent Is Nothing Then
                                If NodeXRef < m_Nodes.Count Then
                                    LastNode = tmpNode.Parent
                                    Do While LastNode.Key <> m_Nodes(NodeXRef + 1).Relative
                                        LastNode = LastNode.Parent
                                        URLFilePos = URLFilePos + 1
                                        If LastNode Is Nothing Then
                                            Exit Do
                                        End If
                                    Loop
                                Else
                                    URLFilePos = tmpNode.Level
                                End If
                            End If
                            If URLFilePos > 0 Then
                                For FileLen = 1 To URLFilePos
                                    tmpSource = tmpSource & "</DIV>"
                                Next
                                tmpSource = tmpSource & "<DIV></DIV>"
                            End If
                        End If
                        m_Source = m_Source & tmpSource
                    Else
                        m_Source = m_Source & tmpHrefStart & tmpHrefEnd & qs & "<BR>"
                    End If
                Else
                    Response.Write(tmpHrefStart & tmpHrefEnd & qs & "<BR>")
                End If
            End If
        Next
        If m_UpLevelClientTree Then
            m_Source = m_Source & "</div>"
        End If
        If m_ViewSource Then
            m_Source = m_Source & "<input type=hidden name=tv_hid value=on >"
            m_Source = m_Source & "</div>"
            m_Source = m_Source & "</div>"
        Else
            Response.Write("<input type=hidden name=tv_hid value=on >")
            Response.Write("</div>")
            Response.Write("</div>")
        End If

        ' Writes the collected markup to the given response when rendering up-level outside
        ' ViewSource.
        If m_ViewSource Then
            m_Source = m_Source & "</span></nobr>"
            If Not m_WasViewSource Then
                If m_UpLevelClientTree Then
                    Response.Write(m_Source)
                End If
            End If
        Else
            Response.Write("</span></nobr>")
        End If
        LastNode = Nothing
        tmpNode = Nothing
        SelectedList = Nothing

        Show = 1
    End Function

    ''' <summary>
    ''' Produces one node's markup in three ByRef parts for Show. tmpNodeSource gets the
    ''' indentation, expander, checkbox and opening anchor; tmpNodeCode gets the node picture;
    ''' tmpNodeCheckBox gets the text and closing tags from RenderIndentEndText. The helpers run in
    ''' that order and share HasText and CreatedA, which record which anchor is still open.
    ''' </summary>
    Private Sub RenderNode(ByRef oNode As ASPNode, ByRef tmpNodeSource As String, ByRef tmpNodeCode As String, ByRef tmpNodeCheckBox As String)
        Dim HasText As Boolean, CreatedA As Boolean
        Dim tmpNavDHTML As String, tmpNodeNavCode As String, tmpToolTipTextA As String, tmpToolTipTextImg As String
        Dim tmpPageStart As String, tmpPageEnd As String
        tmpNavDHTML = ""
        tmpPageStart = ""
        tmpPageEnd = ""
        tmpNodeNavCode = ""
        tmpToolTipTextImg = ""
        tmpToolTipTextA = ""
        ' AutoScrolling gives each expander anchor NAME="key" and adds "#key" to its link. After
        ' the round trip, the browser's fragment handling brings the clicked node back into view.
        If m_AutoScroll Then
            tmpPageStart = "NAME=""" & oNode.Key & """"
            tmpPageEnd = "#" & oNode.Key
        End If
        ' The selection parameter joins m_QueryString with "?" when that is empty and with "&"
        ' otherwise. With an empty m_QueryString, key "k" and the default ID, it is "?sNode=k".
        If Len(m_QueryString) = 0 Then
            tmpNodeNavCode = "?s" & m_ComponentID & "=" & oNode.Key
        Else
            tmpNodeNavCode = "&s" & m_ComponentID & "=" & oNode.Key
        End If

        ' TARGET goes on the text anchors. A tooltip becomes TITLE on those anchors and ALT on the
        ' node picture, because each string is passed to the matching helper parameter.
        If Len(oNode.Target) Then tmpNavDHTML = "TARGET=""" & oNode.Target & """"
        If Len(oNode.ToolTipText) Then tmpToolTipTextA = "ALT=""" & oNode.ToolTipText & """"
        If Len(oNode.ToolTipText) Then tmpToolTipTextImg = "TITLE=""" & oNode.ToolTipText & """"

        ' The styles differ only in the lead-in helper and in whether a picture is drawn. Styles
        ' 0, 1, 4 and 5 pass indicator 0 with tree lines, so RenderIndent turns a parent's text
        ' into its expander. Styles 2, 3, 6 and 7 pass the node level and the working line style,
        ' so only a root reaches that text expander.
        Select Case m_Style
            Case ASPCCTreeStyle.tvwTextOnly
                RenderTextBullet(oNode, tmpNodeSource)
                RenderIndent(oNode, 0, ASPCCTreeLineStyle.tvwTreeLines, tmpNodeSource, HasText, CreatedA, tmpToolTipTextImg, tmpNavDHTML, tmpToolTipTextA, tmpNodeNavCode, tmpPageStart, tmpPageEnd)
                RenderIndentEndText(oNode, tmpNodeCheckBox, CreatedA, HasText, tmpToolTipTextImg, tmpNavDHTML)

            Case ASPCCTreeStyle.tvwPictureText
                RenderTextBullet(oNode, tmpNodeSource)
                RenderIndent(oNode, 0, ASPCCTreeLineStyle.tvwTreeLines, tmpNodeSource, HasText, CreatedA, tmpToolTipTextImg, tmpNavDHTML, tmpToolTipTextA, tmpNodeNavCode, tmpPageStart, tmpPageEnd)
                RenderTextPicture(oNode, tmpNodeCode, tmpToolTipTextA)
                RenderIndentEndText(oNode, tmpNodeCheckBox, CreatedA, HasText, tmpToolTipTextImg, tmpNavDHTML)

            Case ASPCCTreeStyle.tvwPlusMinusText
                RenderTextPlusMinus(oNode, tmpNodeSource, tmpNodeNavCode, tmpPageStart, tmpPageEnd)
                RenderIndent(oNode, oNode.Level, m_LineStyle, tmpNodeSource, HasText, CreatedA, tmpToolTipTextImg, tmpNavDHTML, tmpToolTipTextA, tmpNodeNavCode, tmpPageStart, tmpPageEnd)
                RenderIndentEndText(oNode, tmpNodeCheckBox, CreatedA, HasText, tmpToolTipTextImg, tmpNavDHTML)

            Case ASPCCTreeStyle.tvwPlusPictureText
                RenderTextPlusMinus(oNode, tmpNodeSource, tmpNodeNavCode, tmpPageStart, tmpPageEnd)
                RenderIndent(oNode, oNode.Level, m_LineStyle, tmpNodeSource, HasText, CreatedA, tmpToolTipTextImg, tmpNavDHTML, tmpToolTipTextA, tmpNodeNavCode, tmpPageStart, tmpPageEnd)
                RenderTextPicture(oNode, tmpNodeCode, tmpToolTipTextA)
                RenderIndentEndText(oNode, tmpNodeCheckBox, CreatedA, HasText, tmpToolTipTextImg, tmpNavDHTML)

            Case ASPCCTreeStyle.tvwTreelinesText
                RenderTextTreeLines(oNode, tmpNodeSource, ASPCCTreeStyle.tvwTreelinesText, tmpPageStart, tmpPageEnd, tmpNodeNavCode)
                RenderIndent(oNode, 0, ASPCCTreeLineStyle.tvwTreeLines, tmpNodeSource, HasText, CreatedA, tmpToolTipTextImg, tmpNavDHTML, tmpToolTipTextA, tmpNodeNavCode, tmpPageStart, tmpPageEnd)
                RenderIndentEndText(oNode, tmpNodeCheckBox, CreatedA, HasText, tmpToolTipTextImg, tmpNavDHTML)

            Case ASPCCTreeStyle.tvwTreelinesPictureText
                RenderTextTreeLines(oNode, tmpNodeSource, ASPCCTreeStyle.tvwTreelinesPictureText, tmpPageStart, tmpPageEnd, tmpNodeNavCode)
                RenderIndent(oNode, 0, ASPCCTreeLineStyle.tvwTreeLines, tmpNodeSource, HasText, CreatedA, tmpToolTipTextImg, tmpNavDHTML, tmpToolTipTextA, tmpNodeNavCode, tmpPageStart, tmpPageEnd)
                RenderTextPicture(oNode, tmpNodeCode, tmpToolTipTextA)
                RenderIndentEndText(oNode, tmpNodeCheckBox, CreatedA, HasText, tmpToolTipTextImg, tmpNavDHTML)

            Case ASPCCTreeStyle.tvwTreelinesPlusMinusText
                RenderTextTreeLines(oNode, tmpNodeSource, ASPCCTreeStyle.tvwTreelinesPlusMinusText, tmpPageStart, tmpPageEnd, tmpNodeNavCode)
                RenderIndent(oNode, oNode.Level, m_LineStyle, tmpNodeSource, HasText, CreatedA, tmpToolTipTextImg, tmpNavDHTML, tmpToolTipTextA, tmpNodeNavCode, tmpPageStart, tmpPageEnd)
                RenderIndentEndText(oNode, tmpNodeCheckBox, CreatedA, HasText, tmpToolTipTextImg, tmpNavDHTML)

            Case ASPCCTreeStyle.tvwTreelinesPlusMinusPictureText
                RenderTextTreeLines(oNode, tmpNodeSource, ASPCCTreeStyle.tvwTreelinesPlusMinusPictureText, tmpPageStart, tmpPageEnd, tmpNodeNavCode)
                RenderIndent(oNode, oNode.Level, m_LineStyle, tmpNodeSource, HasText, CreatedA, tmpToolTipTextImg, tmpNavDHTML, tmpToolTipTextA, tmpNodeNavCode, tmpPageStart, tmpPageEnd)
                RenderTextPicture(oNode, tmpNodeCode, tmpToolTipTextA)
                RenderIndentEndText(oNode, tmpNodeCheckBox, CreatedA, HasText, tmpToolTipTextImg, tmpNavDHTML)
        End Select
    End Sub

    ''' <summary>
    ''' Indents with one spacer image, 16 pixels per level, skipping the first level unless root
    ''' lines are on. Level 3 gives 48 pixels with root lines and 32 without; level 0 gives no image
    ''' at all.
    ''' </summary>
    Private Sub RenderTextBullet(ByRef oNode As ASPNode, ByRef tmpNodeSource As String)
        Dim i As Integer, PixelCount As Integer
        For i = 1 To oNode.Level
            If i = 1 Then
                If m_LineStyle = ASPCCTreeLineStyle.tvwRootLines Then
                    PixelCount = PixelCount + 16
                End If
            Else
                PixelCount = PixelCount + 16
            End If
        Next i
        If PixelCount > 0 Then
            tmpNodeSource = tmpNodeSource & "<IMG ALIGN=ABSMIDDLE SRC=""" & m_ImagePath & "tv_space.gif"" WIDTH=" & PixelCount & " HEIGHT=20 BORDER=0>"
        End If
    End Sub

    ''' <summary>
    ''' Adds the indentation and a plus or minus expander for one node in styles 2 and 3. Root nodes
    ''' get neither under tree lines, and leaves get a 16-pixel spacer so their text lines up with
    ''' their siblings.
    ''' </summary>
    Private Sub RenderTextPlusMinus(ByRef oNode As ASPNode, ByRef tmpNodeSource As String, ByRef tmpNodeNavCode As String, ByRef tmpPageStart As String, ByRef tmpPageEnd As String)
        Dim ShowLines As Boolean
        Dim CheckBoxState As String
        Dim tmpStyle As String
        Dim tmpNodeExpCode As String, tmpImage As String
        Dim tmpNavDHTML As String
        tmpStyle = ""
        tmpNavDHTML = ""
        tmpNodeExpCode = ""
        tmpImage = ""
        CheckBoxState = ""
        ' An ID of "Node" is treated as the default, so the Exp parameter in these links is
        ' unprefixed.
        If m_ComponentID = "Node" Then
            tmpStyle = ""
        Else
            tmpStyle = m_ComponentID
        End If
        ShowLines = Not (oNode.Level = 0) OrElse m_LineStyle = ASPCCTreeLineStyle.tvwRootLines
        If ShowLines Then
            RenderTextBullet(oNode, tmpNodeSource)
            ' An open parent shows the minus image and links with Exp=N to close; a closed one
            ' shows plus and links with Exp=Y.
            If oNode.Children > 0 Then
                If oNode.Expanded Then
                    tmpNodeExpCode = "Exp=N"
                    tmpImage = "tv_minus.gif"
                Else
                    tmpNodeExpCode = "Exp=Y"
                    tmpImage = "tv_plus.gif"
                End If
                ' Fills the NavDHTML template. #QUERYSTRING# receives the same query part as the
                ' HREF built below, including the "#key" fragment when AutoScrolling is on.
                tmpNavDHTML = Replace(m_NavDHTML, "#TVK#", oNode.Key)
                tmpNavDHTML = Replace(tmpNavDHTML, "#TVI#", oNode.ReIndex)
                tmpNavDHTML = Replace(tmpNavDHTML, "#TV#", oNode.Key)
                tmpNavDHTML = Replace(tmpNavDHTML, "#PAGE#", m_URL)
                tmpNavDHTML = Replace(tmpNavDHTML, "#QUERYSTRING#", m_QueryString & tmpNodeNavCode & "&" & tmpStyle & tmpNodeExpCode & tmpPageEnd)
                ' With root lines, the parent's checkbox goes before its expander here.
                ' HasCheckBox is then set, so RenderIndent skips adding a second one.
                If m_LineStyle = ASPCCTreeLineStyle.tvwRootLines Then
                    If m_CheckBoxes And Not oNode.HasCheckBox Then
                        ' A posted "on" for this node's box checks it. The node's own Checked
                        ' value applies only when tv_hid is absent, as on a first request, so a
                        ' box the user unticked stays unticked after a post. The rendered state is
                        ' stored back in Checked.
                        If Request.Form("tv_chk_node_" & oNode.ReIndex) = "on" Then
                            CheckBoxState = "checked"
                        End If
                        If Request.Form("tv_hid") <> "on" Then
                            If oNode.Checked Then
                                CheckBoxState = "checked"
                            End If
                        End If
                        tmpNodeSource = tmpNodeSource & "<input id=tv_chk_node_" & oNode.ReIndex & " " & CheckBoxState & " type=checkbox name=tv_chk_node_" & oNode.ReIndex & " " & oNode.CheckBoxDHTML & " >"
                        oNode.HasCheckBox = True
                        If CheckBoxState = "checked" Then
                            oNode.Checked = True
                        Else
                            oNode.Checked = False
                        End If
                    End If
                End If
                ' ForceNavDHTML leaves out the HREF, so only the template attributes react to the
                ' click. Without it, a closed parent with key "k", the default ID and an empty
                ' m_QueryString links to "tree.aspx?sNode=k&Exp=Y".
                If m_ForceNavDHTML Then
                    tmpNodeSource = tmpNodeSource & "<A id=tv_nav_" & oNode.ReIndex & " " & tmpNavDHTML & " " & tmpPageStart & " ><IMG ALIGN=ABSMIDDLE SRC=""" & m_ImagePath & tmpImage & """ WIDTH=16 HEIGHT=20 BORDER=0></A>"
                Else
                    tmpNodeSource = tmpNodeSource & "<A id=tv_nav_" & oNode.ReIndex & " " & tmpNavDHTML & " " & tmpPageStart & " HREF=""" & m_URL & m_QueryString & tmpNodeNavCode & "&" & tmpStyle & tmpNodeExpCode & tmpPageEnd & """ ><IMG ALIGN=ABSMIDDLE SRC=""" & m_ImagePath & tmpImage & """ WIDTH=16 HEIGHT=20 BORDER=0></A>"
                End If
            Else
                tmpNodeSource = tmpNodeSource & "<IMG ALIGN=ABSMIDDLE SRC=""" & m_ImagePath & "tv_space.gif"" WIDTH=16 HEIGHT=20 BORDER=0>"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds the node's checkbox if no earlier helper did, then opens the anchor that the text will
    ''' sit in, chosen by URL, indicator and line style. HasText reports whether an anchor is open.
    ''' CreatedA reports whether that anchor is an expander that must close after the picture.
    ''' </summary>
    Private Sub RenderIndent(ByRef oNode As ASPNode, ByRef intInsertIndicator As Integer, ByRef aspLineStyle As ASPCCTreeLineStyle, ByRef tmpNodeSource As String, ByRef HasText As Boolean, ByRef CreatedA As Boolean, ByRef tmpTitleText As String, ByRef tmpTargetText As String, ByRef tmpAltText As String, ByRef tmpNavCode As String, ByRef tmpPageStart As String, ByRef tmpPageEnd As String)
        Dim CheckBoxState As String
        Dim tmpStyle As String
        Dim tmpNodeExpCode As String
        Dim tmpNodeNavDHTML As String
        tmpStyle = ""
        tmpNodeNavDHTML = ""
        tmpNodeExpCode = ""
        CheckBoxState = ""
        If m_ComponentID = "Node" Then
            tmpStyle = ""
        Else
            tmpStyle = m_ComponentID
        End If
        ' In plus/minus styles, a node below the root that has a URL links straight to it, since
        ' the expander image already handles expansion.
        If Not (Len(oNode.URL) = 0) And (intInsertIndicator > 0) Then
            If m_CheckBoxes And Not oNode.HasCheckBox Then
                If Request.Form("tv_chk_node_" & oNode.ReIndex) = "on" Then
                    CheckBoxState = "checked"
                End If
                If Request.Form("tv_hid") <> "on" Then
                    If oNode.Checked Then
                        CheckBoxState = "checked"
                    End If
                End If
                tmpNodeSource = tmpNodeSource & "<input id=tv_chk_node_" & oNode.ReIndex & " " & CheckBoxState & " type=checkbox name=tv_chk_node_" & oNode.ReIndex & " " & oNode.CheckBoxDHTML & " >"
                oNode.HasCheckBox = True
                If CheckBoxState = "checked" Then
                    oNode.Checked = True
                Else
                    oNode.Checked = False
                End If
            End If
            tmpNodeSource = tmpNodeSource & "<A id=tv_" & oNode.ReIndex & " " & m_ReClass & " HREF=""" & oNode.URL & """ " & tmpTitleText & " " & tmpTargetText & " " & oNode.DHTML & " >"
            HasText = True
        ElseIf aspLineStyle = ASPCCTreeLineStyle.tvwTreeLines Then
            ' A parent with indicator 0 gets its text turned into an expander link that carries
            ' the Exp toggle. Clearing tmpAltText reaches back through ByRef to RenderNode, so the
            ' picture drawn inside this link has no ALT.
            If intInsertIndicator = 0 And oNode.Children > 0 Then
                If oNode.Expanded Then
                    tmpNodeExpCode = "Exp=N"
                Else
                    tmpNodeExpCode = "Exp=Y"
                End If
                tmpNodeNavDHTML = Replace(m_NavDHTML, "#TVK#", oNode.Key)
                tmpNodeNavDHTML = Replace(tmpNodeNavDHTML, "#TVI#", oNode.ReIndex)
                tmpNodeNavDHTML = Replace(tmpNodeNavDHTML, "#TV#", oNode.Key)
                tmpNodeNavDHTML = Replace(tmpNodeNavDHTML, "#PAGE#", m_URL)
                tmpNodeNavDHTML = Replace(tmpNodeNavDHTML, "#QUERYSTRING#", m_QueryString & tmpNavCode & "&" & tmpStyle & tmpNodeExpCode & tmpPageEnd)
                If m_CheckBoxes And Not oNode.HasCheckBox Then
                    If Request.Form("tv_chk_node_" & oNode.ReIndex) = "on" Then
                        CheckBoxState = "checked"
                    End If
                    If Request.Form("tv_hid") <> "on" Then
                        If oNode.Checked Then
                            CheckBoxState = "checked"
                        End If
                    End If
                    tmpNodeSource = tmpNodeSource & "<input id=tv_chk_node_" & oNode.ReIndex & " " & CheckBoxState & " type=checkbox name=tv_chk_node_" & oNode.ReIndex & " " & oNode.CheckBoxDHTML & " >"
                    oNode.HasCheckBox = True
                    If CheckBoxState = "checked" Then
                        oNode.Checked = True
                    Else
                        oNode.Checked = False
                    End If
                End If
                If m_ForceNavDHTML Then
                    tmpNodeSource = tmpNodeSource & "<A id=tv_" & oNode.ReIndex & " " & tmpNodeNavDHTML & " " & m_ReClass & " " & tmpPageStart & " >"
                Else
                    tmpNodeSource = tmpNodeSource & "<A id=tv_" & oNode.ReIndex & " " & tmpNodeNavDHTML & " " & m_ReClass & " " & tmpPageStart & " HREF=""" & m_URL & m_QueryString & tmpNavCode & "&" & tmpStyle & tmpNodeExpCode & tmpPageEnd & """ >"
                End If
                tmpAltText = ""
                HasText = True
                ' In picture styles, CreatedA tells RenderIndentEndText to close this expander
                ' after the picture and give the text its own URL or script anchor.
                Select Case m_Style
                    Case ASPCCTreeStyle.tvwPictureText, ASPCCTreeStyle.tvwPlusPictureText, ASPCCTreeStyle.tvwTreelinesPictureText, ASPCCTreeStyle.tvwTreelinesPlusMinusPictureText
                        CreatedA = True
                End Select
            Else
                ' Other nodes link their text to their URL, or open an anchor that holds only
                ' their DHTML attributes. With neither, no anchor opens and HasText stays False.
                If m_CheckBoxes And Not oNode.HasCheckBox Then
                    If Request.Form("tv_chk_node_" & oNode.ReIndex) = "on" Then
                        CheckBoxState = "checked"
                    End If
                    If Request.Form("tv_hid") <> "on" Then
                        If oNode.Checked Then
                            CheckBoxState = "checked"
                        End If
                    End If
                    tmpNodeSource = tmpNodeSource & "<input id=tv_chk_node_" & oNode.ReIndex & " " & CheckBoxState & " type=checkbox name=tv_chk_node_" & oNode.ReIndex & " " & oNode.CheckBoxDHTML & " >"
                    oNode.HasCheckBox = True
                    If CheckBoxState = "checked" Then
                        oNode.Checked = True
                    Else
                        oNode.Checked = False
                    End If
                End If
                If Len(oNode.URL) <> 0 Then
                    tmpNodeSource = tmpNodeSource & "<A id=tv_" & oNode.ReIndex & " " & m_ReClass & " HREF=""" & oNode.URL & """ " & tmpTitleText & " " & tmpTargetText & " " & oNode.DHTML & " >"
                    HasText = True
                ElseIf Len(oNode.DHTML) > 0 Then
                    tmpNodeSource = tmpNodeSource & "<A id=tv_" & oNode.ReIndex & " " & m_ReClass & " " & tmpTitleText & " " & oNode.DHTML & " >"
                    HasText = True
                End If
            End If
        Else
            ' Root-lines branch. Parents already got their checkbox beside their expander in
            ' RenderTextPlusMinus or RenderTextTreeLines, so only leaves get one here.
            If oNode.Children = 0 Then
                If m_CheckBoxes And Not oNode.HasCheckBox Then
                    If Request.Form("tv_chk_node_" & oNode.ReIndex) = "on" Then
                        CheckBoxState = "checked"
                    End If
                    If Request.Form("tv_hid") <> "on" Then
                        If oNode.Checked Then
                            CheckBoxState = "checked"
                        End If
                    End If
                    tmpNodeSource = tmpNodeSource & "<input id=tv_chk_node_" & oNode.ReIndex & " " & CheckBoxState & " type=checkbox name=tv_chk_node_" & oNode.ReIndex & " " & oNode.CheckBoxDHTML & " >"
                    oNode.HasCheckBox = True
                    If CheckBoxState = "checked" Then
                        oNode.Checked = True
                    Else
                        oNode.Checked = False
                    End If
                End If
            End If
            If Len(oNode.URL) <> 0 Then
                tmpNodeSource = tmpNodeSource & "<A id=tv_" & oNode.ReIndex & " " & m_ReClass & " HREF=""" & oNode.URL & """ " & tmpTitleText & " " & tmpTargetText & " " & oNode.DHTML & " >"
                HasText = True
            ElseIf Len(oNode.DHTML) > 0 Then
                tmpNodeSource = tmpNodeSource & "<A id=tv_" & oNode.ReIndex & " " & m_ReClass & " " & tmpTitleText & " " & oNode.DHTML & " >"
                HasText = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Draws the node's 16x16 picture, or its ExpandedImage when the node is open and one is set. A
    ''' name containing "/", which covers "://", is used as given; a bare name gets ImagePath, so
    ''' "folder.gif" with "img/" gives "img/folder.gif". With no Image, nothing is drawn, even if
    ''' ExpandedImage is set.
    ''' </summary>
    Private Sub RenderTextPicture(ByRef oNode As ASPNode, ByRef tmpNodeSource As String, ByRef tmpNodeCode As String)
        Dim FileLen As Integer, URLFilePos As Integer
        Dim tmpImagePath As String
        tmpImagePath = m_ImagePath
        FileLen = InStr(1, oNode.Image, "://")
        URLFilePos = InStr(1, oNode.Image, "/")
        If Not (FileLen = 0) Or Not (URLFilePos = 0) Then
            tmpImagePath = ""
        End If
        If Len(oNode.Image) Then
            If oNode.Expanded Then
                ' The expanded picture gets its own path check, because its form may differ from
                ' Image: a full URL for one and a bare name for the other still resolve correctly.
                If Len(oNode.ExpandedImage) Then
                    FileLen = InStr(1, oNode.ExpandedImage, "://")
                    URLFilePos = InStr(1, oNode.ExpandedImage, "/")
                    If Not (FileLen = 0) Or Not (URLFilePos = 0) Then
                        tmpImagePath = ""
                    Else
                        tmpImagePath = m_ImagePath
                    End If
                    tmpNodeSource = tmpNodeSource & "<IMG ALIGN=ABSMIDDLE " & tmpNodeCode & " SRC=""" & tmpImagePath & oNode.ExpandedImage & """ WIDTH=16 HEIGHT=16 BORDER=0>"
                Else
                    tmpNodeSource = tmpNodeSource & "<IMG ALIGN=ABSMIDDLE " & tmpNodeCode & " SRC=""" & tmpImagePath & oNode.Image & """ WIDTH=16 HEIGHT=16 BORDER=0>"
                End If
            Else
                tmpNodeSource = tmpNodeSource & "<IMG ALIGN=ABSMIDDLE " & tmpNodeCode & " SRC=""" & tmpImagePath & oNode.Image & """ WIDTH=16 HEIGHT=16 BORDER=0>"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Finishes the node line with its text. If RenderIndent opened an expander around the picture,
    ''' it is closed here and the text gets the node's URL anchor, its script anchor, or none.
    ''' HasText then decides whether a closing &lt;/A&gt; follows. When the text has no anchor, a
    ''' node CSS class is applied through a SPAN.
    ''' </summary>
    Private Sub RenderIndentEndText(ByRef oNode As ASPNode, ByRef tmpNodeSource As String, ByRef CreatedA As Boolean, ByRef HasText As Boolean, ByRef tmpNodeCode As String, ByRef tmpNavDHTML As String)
        If CreatedA Then
            tmpNodeSource = tmpNodeSource & "</A>"
            If Len(oNode.URL) > 0 Then
                tmpNodeSource = tmpNodeSource & "<A id=tv_" & oNode.ReIndex & " " & m_ReClass & " HREF=""" & oNode.URL & """ " & tmpNodeCode & " " & tmpNavDHTML & " " & oNode.DHTML & " >"
                HasText = True
            Else
                If Len(oNode.DHTML) > 0 Then
                    tmpNodeSource = tmpNodeSource & "<A id=tv_" & oNode.ReIndex & " " & m_ReClass & " " & tmpNodeCode & " " & oNode.DHTML & " >"
                    HasText = True
                Else
                    HasText = False
                End If
            End If
        End If
        ' A 5-pixel spacer separates the picture or expander from the text.
        tmpNodeSource = tmpNodeSource & "<IMG ALIGN=ABSMIDDLE SRC=""" & m_ImagePath & "tv_space.gif"" WIDTH=5 HEIGHT=1 BORDER=0>"
        If HasText = False Then
            If Not (oNode.CSS_Class = "") Then
                tmpNodeSource = tmpNodeSource & "<span class=""" & oNode.CSS_Class & """ >"
            End If
        End If
        If Len(oNode.ForeColor) Then tmpNodeSource = tmpNodeSource & "<FONT Color=" & oNode.ForeColor & " >"
        If oNode.Bold Then
            tmpNodeSource = tmpNodeSource & "<B>" & oNode.Text & "</B>"
        Else
            tmpNodeSource = tmpNodeSource & oNode.Text
        End If
        If Len(oNode.ForeColor) Then tmpNodeSource = tmpNodeSource & "</FONT>"
        If HasText = False Then
            If Not (oNode.CSS_Class = "") Then
                tmpNodeSource = tmpNodeSource & "</span>"
            End If
        End If
        If HasText Then
            tmpNodeSource = tmpNodeSource & "</A>"
        End If
    End Sub

    ''' <summary>
    ''' Draws the connector images for styles 4 to 7: one column per ancestor, then the node's own
    ''' joint. Each column depends on the ancestor's LastNode flag, which this method sets while
    ''' drawing that ancestor, so ancestors must come before their descendants in the collection.
    ''' Styles 6 and 7 make a parent's joint a clickable expander; 4 and 5 draw it as a plain image.
    ''' </summary>
    Private Sub RenderTextTreeLines(ByRef oNode As ASPNode, ByRef tmpNodeSource As String, ByRef aspStyle As ASPCCTreeStyle, ByRef tmpPageStart As String, ByRef tmpPageEnd As String, ByRef tmpNodeNavCode As String)
        Dim ExitFor As Boolean, ShowLines As Boolean
        Dim LastNode As ASPNode
        Dim CheckBoxState As String
        Dim tmpStyle As String
        Dim tmpNodeExpCode As String
        Dim tmpNavDHTML As String
        Dim i As Integer
        tmpStyle = ""
        tmpNavDHTML = ""
        tmpNodeExpCode = ""
        CheckBoxState = ""

        ' Under tree lines, a root node has no joint and no columns.
        ShowLines = Not (oNode.Level = 0) OrElse m_LineStyle = ASPCCTreeLineStyle.tvwRootLines
        If Not ShowLines Then
            Exit Sub
        End If
        If m_ComponentID = "Node" Then
            tmpStyle = ""
        Else
            tmpStyle = m_ComponentID
        End If

        ' With root lines, the first column reflects the parent. From level 2, a climb adds one
        ' column per further ancestor, prepended so the oldest sits leftmost. With tree lines,
        ' only non-root ancestors get a column. For A > B > node, root lines give A's column then
        ' B's, and tree lines give only B's. An ancestor flagged LastNode gets a spacer; any other
        ' gets tv_dotsl.gif.
        For i = 1 To oNode.Level
            If i = 1 Then
                If m_LineStyle = ASPCCTreeLineStyle.tvwRootLines Then
                    If (oNode.Parent.LastNode = True) Then
                        tmpNodeSource = tmpNodeSource & "<IMG ALIGN=ABSMIDDLE SRC=""" & m_ImagePath & "tv_space.gif"" WIDTH=16 HEIGHT=20 BORDER=0>"
                    Else
                        tmpNodeSource = tmpNodeSource & "<IMG ALIGN=ABSMIDDLE SRC=""" & m_ImagePath & "tv_dotsl.gif"" WIDTH=16 HEIGHT=20 BORDER=0>"
                    End If
                End If
            Else
                If m_LineStyle = ASPCCTreeLineStyle.tvwRootLines Then
                    LastNode = oNode.Parent
                    Do While Not LastNode.Parent Is Nothing
                        If LastNode.Parent.LastNode Then
                            tmpNodeSource = "<IMG ALIGN=ABSMIDDLE SRC=""" & m_ImagePath & "tv_space.gif"" WIDTH=16 HEIGHT=20 BORDER=0>" & tmpNodeSource
                        Else
                            tmpNodeSource = "<IMG ALIGN=ABSMIDDLE SRC=""" & m_ImagePath & "tv_dotsl.gif"" WIDTH=16 HEIGHT=20 BORDER=0>" & tmpNodeSource
                        End If
                        LastNode = LastNode.Parent
                    Loop
                Else
                    LastNode = oNode.Parent
                    Do While Not LastNode Is Nothing
                        If Not LastNode.Level = 0 Then
                            If LastNode.LastNode Then
                                tmpNodeSource = "<IMG ALIGN=ABSMIDDLE SRC=""" & m_ImagePath & "tv_space.gif"" WIDTH=16 HEIGHT=20 BORDER=0>" & tmpNodeSource
                            Else
                                tmpNodeSource = "<IMG ALIGN=ABSMIDDLE SRC=""" & m_ImagePath & "tv_dotsl.gif"" WIDTH=16 HEIGHT=20 BORDER=0>" & tmpNodeSource
                            End If
                        End If
                        LastNode = LastNode.Parent
                    Loop
                End If
                ' The climb has already drawn every further ancestor, so the loop stops after its
                ' second pass.
                Exit For
            End If
        Next i

        ' Searches forward for the next node at this parent's level. For nodes A(0), B(1), C(1),
        ' D(0), A finds D at offset 3. ExitFor is True only when such a node exists. The parent is
        ' treated as the last sibling when no such node exists, or when that node has a different
        ' Relative.
        If oNode.Children > 0 Then
            i = 1
            LastNode = m_Nodes(oNode.ReIndex + i)
            Do While Not (oNode.Level = LastNode.Level) And (m_Nodes.Count > LastNode.ReIndex)
                i = i + 1
                LastNode = m_Nodes(oNode.ReIndex + i)
            Loop
            If oNode.Level = LastNode.Level Then ExitFor = True
            ' The image name encodes the joint: minus for an open expander, plus for a closed one,
            ' dots for a plain joint, a "b" ending for the last sibling, and a "t" ending when the
            ' node is first in the collection. The link toggles with Exp=N or Exp=Y.
            If oNode.Expanded Then
                tmpNodeExpCode = "Exp=N"
                If ExitFor = False Then
                    If Not (aspStyle = ASPCCTreeStyle.tvwTreelinesPictureText) And Not (aspStyle = ASPCCTreeStyle.tvwTreelinesText) Then
                        tmpNavDHTML = Replace(m_NavDHTML, "#TVK#", oNode.Key)
                        tmpNavDHTML = Replace(tmpNavDHTML, "#TVI#", oNode.ReIndex)
                        tmpNavDHTML = Replace(tmpNavDHTML, "#TV#", oNode.Key)
                        tmpNavDHTML = Replace(tmpNavDHTML, "#PAGE#", m_URL)
                        tmpNavDHTML = Replace(tmpNavDHTML, "#QUERYSTRING#", m_QueryString & tmpNodeNavCode & "&" & tmpStyle & tmpNodeExpCode & tmpPageEnd)
                        If m_LineStyle = ASPCCTreeLineStyle.tvwRootLines Then
                            If m_CheckBoxes Then
                                If Not oNode.HasCheckBox Then
                                    If Request.Form("tv_chk_node_" & oNode.ReIndex) = "on" Then
                                        CheckBoxState = "checked"
                                    End If
                                    If Request.Form("tv_hid") <> "on" Then
                                        If oNode.Checked Then
                                            CheckBoxState = "checked"
                                        End If
                                    End If
                                    tmpNodeSource = tmpNodeSource & "<input id=tv_chk_node_" & oNode.ReIndex & " " & CheckBoxState & " type=checkbox name=tv_chk_node_" & oNode.ReIndex & " " & oNode.CheckBoxDHTML & " >"
                                    oNode.HasCheckBox = True
                                    If CheckBoxState = "checked" Then
                                        oNode.Checked = True
                                    Else
                                        oNode.Checked = False
                                    End If
                                End If
                            End If
                        End If
                        If oNode.ReIndex = 1 Then
                            If m_ForceNavDHTML Then
                                tmpNodeSource = tmpNodeSource & "<A id=tv_nav_" & oNode.ReIndex & " " & tmpNavDHTML & " " & tmpPageStart & " ><IMG ALIGN=ABSMIDDLE SRC=""" & m_ImagePath & "tv_minusdotsbt.gif"" WIDTH=16 HEIGHT=20 BORDER=0></A>"
                            Else
                                tmpNodeSource = tmpNodeSource & "<A id=tv_nav_" & oNode.ReIndex & " " & tmpNavDHTML & " " & tmpPageStart & " HREF=""" & m_URL & m_QueryString & tmpNodeNavCode & "&" & tmpStyle & tmpNodeExpCode & tmpPageEnd & """ ><IMG ALIGN=ABSMIDDLE SRC=""" & m_ImagePath & "tv_minusdotsbt.gif"" WIDTH=16 HEIGHT=20 BORDER=0></A>"
                            End If
                        Else
                            If m_ForceNavDHTML Then
                                tmpNodeSource = tmpNodeSource & "<A id=tv_nav_" & oNode.ReIndex & " " & tmpNavDHTML & " " & tmpPageStart & " ><IMG ALIGN=ABSMIDDLE SRC=""" & m_ImagePath & "tv_minusdotsb.gif"" WIDTH=16 HEIGHT=20 BORDER=0></A>"
                            Else
                                tmpNodeSource = tmpNodeSource & "<A id=tv_nav_" & oNode.ReIndex & " " & tmpNavDHTML & " " & tmpPageStart & " HREF=""" & m_URL & m_QueryString & tmpNodeNavCode & "&" & tmpStyle & tmpNodeExpCode & tmpPageEnd & """ ><IMG ALIGN=ABSMIDDLE SRC=""" & m_ImagePath & "tv_minusdotsb.gif"" WIDTH=16 HEIGHT=20 BORDER=0></A>"
                            End If
                        End If
                    Else
                        If oNode.ReIndex = 1 Then
                            tmpNodeSource = tmpNodeSource & "<IMG ALIGN=ABSMIDDLE SRC=""" & m_ImagePath & "tv_dotsbt.gif"" WIDTH=16 HEIGHT=20 BORDER=0>"
                        Else
                            tmpNodeSource = tmpNodeSource & "<IMG ALIGN=ABSMIDDLE SRC=""" & m_ImagePath & "tv_dotsb.gif"" WIDTH=16 HEIGHT=20 BORDER=0>"
                        End If
                    End If
                    ' Marks this parent as the last among its siblings, so rows of its descendants
                    ' draw a spacer in its column.
                    oNode.LastNode = True
                Else
                    If Not LastNode.Relative = oNode.Relative Then
                        If Not (aspStyle = ASPCCTreeStyle.tvwTreelinesPictureText) And Not (aspStyle = ASPCCTreeStyle.tvwTreelinesText) Then
                            tmpNavDHTML = Replace(m_NavDHTML, "#TVK#", oNode.Key)
                            tmpNavDHTML = Replace(tmpNavDHTML, "#TVI#", oNode.ReIndex)
                            tmpNavDHTML = Replace(tmpNavDHTML, "#TV#", oNode.Key)
                            tmpNavDHTML = Replace(tmpNavDHTML, "#PAGE#", m_URL)
                            tmpNavDHTML = Replace(tmpNavDHTML, "#QUERYSTRING#", m_QueryString & tmpNodeNavCode & "&" & tmpStyle & tmpNodeExpCode & tmpPageEnd)
                            If m_LineStyle = ASPCCTreeLineStyle.tvwRootLines Then
                                If m_CheckBoxes Then
                                    If Not oNode.HasCheckBox Then
                                        If Request.Form("tv_chk_node_" & oNode.ReIndex) = "on" Then
                                            CheckBoxState = "checked"
                                        End If
                                        If Request.Form("tv_hid") <> "on" Then
                                            If oNode.Checked Then
                                                CheckBoxState = "checked"
                                            End If
                                        End If
                                        tmpNodeSource = tmpNodeSource & "<input id=tv_chk_node_" & oNode.ReIndex & " " & CheckBoxState & " type=checkbox name=tv_chk_node_" & oNode.ReIndex & " " & oNode.CheckBoxDHTML & " >"
                                        oNode.HasCheckBox = True
                                        If CheckBoxState = "checked" Then
                                            oNode.Checked = True
                                        Else
                                            oNode.Checked = False
                                        End If
                                    End If
                                End If
                            End If
                            If oNode.ReIndex = 1 Then
                                If m_ForceNavDHTML Then
                                    tmpNodeSource = tmpNodeSource & "<A id=tv_nav_" & oNode.ReIndex & " " & tmpNavDHTML & " " & tmpPageStart & " ><IMG ALIGN=ABSMIDDLE SRC=""" & m_ImagePath & "tv_minusdotsbt.gif"" WIDTH=16 HEIGHT=20 BORDER=0></A>"
                                Else
                                    tmpNodeSource = tmpNodeSource & "<A id=tv_nav_" & oNode.ReIndex & " " & tmpNavDHTML & " " & tmpPageStart & " HREF=""" & m_URL & m_QueryString & tmpNodeNavCode & "&" & tmpStyle & tmpNodeExpCode & tmpPageEnd & """ ><IMG ALIGN=ABSMIDDLE SRC=""" & m_ImagePath & "tv_minusdotsbt.gif"" WIDTH=16 HEIGHT=20 BORDER=0></A>"
                                End If
                            Else
                                If m_ForceNavDHTML Then
                                    tmpNodeSource = tmpNodeSource & "<A id=tv_nav_" & oNode.ReIndex & " " & tmpNavDHTML & " " & tmpPageStart & " ><IMG ALIGN=ABSMIDDLE SRC=""" & m_ImagePath & "tv_minusdotsb.gif"" WIDTH=16 HEIGHT=20 BORDER=0></A>"
                                Else
                                    tmpNodeSource = tmpNodeSource & "<A id=tv_nav_" & oNode.ReIndex & " " & tmpNavDHTML & " " & tmpPageStart & " HREF=""" & m_URL & m_QueryString & tmpNodeNavCode & "&" & tmpStyle & tmpNodeExpCode & tmpPageEnd & """ ><IMG ALIGN=ABSMIDDLE SRC=""" & m_ImagePath & "tv_minusdotsb.gif"" WIDTH=16 HEIGHT=20 BORDER=0></A>"
                                End If
                            End If
                        Else
                            If oNode.ReIndex = 1 Then
                                tmpNodeSource = tmpNodeSource & "<IMG ALIGN=ABSMIDDLE SRC=""" & m_ImagePath & "tv_dotsbt.gif"" WIDTH=16 HEIGHT=20 BORDER=0>"
                            Else
                                tmpNodeSource = tmpNodeSource & "<IMG ALIGN=ABSMIDDLE SRC=""" & m_ImagePath & "tv_dotsb.gif"" WIDTH=16 HEIGHT=20 BORDER=0>"
                            End If
                        End If
                        oNode.LastNode = True
                    Else
                        ' A parent with later siblings leaves LastNode unset, so its descendants
                        ' draw tv_dotsl.gif in its column.
                        If Not (aspStyle = ASPCCTreeStyle.tvwTreelinesPictureText) And Not (aspStyle = ASPCCTreeStyle.tvwTreelinesText) Then
                            tmpNavDHTML = Replace(m_NavDHTML, "#TVK#", oNode.Key)
                            tmpNavDHTML = Replace(tmpNavDHTML, "#TVI#", oNode.ReIndex)
                            tmpNavDHTML = Replace(tmpNavDHTML, "#TV#", oNode.Key)
                            tmpNavDHTML = Replace(tmpNavDHTML, "#PAGE#", m_URL)
                            tmpNavDHTML = Replace(tmpNavDHTML, "#QUERYSTRING#", m_QueryString & tmpNodeNavCode & "&" & tmpStyle & tmpNodeExpCode & tmpPageEnd)
                            If m_LineStyle = ASPCCTreeLineStyle.tvwRootLines Then
                                If m_CheckBoxes Then
                                    If Not oNode.HasCheckBox Then
                                        If Request.Form("tv_chk_node_" & oNode.ReIndex) = "on" Then
                                            CheckBoxState = "checked"
                                        End If
                                        If Request.Form("tv_hid") <> "on" Then
                                            If oNode.Checked Then
                                                CheckBoxState = "checked"
                                            End If
                                        End If
                                        tmpNodeSource = tmpNodeSource & "<input id=tv_chk_node_" & oNode.ReIndex & " " & CheckBoxState & " type=checkbox name=tv_chk_node_" & oNode.ReIndex & " " & oNode.CheckBoxDHTML & " >"
                                        oNode.HasCheckBox = True
                                        If CheckBoxState = "checked" Then
                                            oNode.Checked = True
                                        Else
                                            oNode.Checked = False
                                        End If
                                    End If
                                End If
                            End If
                            If oNode.ReIndex = 1 Then
                                If m_ForceNavDHTML Then
                                    tmpNodeSource = tmpNodeSource & "<A id=tv_nav_" & oNode.ReIndex & " " & tmpNavDHTML & " " & tmpPageStart & " ><IMG ALIGN=ABSMIDDLE SRC=""" & m_ImagePath & "tv_minusdotst.gif"" WIDTH=16 HEIGHT=20 BORDER=0></A>"
                                Else
                                    tmpNodeSource = tmpNodeSource & "<A id=tv_nav_" & oNode.ReIndex & " " & tmpNavDHTML & " " & tmpPageStart & " HREF=""" & m_URL & m_QueryString & tmpNodeNavCode & "&" & tmpStyle & tmpNodeExpCode & tmpPageEnd & """ ><IMG ALIGN=ABSMIDDLE SRC=""" & m_ImagePath & "tv_minusdotst.gif"" WIDTH=16 HEIGHT=20 BORDER=0></A>"
                                End If
                            Else
                                If m_ForceNavDHTML Then
                                    tmpNodeSource = tmpNodeSource & "<A id=tv_nav_" & oNode.ReIndex & " " & tmpNavDHTML & " " & tmpPageStart & " ><IMG ALIGN=ABSMIDDLE SRC=""" & m_ImagePath & "tv_minusdots.gif"" WIDTH=16 HEIGHT=20 BORDER=0></A>"
                                Else
                                    tmpNodeSource = tmpNodeSource & "<A id=tv_nav_" & oNode.ReIndex & " " & tmpNavDHTML & " " & tmpPageStart & " HREF=""" & m_URL & m_QueryString & tmpNodeNavCode & "&" & tmpStyle & tmpNodeExpCode & tmpPageEnd & """ ><IMG ALIGN=ABSMIDDLE SRC=""" & m_ImagePath & "tv_minusdots.gif"" WIDTH=16 HEIGHT=20 BORDER=0></A>"
                                End If
                            End If
                        Else
                            If oNode.ReIndex = 1 Then
                                tmpNodeSource = tmpNodeSource & "<IMG ALIGN=ABSMIDDLE SRC=""" & m_ImagePath & "tv_dotst.gif"" WIDTH=16 HEIGHT=20 BORDER=0>"
                            Else
                                tmpNodeSource = tmpNodeSource & "<IMG ALIGN=ABSMIDDLE SRC=""" & m_ImagePath & "tv_dots.gif"" WIDTH=16 HEIGHT=20 BORDER=0>"
                            End If
                        End If
                    End If
                End If
            Else
                ' Closed parents follow the same pattern, using plus images and Exp=Y.
                tmpNodeExpCode = "Exp=Y"
                If ExitFor = False Then
                    If Not (aspStyle = ASPCCTreeStyle.tvwTreelinesPictureText) And Not (aspStyle = ASPCCTreeStyle.tvwTreelinesText) Then
                        tmpNavDHTML = Replace(m_NavDHTML, "#TV#", oNode.Key)
                        tmpNavDHTML = Replace(tmpNavDHTML, "#TVK#", oNode.Key)
                        tmpNavDHTML = Replace(tmpNavDHTML, "#TVI#", oNode.ReIndex)
                        tmpNavDHTML = Replace(tmpNavDHTML, "#PAGE#", m_URL)
                        tmpNavDHTML = Replace(tmpNavDHTML, "#QUERYSTRING#", m_QueryString & tmpNodeNavCode & "&" & tmpStyle & tmpNodeExpCode & tmpPageEnd)
                        If m_LineStyle = ASPCCTreeLineStyle.tvwRootLines Then
                            If m_CheckBoxes Then
                                If Not oNode.HasCheckBox Then
                                    If Request.Form("tv_chk_node_" & oNode.ReIndex) = "on" Then
                                        CheckBoxState = "checked"
                                    End If
                                    If Request.Form("tv_hid") <> "on" Then
                                        If oNode.Checked Then
                                            CheckBoxState = "checked"
                                        End If
                                    End If
                                    tmpNodeSource = tmpNodeSource & "<input id=tv_chk_node_" & oNode.ReIndex & " " & CheckBoxState & " type=checkbox name=tv_chk_node_" & oNode.ReIndex & " " & oNode.CheckBoxDHTML & " >"
                                    oNode.HasCheckBox = True
                                    If CheckBoxState = "checked" Then
                                        oNode.Checked = True
                                    Else
                                        oNode.Checked = False
                                    End If
                                End If
                            End If
                        End If
                        If oNode.ReIndex = 1 Then
                            If m_ForceNavDHTML Then
                                tmpNodeSource = tmpNodeSource & "<A id=tv_nav_" & oNode.ReIndex & " " & tmpNavDHTML & " " & tmpPageStart & " ><IMG ALIGN=ABSMIDDLE SRC=""" & m_ImagePath & "tv_plusdotsbt.gif"" WIDTH=16 HEIGHT=20 BORDER=0></A>"
                            Else
                                tmpNodeSource = tmpNodeSource & "<A id=tv_nav_" & oNode.ReIndex & " " & tmpNavDHTML & " " & tmpPageStart & " HREF=""" & m_URL & m_QueryString & tmpNodeNavCode & "&" & tmpStyle & tmpNodeExpCode & tmpPageEnd & """ ><IMG ALIGN=ABSMIDDLE SRC=""" & m_ImagePath & "tv_plusdotsbt.gif"" WIDTH=16 HEIGHT=20 BORDER=0></A>"
                            End If
                        Else
                            If m_ForceNavDHTML Then
                                tmpNodeSource = tmpNodeSource & "<A id=tv_nav_" & oNode.ReIndex & " " & tmpNavDHTML & " " & tmpPageStart & " ><IMG ALIGN=ABSMIDDLE SRC=""" & m_ImagePath & "tv_plusdotsb.gif"" WIDTH=16 HEIGHT=20 BORDER=0></A>"
                            Else
                                tmpNodeSource = tmpNodeSource & "<A id=tv_nav_" & oNode.ReIndex & " " & tmpNavDHTML & " " & tmpPageStart & " HREF=""" & m_URL & m_QueryString & tmpNodeNavCode & "&" & tmpStyle & tmpNodeExpCode & tmpPageEnd & """ ><IMG ALIGN=ABSMIDDLE SRC=""" & m_ImagePath & "tv_plusdotsb.gif"" WIDTH=16 HEIGHT=20 BORDER=0></A>"
                            End If
                        End If
                    Else
                        If oNode.ReIndex = 1 Then
                            tmpNodeSource = tmpNodeSource & "<IMG ALIGN=ABSMIDDLE SRC=""" & m_ImagePath & "tv_dotsbt.gif"" WIDTH=16 HEIGHT=20 BORDER=0>"
                        Else
                            tmpNodeSource = tmpNodeSource & "<IMG ALIGN=ABSMIDDLE SRC=""" & m_ImagePath & "tv_dotsb.gif"" WIDTH=16 HEIGHT=20 BORDER=0>"
                        End If
                    End If
                    oNode.LastNode = True
                Else
                    If Not LastNode.Relative = oNode.Relative Then
                        If Not (aspStyle = ASPCCTreeStyle.tvwTreelinesPictureText) And Not (aspStyle = ASPCCTreeStyle.tvwTreelinesText) Then
                            tmpNavDHTML = Replace(m_NavDHTML, "#TV#", oNode.Key)
                            tmpNavDHTML = Replace(tmpNavDHTML, "#TVK#", oNode.Key)
                            tmpNavDHTML = Replace(tmpNavDHTML, "#TVI#", oNode.ReIndex)
                            tmpNavDHTML = Replace(tmpNavDHTML, "#PAGE#", m_URL)
                            tmpNavDHTML = Replace(tmpNavDHTML, "#QUERYSTRING#", m_QueryString & tmpNodeNavCode & "&" & tmpStyle & tmpNodeExpCode & tmpPageEnd)
                            If m_LineStyle = ASPCCTreeLineStyle.tvwRootLines Then
                                If m_CheckBoxes Then
                                    If Not oNode.HasCheckBox Then
                                        If Request.Form("tv_chk_node_" & oNode.ReIndex) = "on" Then
                                            CheckBoxState = "checked"
                                        End If
                                        If Request.Form("tv_hid") <> "on" Then
                                            If oNode.Checked Then
                                                CheckBoxState = "checked"
                                            End If
                                        End If
                                        tmpNodeSource = tmpNodeSource & "<input id=tv_chk_node_" & oNode.ReIndex & " " & CheckBoxState & " type=checkbox name=tv_chk_node_" & oNode.ReIndex & " " & oNode.CheckBoxDHTML & " >"
                                        oNode.HasCheckBox = True
                                        If CheckBoxState = "checked" Then
                                            oNode.Checked = True
                                        Else
                                            oNode.Checked = False
                                        End If
                                    End If
                                End If
                            End If
                            If oNode.ReIndex = 1 Then
                                If m_ForceNavDHTML Then
                                    tmpNodeSource = tmpNodeSource & "<A id=tv_nav_" & oNode.ReIndex & " " & tmpNavDHTML & " " & tmpPageStart & " ><IMG ALIGN=ABSMIDDLE SRC=""" & m_ImagePath & "tv_plusdotsbt.gif"" WIDTH=16 HEIGHT=20 BORDER=0></A>"
                                Else
                                    tmpNodeSource = tmpNodeSource & "<A id=tv_nav_" & oNode.ReIndex & " " & tmpNavDHTML & " " & tmpPageStart & " HREF=""" & m_URL & m_QueryString & tmpNodeNavCode & "&" & tmpStyle & tmpNodeExpCode & tmpPageEnd & """ ><IMG ALIGN=ABSMIDDLE SRC=""" & m_ImagePath & "tv_plusdotsbt.gif"" WIDTH=16 HEIGHT=20 BORDER=0></A>"
                                End If
                            Else
                                If m_ForceNavDHTML Then
                                    tmpNodeSource = tmpNodeSource & "<A id=tv_nav_" & oNode.ReIndex & " " & tmpNavDHTML & " " & tmpPageStart & " ><IMG ALIGN=ABSMIDDLE SRC=""" & m_ImagePath & "tv_plusdotsb.gif"" WIDTH=16 HEIGHT=20 BORDER=0></A>"
                                Else
                                    tmpNodeSource = tmpNodeSource & "<A id=tv_nav_" & oNode.ReIndex & " " & tmpNavDHTML & " " & tmpPageStart & " HREF=""" & m_URL & m_QueryString & tmpNodeNavCode & "&" & tmpStyle & tmpNodeExpCode & tmpPageEnd & """ ><IMG ALIGN=ABSMIDDLE SRC=""" & m_ImagePath & "tv_plusdotsb.gif"" WIDTH=16 HEIGHT=20 BORDER=0></A>"
                                End If
                            End If
                        Else
                            If oNode.ReIndex = 1 Then
                                tmpNodeSource = tmpNodeSource & "<IMG ALIGN=ABSMIDDLE SRC=""" & m_ImagePath & "tv_dotsbt.gif"" WIDTH=16 HEIGHT=20 BORDER=0>"
                            Else
                                tmpNodeSource = tmpNodeSource & "<IMG ALIGN=ABSMIDDLE SRC=""" & m_ImagePath & "tv_dotsb.gif"" WIDTH=16 HEIGHT=20 BORDER=0>"
                            End If
                        End If
                        oNode.LastNode = True
                    Else
                        If Not (aspStyle = ASPCCTreeStyle.tvwTreelinesPictureText) And Not (aspStyle = ASPCCTreeStyle.tvwTreelinesText) Then
                            tmpNavDHTML = Replace(m_NavDHTML, "#TV#", oNode.Key)
                            tmpNavDHTML = Replace(tmpNavDHTML, "#TVK#", oNode.Key)
                            tmpNavDHTML = Replace(tmpNavDHTML, "#TVI#", oNode.ReIndex)
                            tmpNavDHTML = Replace(tmpNavDHTML, "#PAGE#", m_URL)
                            tmpNavDHTML = Replace(tmpNavDHTML, "#QUERYSTRING#", m_QueryString & tmpNodeNavCode & "&" & tmpStyle & tmpNodeExpCode & tmpPageEnd)
                            If m_LineStyle = ASPCCTreeLineStyle.tvwRootLines Then
                                If m_CheckBoxes Then
                                    If Not oNode.HasCheckBox Then
                                        If Request.Form("tv_chk_node_" & oNode.ReIndex) = "on" Then
                                            CheckBoxState = "checked"
                                        End If
                                        If Request.Form("tv_hid") <> "on" Then
                                            If oNode.Checked Then
                                                CheckBoxState = "checked"
                                            End If
                                        End If
                                        tmpNodeSource = tmpNodeSource & "<input id=tv_chk_node_" & oNode.ReIndex & " " & CheckBoxState & " type=checkbox name=tv_chk_node_" & oNode.ReIndex & " " & oNode.CheckBoxDHTML & " >"
                                        oNode.HasCheckBox = True
                                        If CheckBoxState = "checked" Then
                                            oNode.Checked = True
                                        Else
                                            oNode.Checked = False
                                        End If
                                    End If
                                End If
                            End If
                            If oNode.ReIndex = 1 Then
                                If m_ForceNavDHTML Then
                                    tmpNodeSource = tmpNodeSource & "<A id=tv_nav_" & oNode.ReIndex & " " & tmpNavDHTML & " " & tmpPageStart & " ><IMG ALIGN=ABSMIDDLE SRC=""" & m_ImagePath & "tv_plusdotst.gif"" WIDTH=16 HEIGHT=20 BORDER=0></A>"
                                Else
                                    tmpNodeSource = tmpNodeSource & "<A id=tv_nav_" & oNode.ReIndex & " " & tmpNavDHTML & " " & tmpPageStart & " HREF=""" & m_URL & m_QueryString & tmpNodeNavCode & "&" & tmpStyle & tmpNodeExpCode & tmpPageEnd & """ ><IMG ALIGN=ABSMIDDLE SRC=""" & m_ImagePath & "tv_plusdotst.gif"" WIDTH=16 HEIGHT=20 BORDER=0></A>"
                                End If
                            Else
                                If m_ForceNavDHTML Then
                                    tmpNodeSource = tmpNodeSource & "<A id=tv_nav_" & oNode.ReIndex & " " & tmpNavDHTML & " " & tmpPageStart & " ><IMG ALIGN=ABSMIDDLE SRC=""" & m_ImagePath & "tv_plusdots.gif"" WIDTH=16 HEIGHT=20 BORDER=0></A>"
                                Else
                                    tmpNodeSource = tmpNodeSource & "<A id=tv_nav_" & oNode.ReIndex & " " & tmpNavDHTML & " " & tmpPageStart & " HREF=""" & m_URL & m_QueryString & tmpNodeNavCode & "&" & tmpStyle & tmpNodeExpCode & tmpPageEnd & """ ><IMG ALIGN=ABSMIDDLE SRC=""" & m_ImagePath & "tv_plusdots.gif"" WIDTH=16 HEIGHT=20 BORDER=0></A>"
                                End If
                            End If
                        Else
                            If oNode.ReIndex = 1 Then
                                tmpNodeSource = tmpNodeSource & "<IMG ALIGN=ABSMIDDLE SRC=""" & m_ImagePath & "tv_dotst.gif"" WIDTH=16 HEIGHT=20 BORDER=0>"
                            Else
                                tmpNodeSource = tmpNodeSource & "<IMG ALIGN=ABSMIDDLE SRC=""" & m_ImagePath & "tv_dots.gif"" WIDTH=16 HEIGHT=20 BORDER=0>"
                            End If
                        End If
                    End If
                End If
            End If
        Else
            ' A leaf gets tv_dotsb.gif when it ends the collection or the next node is shallower,
            ' tv_dotst.gif when it is first, and tv_dots.gif otherwise.
            If oNode.ReIndex >= m_Nodes.Count Then
                tmpNodeSource = tmpNodeSource & "<IMG ALIGN=ABSMIDDLE SRC=""" & m_ImagePath & "tv_dotsb.gif"" WIDTH=16 HEIGHT=20 BORDER=0>"
            Else
                If m_Nodes(oNode.ReIndex + 1).Level < oNode.Level Then
                    tmpNodeSource = tmpNodeSource & "<IMG ALIGN=ABSMIDDLE SRC=""" & m_ImagePath & "tv_dotsb.gif"" WIDTH=16 HEIGHT=20 BORDER=0>"
                ElseIf oNode.ReIndex = 1 Then
                    tmpNodeSource = tmpNodeSource & "<IMG ALIGN=ABSMIDDLE SRC=""" & m_ImagePath & "tv_dotst.gif"" WIDTH=16 HEIGHT=20 BORDER=0>"
                Else
                    tmpNodeSource = tmpNodeSource & "<IMG ALIGN=ABSMIDDLE SRC=""" & m_ImagePath & "tv_dots.gif"" WIDTH=16 HEIGHT=20 BORDER=0>"
                End If
            End If
        End If
        LastNode = Nothing
    End Sub

    ''' <summary>
    ''' Builds m_QueryString, the query part that every expander and selection link starts with. In
    ''' multi-expand mode it carries the request's expanded keys, minus those made redundant or kept
    ''' shut by the current selection, plus parents from m_InitialExpandQuery and the selected node
    ''' or its parent. User pairs are appended in both modes, and the result is empty or begins with
    ''' "?".
    ''' </summary>
    Private Sub RenderIntialise()
        Dim Items, InitialList
        Dim bSelect As Boolean, ExitFor As Boolean, i As Integer
        Dim LastNode As ASPNode
        Dim tmpQueryString As String
        If Not m_SingleSelect Then
            Items = Split(Request.QueryString(m_ComponentID), ",")
            tmpQueryString = "&" & m_ComponentID & "="
            For i = 0 To UBound(Items)
                ' Keys on the selected node's own chain are left out here. The selected node or
                ' its parent is added at the end, and on the next request Show reopens the rest of
                ' the chain from the selection.
                If Items(i) <> "" Then
                    bSelect = False
                    ExitFor = False
                    LastNode = m_SelectedNode
                    Do While Not LastNode Is Nothing
                        If CStr(Items(i)) = LastNode.Key Then
                            bSelect = True
                            Exit Do
                        End If
                        LastNode = LastNode.Parent
                    Loop

                    On Error Resume Next
                    LastNode = m_Nodes(Items(i))
                    If Not LastNode Is Nothing Then
                        On Error GoTo 0
                        ' As in Show, a listed node below a closed selected node is dropped so
                        ' that the collapse holds on the next request.
                        If m_SelectedNode.Expanded = False And (LastNode.Level > m_SelectedNode.Level) Then
                            Do While Not LastNode.Parent Is Nothing
                                If LastNode.Parent.Key = m_SelectedNode.Key Then
                                    ExitFor = True
                                    Exit Do
                                End If
                                LastNode = LastNode.Parent
                            Loop
                        End If
                        If Not (bSelect) And Not (ExitFor) Then
                            tmpQueryString = tmpQueryString & Items(i) & ","
                        End If
                    End If
                End If
            Next
            ' Adds the parent of each recorded key unless that parent is the selected node, which
            ' is handled next. The trailing comma is removed first, so "x,y," splits into x and y
            ' with no empty entry.
            If Not m_InitialExpandQuery = "" Then
                If Right(m_InitialExpandQuery, 1) = "," Then
                    m_InitialExpandQuery = Mid(m_InitialExpandQuery, 1, Len(m_InitialExpandQuery) - 1)
                End If
                InitialList = Split(m_InitialExpandQuery, ",")
                For i = 0 To UBound(InitialList)
                    LastNode = m_Nodes(InitialList(i))
                    If Not LastNode.Parent Is Nothing Then
                        If Not (m_SelectedNode.Key = LastNode.Parent.Key) Then
                            tmpQueryString = tmpQueryString & LastNode.Parent.Key & ","
                        End If
                    End If
                Next

            End If
            ' An open selected node is listed itself; a closed one lists its parent, so the branch
            ' holding it stays open.
            If m_SelectedNode.Expanded Then
                tmpQueryString = tmpQueryString & m_SelectedNode.Key & ","
            Else
                If Not (m_SelectedNode.Parent Is Nothing) Then
                    tmpQueryString = tmpQueryString & m_SelectedNode.Parent.Key & ","
                End If
            End If

            If Len(tmpQueryString) = 0 Then
                If m_SelectedNode.Expanded Then
                    tmpQueryString = tmpQueryString & m_SelectedNode.Key & ","
                End If
            End If

            ' If nothing was added, only the prefix remains and it is dropped. Otherwise the
            ' leading "&" becomes "?" and the last comma is removed: "&Node=a,c," becomes
            ' "?Node=a,c".
            If tmpQueryString = "&" & m_ComponentID & "=" Then
                tmpQueryString = ""
            End If
            If Left(tmpQueryString, 1) = "&" Then
                Mid(tmpQueryString, 1, 1) = "?"
            End If

            If Right(tmpQueryString, 1) = "," Then
                tmpQueryString = Mid(tmpQueryString, 1, Len(tmpQueryString) - 1)
            End If

            m_QueryString = tmpQueryString
        End If
        ' User pairs follow the tree state: "?Node=a" with pairs "&x=1" gives "?Node=a&x=1", and
        ' with no tree state the result is "?x=1". The leading "&" is also removed from
        ' m_UserQueryString itself.
        If Trim(m_UserQueryString) <> "" Then
            If Left(m_UserQueryString, 1) = "&" Then
                m_UserQueryString = Mid(m_UserQueryString, 2)
            End If
            If Trim(m_QueryString) <> "" Then
                m_QueryString = m_QueryString & "&" & m_UserQueryString
            Else
                m_QueryString = "?" & m_UserQueryString
            End If
        End If
        LastNode = Nothing
        Items = Nothing
    End Sub

    ''' <summary>
    ''' Carries another tree's state through this tree's links. Every value of the other ID's
    ''' parameter, its "s" parameter and its Exp parameter are URL-encoded into m_UserQueryString.
    ''' For ID "Menu" and a request with Menu=a,b&amp;sMenu=c&amp;MenuExp=Y, it appends
    ''' "Menu=a%2cb&amp;sMenu=c&amp;MenuExp=Y". Absent values give empty assignments such as
    ''' "sMenu=".
    ''' </summary>
    Public Sub KeepComponent(ByRef ComponentID)
        Dim Item
        Dim ID As String
        ID = ComponentID
        If Trim(ID) = "" Then Exit Sub
        ' Adds an "&" after earlier pairs. A leading "&" is not needed, because Show adds one when
        ' it is missing and RenderIntialise strips one when it is present.
        If Trim(m_UserQueryString) <> "" Then
            If Right(m_UserQueryString, 1) <> "&" Then
                m_UserQueryString = m_UserQueryString & "&"
            End If
        End If
        ' GetValues returns Nothing for an absent parameter, so an empty array is used instead and
        ' the loop adds nothing.
        For Each Item In If(Request.QueryString.GetValues(ID), New String() {})
            m_UserQueryString = m_UserQueryString & ID & "=" & System.Web.HttpUtility.UrlEncode(CStr(Item)) & "&"
        Next
        m_UserQueryString = m_UserQueryString & "s" & ID & "=" & System.Web.HttpUtility.UrlEncode(CStr(Request.QueryString("s" & ID))) & "&" & ID & "Exp=" & System.Web.HttpUtility.UrlEncode(CStr(Request.QueryString(ID & "Exp")))
        Item = Nothing
    End Sub

    ''' <summary>
    ''' Releases the node collection and the selected node through their own Unload methods, then
    ''' drops the request and response. Errors are ignored, so each later step still runs when an
    ''' earlier one fails.
    ''' </summary>
    Public Sub Unload()
        On Error Resume Next
        If Not m_Nodes Is Nothing Then
            m_Nodes.Unload()
            m_Nodes = Nothing
        End If
        If Not m_SelectedNode Is Nothing Then
            m_SelectedNode.Unload()
            m_SelectedNode = Nothing
        End If
        Response = Nothing
        Request = Nothing
    End Sub

    ''' <summary>
    ''' Hands the request and response objects to the tree. This must come before Show, which reads
    ''' the URL, user agent, query and form through them. Always returns 1.
    ''' </summary>
    Public Function RunWithinCOM(ByRef ExternalRequestObject As Object, ByRef ExternalResponseObject As Object) As Integer
        Request = ExternalRequestObject
        Response = ExternalResponseObject
        RunWithinCOM = 1
    End Function

    ''' <summary>
    ''' Trees start visible. Every other setting starts at its type's default, which means text-only
    ''' style with tree lines, no checkboxes, and an empty ID that Show turns into "Node".
    ''' </summary>
    Public Sub New()
        m_Visible = True
    End Sub

End Class
