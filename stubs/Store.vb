' Stand-in for the mail server's .NET API, written from the callers in src/: the mail store.
' A postoffice's root is <Configuration Directory>\Postoffices\<postoffice>; a mailbox lives in
' its mailboxes\<mailbox> folder, and each mail folder (Drafts, Calendar, ...) below that.
Imports System.Text

Namespace CylaTia

    Public Class Common
        Public Shared Function GetMailConfigDirectory(ByVal sHost As String) As String
            Return Administration.GetMailConfigDirectory(sHost)
        End Function

        Public Shared Function GetPostofficeRoot(ByVal sPostoffice As String) As String
            Return GetMailConfigDirectory("") & "\Postoffices\" & sPostoffice
        End Function

        ' The folder of a mailbox's mail folder, e.g. "\Drafts" or "Calendar".
        Friend Shared Function GetFolderPath(ByVal sRoot As String, ByVal sMailbox As String, ByVal sFolder As String) As String
            Return sRoot & "\mailboxes\" & sMailbox & "\" & sFolder.Trim("\"c)
        End Function

        ' "[SMTP:jo@example.com]" gives "jo@example.com".
        Public Shared Function StripAddress(ByVal sAddress As String) As String
            Dim sResult As String = sAddress.Trim("["c, "]"c)
            If sResult.Contains(":") Then sResult = sResult.Substring(sResult.IndexOf(":"c) + 1)
            Return sResult
        End Function
    End Class

    Public Class Store
        ' Records an item added to a folder in the folder's INDEX.TAB (action, file name, time).
        Public Shared Function UpdateIndexCache(ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sPassword As String, ByVal sFolder As String, ByVal sAction As String, ByVal sFileName As String, ByVal sExtra As String, ByVal sApplication As String) As Long
            Dim sPath As String = Common.GetFolderPath(Common.GetPostofficeRoot(sPostoffice), sMailbox, sFolder)
            If Not Directory.Exists(sPath) Then Return 0
            File.AppendAllText(sPath & "\INDEX.TAB", sAction & vbTab & sFileName & vbTab & DateTime.UtcNow.ToString("s") & vbCrLf)
            Return 1
        End Function

        Public Class StoreFolders
            Public Function GetPhysicalPath(ByVal sFolder As String, ByVal sMailbox As String, ByVal sPostoffice As String) As String
                Return Common.GetFolderPath(Common.GetPostofficeRoot(sPostoffice), sMailbox, sFolder)
            End Function
        End Class

        Public Class StoreUtilities
            Public Function FileExists(ByVal sPath As String) As Boolean
                Return File.Exists(sPath)
            End Function
        End Class
    End Class

    ' The items of one mail folder: a file <item id>.PROPS each, a "name TAB value" line a property.
    ' Values are kept on one line with \\, \n, \r and \t standing for themselves.
    Public Class StoreItem
        Public Postoffice As String = ""
        Public Mailbox As String = ""
        Public Folder As String = ""
        Public MessageClass As Long

        Private sFolderPath As String
        Private sItemID As String
        Private oProperties As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        ' Non-zero when the folder exists.
        Public Function OpenFolder() As Long
            sFolderPath = Common.GetFolderPath(Common.GetPostofficeRoot(Postoffice), Mailbox, Folder)
            Return If(Directory.Exists(sFolderPath), 1, 0)
        End Function

        Private Function ItemFile(ByVal sID As String) As String
            Return Path.Combine(sFolderPath, sID & ".PROPS")
        End Function

        ' 1 when the item exists; its properties are loaded.
        Public Function SelectItem(ByVal sID As String) As Long
            oProperties.Clear()
            sItemID = Nothing
            If sFolderPath Is Nothing OrElse Not File.Exists(ItemFile(sID)) Then Return 0
            For Each sLine As String In File.ReadAllLines(ItemFile(sID))
                Dim n As Integer = sLine.IndexOf(ControlChars.Tab)
                If n > 0 Then oProperties(sLine.Substring(0, n)) = Unescape(sLine.Substring(n + 1))
            Next
            sItemID = sID
            Return 1
        End Function

        ' "" for a property the item does not have.
        Public Function GetProperty(ByVal sID As String, ByVal sName As String) As String
            If sID <> sItemID AndAlso SelectItem(sID) <> 1 Then Return ""
            Dim sValue As String = Nothing
            If oProperties.TryGetValue(sName, sValue) Then Return sValue
            Return ""
        End Function

        Public Function SetProperty(ByVal sID As String, ByVal sName As String, ByVal oValue As Object, Optional ByVal n As Long = -1) As Long
            If sID <> sItemID AndAlso SelectItem(sID) <> 1 Then
                oProperties.Clear()
                sItemID = sID
            End If
            oProperties(sName) = If(TypeOf oValue Is Date, CDate(oValue).ToString("s"), CStr(oValue))
            Return 1
        End Function

        Public Function Save() As Long
            If sItemID Is Nothing OrElse sFolderPath Is Nothing Then Return 0
            File.WriteAllLines(ItemFile(sItemID), oProperties.Select(Function(p) p.Key & ControlChars.Tab & Escape(p.Value)))
            Return 1
        End Function

        Public Sub CloseFolder()
            sFolderPath = Nothing
            sItemID = Nothing
            oProperties.Clear()
        End Sub

        Private Shared Function Escape(ByVal s As String) As String
            Return s.Replace("\", "\\").Replace(vbCr, "\r").Replace(vbLf, "\n").Replace(vbTab, "\t")
        End Function

        Private Shared Function Unescape(ByVal s As String) As String
            Dim sb As New StringBuilder
            Dim i As Integer = 0
            While i < s.Length
                If s(i) = "\"c AndAlso i + 1 < s.Length Then
                    i += 1
                    Select Case s(i)
                        Case "r"c : sb.Append(vbCr)
                        Case "n"c : sb.Append(vbLf)
                        Case "t"c : sb.Append(vbTab)
                        Case Else : sb.Append(s(i))
                    End Select
                Else
                    sb.Append(s(i))
                End If
                i += 1
            End While
            Return sb.ToString()
        End Function
    End Class

End Namespace
