''' <summary>
''' Returns a random colour as six hex digits, with light components in 160–199 and dark ones in
''' 0–79, since Next excludes its upper bound. Substring(2, 6) drops the alpha pair from the
''' eight-digit colour name.
''' </summary>
Public Class RandomColor

    Private oRandom As System.Random

    Public Sub New()
        oRandom = New System.Random
    End Sub

    Public Function GetRandomLightColor() As String
        Dim r, g, b As Integer
        r = oRandom.Next(160, 200)
        g = oRandom.Next(160, 200)
        b = oRandom.Next(160, 200)
        Return System.Drawing.Color.FromArgb(r, g, b).Name.Substring(2, 6)
    End Function

    Public Function GetRandomDarkColor() As String
        Dim r, g, b As Integer
        r = oRandom.Next(0, 80)
        g = oRandom.Next(0, 80)
        b = oRandom.Next(0, 80)
        Return System.Drawing.Color.FromArgb(r, g, b).Name.Substring(2, 6)
    End Function

End Class
