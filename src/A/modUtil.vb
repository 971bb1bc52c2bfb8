' Helpers for null-terminated strings and mail addresses: ParseAddress fills sEmail and, from a
' quoted part, sDisplayName, and takes its validity from ValidateAddress.
Imports CylaTia
Namespace Global.A

Module StringUtil

  Public Function StripNull(ByVal s As String) As String
    Dim x As Integer

    ' For "abc" & Chr(0) & "x", x is 4 and Left keeps "abc"; with no null, s comes back unchanged.
    x = InStr(1, s, Chr(0))
    If x > 0 Then
      StripNull = Left(s, x - 1)
    Else
      StripNull = s
    End If
  End Function

  Public Function AddNull(ByVal s As String) As String
    AddNull = s & vbNullChar
  End Function

End Module


Module AddressUtil

  Public Function ParseAddress(sAddress As String, ByRef sEmail As String, ByRef sDisplayName As String) As Integer
    Dim lLeftBracket As Integer
    Dim lRightBracket As Integer

    lLeftBracket = InStr(1, sAddress, "<")
    lRightBracket = InStr(1, sAddress, ">")

    ' The result is -1 for valid and 0 for invalid. A lone bracket, a ">" before the "<" or an
    ' unclosed quote gives 0.
    ParseAddress = -1

    If (lLeftBracket > 0) And (lRightBracket > lLeftBracket) Then
      sEmail = Mid(sAddress, lLeftBracket + 1, lRightBracket - lLeftBracket - 1)

      ' Check if address is valid
      ParseAddress = ValidateAddress(sEmail)

      lLeftBracket = InStr(1, sAddress, Chr(34))
      lRightBracket = InStr(lLeftBracket + 1, sAddress, Chr(34))

      ' Without double quotes, sDisplayName is not assigned and keeps the caller's value.
      If lLeftBracket > 0 Then
        If lRightBracket > 0 Then
          sDisplayName = Mid(sAddress, lLeftBracket + 1, lRightBracket - lLeftBracket - 1)
        Else
          ParseAddress = 0
        End If
      End If
    ElseIf lLeftBracket = 0 And lRightBracket = 0 Then
      ' No Brackets, process as primitive address
      sEmail = sAddress
      ParseAddress = ValidateAddress(sEmail)
    Else
      ParseAddress = 0
    End If
  End Function


  Public Function ValidateAddress(sAddress As String) As Integer
    ValidateAddress = CInt(sAddress Like "*@*.*")
  End Function

End Module
End Namespace
