Imports System.Web
Imports System.Web.Hosting

''' <summary>
''' Builds small trees, renders them against hosted requests and checks the exact HTML, links and
''' selection state that the query string and posted form produce.
''' </summary>
Public Class TreeViewTests
    ' Mail > (Inbox > Work), Sent; Work is added last and must still follow Inbox.
    Private Shared Function NewTree(ByVal eStyle As CylaTia.ASPTreeView.ASPCCTreeStyle) As CylaTia.ASPTreeView
        Dim oTree As New CylaTia.ASPTreeView
        oTree.Style = eStyle
        oTree.LineStyle = CylaTia.ASPTreeView.ASPCCTreeLineStyle.tvwRootLines
        oTree.ImagePath = "img"
        oTree.PathSeparator = "/"
        oTree.Nodes.Add(, , "r", "Mail", "folder.gif", "open.gif")
        oTree.Nodes.Add("r", CylaTia.ASPTreeView.ASPCCTreeRelationship.tvwChild, "a", "Inbox", "folder.gif", "open.gif")
        oTree.Nodes.Add("r", CylaTia.ASPTreeView.ASPCCTreeRelationship.tvwChild, "b", "Sent", "folder.gif")
        ' Work is added last, after Sent, so rendering has to place children by parent and not by
        ' insertion order.
        oTree.Nodes.Add("a", CylaTia.ASPTreeView.ASPCCTreeRelationship.tvwChild, "a1", "Work", "folder.gif")
        Return oTree
    End Function

    ' Joins the view to a request and a response; returns what the response receives.
    Private Shared Function Connect(ByVal oTree As CylaTia.ASPTreeView, ByVal sQuery As String, Optional ByVal sForm As String = Nothing) As StringWriter
        Connect = New StringWriter
        ' Without a form, a GET request carries the query. With one, a form post is built. Either
        ' way the response writes into the StringWriter that Connect returns, and RunWithinCOM
        ' attaches both to the tree.
        oTree.RunWithinCOM(New HttpContext(If(sForm Is Nothing, New HostedRequest("/app", "GET", "tree.aspx", sQuery, TextWriter.Null), HostedRequest.Form("/app", "tree.aspx", sQuery, sForm))).Request, New HttpResponse(Connect))
    End Function

    Private Shared Function Render(ByVal oTree As CylaTia.ASPTreeView, ByVal sQuery As String, Optional ByVal sForm As String = Nothing) As String
        Dim oOut As StringWriter = Connect(oTree, sQuery, sForm)
        ' Show writes the markup to the attached response, so Render returns exactly what the page
        ' would receive.
        oTree.Show()
        Return oOut.ToString()
    End Function

    Private Const Lines As CylaTia.ASPTreeView.ASPCCTreeStyle = CylaTia.ASPTreeView.ASPCCTreeStyle.tvwTreelinesPlusMinusPictureText

    Private Shared Function Img(ByVal sName As String) As String
        ' The markup the tests expect for each 16 by 20 line or plus/minus image.
        Return "<IMG ALIGN=ABSMIDDLE SRC=""img/" & sName & """ WIDTH=16 HEIGHT=20 BORDER=0>"
    End Function

    <Fact>
    Public Sub ShowRendersTheVisibleNodesAndExpandsTheChosenOne()
        Dim oTree = NewTree(Lines)
        ' No query: only the collapsed root is drawn. Its plus link asks to expand it with
        ' sNode=r&Exp=Y, and Inbox is not drawn.
        Dim sHtml As String = Render(oTree, "")
        Assert.StartsWith("<div id=tv_vis ><div id=tv_pos ><nobr><span Class="""" >", sHtml)
        Assert.Contains("<A id=tv_nav_1   HREF=""tree.aspx?sNode=r&Exp=Y"" >" & Img("tv_plusdotsbt.gif") & "</A>", sHtml)
        Assert.Contains("SRC=""img/folder.gif"" WIDTH=16 HEIGHT=16 BORDER=0>", sHtml)
        Assert.Contains(">Mail<BR>", sHtml)
        Assert.DoesNotContain("Inbox", sHtml)

        ' the link of the plus image: the root opens, its children show, the grandchild not yet
        oTree = NewTree(Lines)
        ' Expanding the root shows its children. Inbox's link carries Node=r, the current node,
        ' with its own sNode, and Sent, having no children, gets a plain line image and no plus.
        sHtml = Render(oTree, "sNode=r&Exp=Y")
        Assert.Contains(Img("tv_minusdotsbt.gif"), sHtml)
        Assert.Contains("SRC=""img/open.gif""", sHtml)
        Assert.Contains(Img("tv_space.gif") & "<A id=tv_nav_2   HREF=""tree.aspx?Node=r&sNode=a&Exp=Y"" >" & Img("tv_plusdots.gif") & "</A>", sHtml)
        Assert.Contains(Img("tv_space.gif") & Img("tv_dotsb.gif"), sHtml)
        Assert.DoesNotContain("Work", sHtml)
        Assert.Equal("r", oTree.SelectedItem.Key)

        ' Work, added after Sent, shows under Inbox with Inbox's line beside it
        oTree = NewTree(Lines)
        ' With Inbox expanded, its link now collapses it (Exp=N). Work's row has a vertical line
        ' for Inbox's level because Sent still follows, then the end-line image because Work is
        ' Inbox's last child.
        sHtml = Render(oTree, "Node=r&sNode=a&Exp=Y")
        Assert.Contains("HREF=""tree.aspx?Node=a&sNode=a&Exp=N"" >" & Img("tv_minusdots.gif"), sHtml)
        Assert.Contains(Img("tv_space.gif") & Img("tv_dotsl.gif") & Img("tv_dotsb.gif") & "<IMG ALIGN=ABSMIDDLE  SRC=""img/folder.gif""", sHtml)
        ' The expected order is Mail's children in order, each followed by its own children:
        ' Inbox, Work, then Sent.
        Assert.True(sHtml.IndexOf(">Inbox<") < sHtml.IndexOf(">Work<") AndAlso sHtml.IndexOf(">Work<") < sHtml.IndexOf(">Sent<"))
        Assert.Equal("a", oTree.SelectedItem.Key)
        ' FullPath joins the node texts from the root with the "/" set as PathSeparator.
        Assert.Equal("Mail/Inbox", oTree.SelectedItem.FullPath)

        ' Nodes that open the tree through their own link: one "?" in each link, whatever came before
        oTree = NewTree(Lines)
        oTree.Nodes("r").URLNavigateTree = True
        oTree.Nodes("a").URLNavigateTree = True
        sHtml = Render(oTree, "")
        ' The node's own URL is the page with "?&sNode=...&Exp=Y", and the root's link still has
        ' exactly one "?".
        Assert.Equal("tree.aspx?&sNode=a&Exp=Y", oTree.Nodes("a").URL)
        Assert.Contains("HREF=""tree.aspx?sNode=r&Exp=Y""", sHtml)
    End Sub

    <Fact>
    Public Sub ViewSourceReturnsTheMarkupInsteadOfWritingIt()
        Dim oTree = NewTree(Lines)
        ' A hidden tree is rendered with display:none on the outer div.
        oTree.Visible = False
        Dim oOut As StringWriter = Connect(oTree, "sNode=a&Exp=Y")
        Dim sSource As String = oTree.ViewSource()
        ' ViewSource builds the markup without writing it to the response, which stays empty.
        Assert.Equal("", oOut.ToString())
        Assert.StartsWith("<div id=tv_vis style=""display:none""><div id=tv_pos ><nobr>", sSource)

        oTree = NewTree(Lines)
        oTree.Visible = False
        ' Rendering an identical hidden tree with the same query gives the same string, so Show
        ' writes what ViewSource returns.
        Assert.Equal(Render(oTree, "sNode=a&Exp=Y"), sSource)
    End Sub

    <Fact>
    Public Sub KeepComponentCarriesTheOtherTreeInTheLinks()
        Dim oTree = NewTree(Lines)
        Dim oOut As StringWriter = Connect(oTree, "sNode=a&Exp=Y&Tree2=x1&sTree2=x1&Tree2Exp=Y")
        oTree.KeepComponent("Tree2")
        oTree.Show()
        ' KeepComponent copies the other tree's three parameters from the request into every link,
        ' after Node and before this tree's own sNode and Exp.
        Assert.Contains("HREF=""tree.aspx?Node=a&Tree2=x1&sTree2=x1&Tree2Exp=Y&sNode=r&Exp=N""", oOut.ToString())

        ' the other tree not in the request yet
        oTree = NewTree(Lines)
        oOut = Connect(oTree, "sNode=a&Exp=Y")
        oTree.KeepComponent("Tree2")
        oTree.Show()
        ' When the other tree is absent from the request, Tree2 is left out, but sTree2 and
        ' Tree2Exp are still written with empty values.
        Assert.Contains("HREF=""tree.aspx?Node=a&sTree2=&Tree2Exp=&sNode=r&Exp=N""", oOut.ToString())
    End Sub

    <Fact>
    Public Sub CheckBoxesKeepThePostedForm()
        Dim oTree = NewTree(Lines)
        oTree.CheckBoxes = True
        oTree.Nodes("b").Checked = True
        Dim sHtml As String = Render(oTree, "sNode=a&Exp=Y")
        Assert.Contains("<input id=tv_chk_node_3  type=checkbox", sHtml)
        ' Checkbox ids count nodes in display order: Mail 1, Inbox 2, Work 3, Sent 4. Only Sent
        ' starts checked.
        Assert.Contains("<input id=tv_chk_node_4 checked type=checkbox", sHtml)

        ' posted back: the form decides, not the node's own state
        oTree = NewTree(Lines)
        oTree.CheckBoxes = True
        oTree.Nodes("b").Checked = True
        ' tv_hid marks the posted form. Only Work's box is posted, so Sent, though set checked in
        ' code, renders unchecked, and both node states are updated from the form.
        sHtml = Render(oTree, "sNode=a&Exp=Y", "tv_hid=on&tv_chk_node_3=on")
        Assert.Contains("<input id=tv_chk_node_3 checked type=checkbox", sHtml)
        Assert.Contains("<input id=tv_chk_node_4  type=checkbox", sHtml)
        Assert.True(oTree.Nodes("a1").Checked)
        Assert.False(oTree.Nodes("b").Checked)
    End Sub

    <Fact>
    Public Sub StylesWithoutLinesOrPictures()
        Dim oTree = NewTree(CylaTia.ASPTreeView.ASPCCTreeStyle.tvwTextOnly)
        Dim sHtml As String = Render(oTree, "sNode=a&Exp=Y")
        Assert.Contains("<A id=tv_1  Class=""""  HREF=""tree.aspx?Node=a&sNode=r&Exp=N"" >", sHtml)
        ' Text only: the link sits on the text itself. Work, two levels down, is indented with a
        ' 32-pixel spacer and a 5-pixel gap, with no line, plus/minus or picture images.
        Assert.Contains("<IMG ALIGN=ABSMIDDLE SRC=""img/tv_space.gif"" WIDTH=32 HEIGHT=20 BORDER=0><IMG ALIGN=ABSMIDDLE SRC=""img/tv_space.gif"" WIDTH=5 HEIGHT=1 BORDER=0>Work<BR>", sHtml)
        Assert.DoesNotContain("tv_dots", sHtml)
        Assert.DoesNotContain("tv_minus", sHtml)
        Assert.DoesNotContain("folder.gif", sHtml)

        oTree = NewTree(CylaTia.ASPTreeView.ASPCCTreeStyle.tvwPlusMinusText)
        sHtml = Render(oTree, "sNode=a&Exp=Y")
        ' Plus/minus without lines uses the plain minus image instead of the dotted one.
        Assert.Contains("HREF=""tree.aspx?Node=a&sNode=a&Exp=N"" >" & Img("tv_minus.gif") & "</A>", sHtml)
        Assert.DoesNotContain("tv_dots", sHtml)
        Assert.DoesNotContain("folder.gif", sHtml)
    End Sub
End Class
