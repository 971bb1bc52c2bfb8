Imports CylaTia.WebMail.Configuration

Public Class NativeStandInTests
    Private Function TempFolder() As String
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "native-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sFolder)
        Return sFolder
    End Function

    <Fact>
    Public Sub QueueFileNamesSenderRecipientsAndId()
        Dim sMessage As String = Path.Combine(TempFolder(), "m1.msg")
        File.WriteAllText(sMessage, "Subject: hi" & vbCrLf & vbCrLf & "body")
        Dim oQueue As New CylaTia.Queues.MessageQueue()
        Assert.Equal(1L, oQueue.CreateQueueFile(sMessage, "jo@example.com", "a@example.com, b@example.org", "<id1@example.com>"))
        Assert.Equal({"Message-ID: <id1@example.com>", "From: jo@example.com", "To: a@example.com", "To: b@example.org"}, File.ReadAllLines(sMessage & ".env"))
        Assert.Equal(0L, oQueue.CreateQueueFile(sMessage & ".missing", "jo@example.com", "a@example.com", "<id2@example.com>"))
        Assert.False(File.Exists(sMessage & ".missing.env"))
    End Sub

    <Fact>
    Public Sub TemplateGetsItsParametersFilledIn()
        Dim sFolder As String = TempFolder()
        File.WriteAllText(Path.Combine(sFolder, "t.txt"), "To: {To}" & vbCrLf & "Dear {Name}, {Name}! {Other}")
        Dim oQueue As New CylaTia.Queues.MessageQueue()
        Dim sParams As String = "<params><param name=""To"">jo@example.com</param><param name=""Name"">Jo &amp; Al</param></params>"
        Assert.Equal(1L, oQueue.CreateMessageFromTemplate(sFolder & "\t.txt", sFolder & "\out.txt", sParams))
        Assert.Equal("To: jo@example.com" & vbCrLf & "Dear Jo & Al, Jo & Al! {Other}", File.ReadAllText(Path.Combine(sFolder, "out.txt")))
        Assert.Equal(0L, oQueue.CreateMessageFromTemplate(Path.Combine(sFolder, "none.txt"), Path.Combine(sFolder, "out2.txt"), sParams))
        Assert.False(File.Exists(Path.Combine(sFolder, "out2.txt")))
    End Sub

    <Fact>
    Public Sub HostHelpersAnswerForThisMachine()
        Assert.Equal(Net.Dns.GetHostName(), GetNodeName())
        Dim sFolder As String = TempFolder()
        File.WriteAllText(Path.Combine(sFolder, "doc.txt"), "x")
        Assert.InRange(LaunchDocument(Path.Combine(sFolder, "doc.txt")), 33, Integer.MaxValue)
        Assert.Equal(2, LaunchDocument(Path.Combine(sFolder, "none.txt")))
    End Sub

    <Fact>
    Public Sub LongFilenameWalksAPathFromItsDrive()
        ' Relative to a folder that holds a "C:" folder, so the path reads as it does on Windows.
        Dim sFolder As String = TempFolder(), sCurrent As String = Environment.CurrentDirectory
        Directory.CreateDirectory(Path.Combine(sFolder, "C:", "Program Files"))
        File.WriteAllText(Path.Combine(sFolder, "C:", "Program Files", "app.ini"), "")
        Try
            Environment.CurrentDirectory = sFolder
            Assert.Equal("C:\Program Files\app.ini", GetLongFilename("C:\Program Files\app.ini"))
            Assert.Equal("", GetLongFilename("C:\Program Files\none.ini"))
        Finally
            Environment.CurrentDirectory = sCurrent
        End Try
    End Sub
End Class
