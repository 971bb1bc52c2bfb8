''' <summary>
''' AddressUtil.ParseAddress and the null-character helpers are checked by their results.
''' ParseAddress returns -1 and fills the address, and the display name if there is one, when it
''' accepts its input, and 0 when it refuses it. StripNull and AddNull cut at Chr(0) or append it.
''' </summary>
Public Class AddressUtilTests
    <Fact>
    Public Sub ParseAddressTakesPlainAndBracketedAddresses()
        Dim sEmail As String = "", sName As String = ""
        Assert.Equal(-1, A.AddressUtil.ParseAddress("jo@example.com", sEmail, sName))
        Assert.Equal("jo@example.com", sEmail)
        ' A quoted name before an address in angle brackets gives both parts, and the name loses
        ' its quotes.
        Assert.Equal(-1, A.AddressUtil.ParseAddress("""Jo Bloggs"" <jo@example.org>", sEmail, sName))
        Assert.Equal("jo@example.org|Jo Bloggs", sEmail & "|" & sName)
        ' Each of these inputs is refused with 0: an unbalanced quote or bracket, brackets in the
        ' wrong order, a bare word, and a bracketed address whose domain has no dot.
        Assert.Equal(0, A.AddressUtil.ParseAddress("""Jo <jo@example.com>", sEmail, sName))
        Assert.Equal(0, A.AddressUtil.ParseAddress("jo@example.com>", sEmail, sName))
        Assert.Equal(0, A.AddressUtil.ParseAddress(">jo@example.com<", sEmail, sName))
        Assert.Equal(0, A.AddressUtil.ParseAddress("jo", sEmail, sName))
        Assert.Equal(0, A.AddressUtil.ParseAddress("Jo <jo@example>", sEmail, sName))
    End Sub

    <Fact>
    Public Sub NullsAreCutAndAdded()
        ' StripNull keeps what comes before Chr(0) and returns a string without one unchanged.
        Assert.Equal("abc", A.StringUtil.StripNull("abc" & Chr(0) & "junk"))
        Assert.Equal("abc", A.StringUtil.StripNull("abc"))
        Assert.Equal("abc" & Chr(0), A.StringUtil.AddNull("abc"))
    End Sub
End Class
