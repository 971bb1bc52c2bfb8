''' <summary>
''' Checks a postoffice lookup against the sample installation, and the empty form details of a new
''' upload.
''' </summary>
Public Class AdministrationTests
    <Fact>
    Public Sub PostofficeIsReadThroughTheAdministrationAPI()
        SampleInstallation.Fresh()
        Using oPostoffice As New CylaTia.Postoffice With {.Name = "ClosedPO"}
            ' GetPostoffice returns 1 for a postoffice that exists and fills Status, here 0; an
            ' unknown name gives 0.
            Assert.Equal(1, oPostoffice.GetPostoffice())
            Assert.Equal(0, oPostoffice.Status)
        End Using
        Using oPostoffice As New CylaTia.Postoffice With {.Name = "NoSuchPO"}
            Assert.Equal(0, oPostoffice.GetPostoffice())
        End Using
    End Sub

    <Fact>
    Public Sub UploadFormDetailsIndexesStartAtOne()
        Dim oDetails As CylaTia.UploadFormDetails = New CylaTia.FileUpload().FormDetails
        Assert.Equal(0, oDetails.Count)
        ' With no fields, an index past the count reads as "" while index 0 throws, because
        ' indexes start at one.
        Assert.Equal("", oDetails.Key(2))
        Assert.Equal("", oDetails.Item(2))
        Assert.Throws(Of IndexOutOfRangeException)(Function() oDetails.Key(0))
    End Sub
End Class
