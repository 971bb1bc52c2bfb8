' Renders a horizontal tab bar as nested HTML tables from the titles and URLs added with AddNode,
' using the graphic-path fields for tab edges. Show walks the tabs in order, and GenerateTabLayout
' emits the cells for one tab. It picks that tab's left-edge graphic by whether the tab, or the
' one before it, is SelectedIndex. SelectedIndex is 1-based to match the Collection items, and a
' value outside 1 to the tab count selects no tab.
Option Explicit On
Public Class TabBar

#Region "Public properties"

    ' control properties, relevant graphic locations (default graphic location is IMAGES)
    Public UseSubmitFunction As Boolean
    Public TabOffEndGraphic As String
    Public TabBGEndGraphic As String
    Public TabOffStartGraphic As String
    Public TabOffToOnGraphic As String
    Public TabOnBGGraphic As String
    Public TabOffBGGraphic As String
    Public TabOnStartGraphic As String
    Public TabOnEndGraphic As String
    Public TabOffToOffGraphic As String
    Public TabOnToOffGraphic As String
    ''' <summary>
    ''' The tab at this position is drawn bold, with a link to "#" instead of its URL.
    ''' </summary>
    Public SelectedIndex As Integer
#End Region

    ' ============================================================================================================
    '       Variable Declarations
    ' ============================================================================================================
    Private Titles As New Collection                     ' titles to display on the tabs
    ''' <summary>
    ''' Items stay in insertion order and are indexed from 1, in step with Titles.
    ''' </summary>
    Private URLs As New Collection                       ' url's for the tabs


