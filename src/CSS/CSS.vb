Imports System.IO

Namespace CSS
Public Class CSS

    Private CSSBuffer As String
    Public Sub Load(ByVal CSSFileName As String)
        ' A missing or unreadable file leaves CSSBuffer as it was, Nothing on first use, and
        ' GetAttribute then returns "".
        On Error Resume Next

        Dim x As StreamReader = File.OpenText(CSSFileName)
        CSSBuffer = x.ReadToEnd()
        x.Close()

        On Error Resume Next
    End Sub
    ''' <summary>
    ''' Finds the first occurrence of ClassName, then the first "AttributeName:" after it, even
    ''' outside that class's block. It returns the rest of that line, trimmed and without
    ''' semicolons. Any failure returns "".
    ''' </summary>
    Public Function GetAttribute(ByVal ClassName As String, ByVal AttributeName As String) As String
        On Error Resume Next

        Dim lngPos As Integer
        Dim lngEnd As Integer
        GetAttribute = ""
        lngPos = InStr(1, CSSBuffer, ClassName)
        If lngPos > 0 Then
            lngPos = InStr(lngPos, CSSBuffer, ClassName)
            If lngPos > 0 Then
                lngPos = InStr(lngPos, CSSBuffer, AttributeName + ":")
                If lngPos > 0 Then
                    'Find end of line
                    lngPos = lngPos + Len(AttributeName)
                    lngEnd = InStr(lngPos, CSSBuffer, vbCrLf)
                    If lngPos > 0 Then
                        ' lngPos points at the colon, and the length stops at CR. For example,
                        ' "color: red;" + CRLF at position 1 gives colon 6 and CR 12, so Mid(7, 5)
                        ' is " red;", which becomes "red"; "color: red" + CRLF gives "red" too.
                        ' Without a following CRLF the length is negative, and the result is "".
                        GetAttribute = Trim(Replace(Mid(CSSBuffer, lngPos + 1, lngEnd - lngPos - 1), ";", ""))
                    End If
                End If
            End If
        End If

    End Function
End Class
End Namespace