#Region "Public functions and method"
    ' ============================================================================================================
    ' Function: Show
    '
    ' ============================================================================================================
    Public Function Show(Optional ByVal UseSubmit As Boolean = False) As String
        Dim Sresults As String = ""
        Dim iIndex As Long
        ' The argument overwrites the public field, so setting UseSubmitFunction directly before
        ' Show has no effect.
        UseSubmitFunction = UseSubmit
        Sresults = Sresults & "<TABLE NOWRAP background=""" & TabBGEndGraphic & """ width=100% CELLPADDING=0 CELLSPACING=0 BORDER=0>"
        Sresults = Sresults & "<TR NOWRAP><TD NOWRAP class=ME_TabbarBackground><TABLE NOWRAP class=ME_Tabbar"
        Sresults = Sresults & " NAME='TabBar' CELLPADDING=0 CELLSPACING=0 BORDER=0><TR NOWRAP>"
        ' calcluate number of tabs to show:
        If Titles.Count > 0 Then
            For iIndex = 1 To Titles.Count
                Sresults = Sresults & GenerateTabLayout(iIndex)
            Next iIndex
        End If

        Sresults = Sresults & "</TR></TABLE></TD></TR></TABLE>"

        Return Sresults
    End Function

    ' ============================================================================================================
    '       Sub: AddNode
    '               Adds a new tab and it's link to the tab bar
    ' ============================================================================================================
    Public Function AddNode(ByRef [Title] As Object, ByRef [URL] As Object) As Integer
        ' Each title and URL also serves as its own key, so adding a duplicate title or URL
        ' throws.
        Titles.Add(Title, CType(Title, String))
        URLs.Add(URL, CType(URL, String))
        Return 1
    End Function

    Private Function GenerateTabLayout(ByRef iTabNo As Integer) As String
        ' ============================================================================================================
        '   Function: GenerateTabLayout
        '      Returns the relevant HTML string for this tab
        ' ============================================================================================================
        Dim sLayout As String = ""
        Dim sTARGET As String = ""
        If UseSubmitFunction Then
            ' Submit mode needs a SubmitToPage script function on the page; returning false keeps
            ' the "#" link from navigating.
            sTARGET = "href='#' class=ME_Nolink onclick=""SubmitToPage('" & CType(URLs.Item(iTabNo), String) & "');return false;"""
        Else
            sTARGET = "class=ME_Nolink href=""" & CType(URLs.Item(iTabNo), String) & """"
        End If

        ' Only the first tab gets a start graphic; each later tab gets a joining graphic between
        ' itself and the previous tab.
        If iTabNo = 1 Then
            sLayout = ""
            If SelectedIndex = iTabNo Then
                sLayout = sLayout & "<TD NOWRAP ><IMG SRC='" & TabOnStartGraphic & "'></TD>"
                sLayout = sLayout & "<TD NOWRAP  background=""" & TabOnBGGraphic & """ class=ME_TabOn ALIGN=""middle""><a href='#' class=ME_Nolink><B>" & CType(Titles.Item(iTabNo), String) & "</B></a></TD>"
            Else
                sLayout = sLayout & "<TD NOWRAP ><IMG SRC='" & TabOffStartGraphic & "'></TD>"
                sLayout = sLayout & "<TD NOWRAP background=""" & TabOffBGGraphic & """ class=ME_TabOff STYLE=""cursor:hand;"" ALIGN=""middle""><a " & sTARGET & ">" & CType(Titles.Item(iTabNo), String) & "</a></TD>"
            End If
        End If

        ' Example with three tabs and SelectedIndex 2: tab 1 gets the off start graphic, tab 2
        ' gets OffToOn and the on style, and tab 3 gets OnToOff.
        If (iTabNo <= Titles.Count And iTabNo > 1) Then
            If SelectedIndex = iTabNo Then
                sLayout = sLayout & "<TD NOWRAP><IMG SRC=""" & TabOffToOnGraphic & """></TD>"
                sLayout = sLayout & "<TD NOWRAP background=""" & TabOnBGGraphic & """ class=ME_TabOn ALIGN=""middle""><a href='#' class=ME_Nolink><B>" & CType(Titles.Item(iTabNo), String) & "</B></a></TD>"
            End If
            If SelectedIndex = iTabNo - 1 Then
                sLayout = sLayout & "<TD NOWRAP><IMG SRC=""" & TabOnToOffGraphic & """></TD>"
                sLayout = sLayout & "<TD NOWRAP background=""" & TabOffBGGraphic & """ class=ME_TabOff STYLE=""cursor:hand;"" ALIGN=""middle""><a " & sTARGET & ">" & CType(Titles.Item(iTabNo), String) & "</a></TD>"
            End If

            ' Exactly one of these three branches runs, since SelectedIndex cannot equal both
            ' iTabNo and iTabNo - 1.
            If SelectedIndex <> iTabNo And SelectedIndex <> iTabNo - 1 Then
                sLayout = sLayout & "<TD NOWRAP><IMG SRC=""" & TabOffToOffGraphic & """></TD>"
                sLayout = sLayout & "<TD NOWRAP background=""" & TabOffBGGraphic & """ class=ME_TabOff STYLE=""cursor:hand;"" ALIGN=""middle""><a " & sTARGET & ">" & CType(Titles.Item(iTabNo), String) & "</a></TD>"
            End If
        End If

        ' The last tab also closes the bar with a 10-pixel end graphic matching its state, then a
        ' filler cell taking the remaining width. With a single tab, these follow its start cells.
        If iTabNo = Titles.Count Then
            If SelectedIndex = iTabNo Then
                sLayout = sLayout & "<TD NOWRAP WIDTH=10 background='" & TabOnEndGraphic & "'>&nbsp;</td>"
                sLayout = sLayout & "<TD NOWRAP width=""*"">&nbsp;</TD>"
            Else
                sLayout = sLayout & "<TD NOWRAP WIDTH=10  background='" & TabOffEndGraphic & "'>&nbsp;</td>"
                sLayout = sLayout & "<TD NOWRAP width=""*"">&nbsp;</TD>"
            End If
        End If

        Return sLayout
    End Function

#End Region

End Class
