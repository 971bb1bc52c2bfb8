Imports CylaTia.WebMail.Configuration

Public Class NativeStandInTests
    Private Function NewFolder() As String
        ' The "N" format gives the GUID as 32 hex digits without hyphens, so each call makes a new
        ' empty folder.
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "native-" & Guid.NewGuid().ToString("N"))).FullName
    End Function

    <Fact>
    Public Sub QueueFileNamesSenderRecipientsAndId()
        Dim sMessage As String = Path.Combine(NewFolder(), "m1.msg")
        File.WriteAllText(sMessage, "Subject: hi" & vbCrLf & vbCrLf & "body")
        Dim oQueue As New Queues.MessageQueue()
        Assert.Equal(1L, oQueue.CreateQueueFile(sMessage, "jo@example.com", "a@example.com, b@example.org", "<id1@example.com>"))
        ' The envelope goes beside the message with ".env" appended to its name. It holds the
        ' Message-ID, then the sender, then one To line for each comma-separated recipient, with
        ' surrounding spaces trimmed.
        Assert.Equal({"Message-ID: <id1@example.com>", "From: jo@example.com", "To: a@example.com", "To: b@example.org"}, File.ReadAllLines(sMessage & ".env"))
        ' A message file that does not exist gives 0, and no envelope is left behind.
        Assert.Equal(0L, oQueue.CreateQueueFile(sMessage & "x", "jo@example.com", "a@example.com", "<id2@example.com>"))
        Assert.False(File.Exists(sMessage & "x.env"))
    End Sub

    <Fact>
    Public Sub TemplateGetsItsParametersFilledIn()
        Dim sFolder As String = NewFolder(), oQueue As New Queues.MessageQueue()
        ' Every occurrence of a placeholder is replaced, and {Other}, which has no parameter, is
        ' left as it is.
        File.WriteAllText(Path.Combine(sFolder, "t.txt"), "To: {To}" & vbCrLf & "Dear {Name}, {Name}! {Other}")
        Dim sParams As String = "<params><param name=""To"">jo@example.com</param><param name=""Name"">Jo &amp; Al</param></params>"
        ' The paths are written with backslashes but the output is read back with forward slashes,
        ' so both forms must reach the same file.
        Assert.Equal(1L, oQueue.CreateMessageFromTemplate(sFolder & "\t.txt", sFolder & "\out.txt", sParams))
        Assert.Equal("To: jo@example.com" & vbCrLf & "Dear Jo & Al, Jo & Al! {Other}", File.ReadAllText(sFolder & "/out.txt"))
        ' A missing template returns 0 and writes no output file.
        Assert.Equal(0L, oQueue.CreateMessageFromTemplate(sFolder & "/none.txt", sFolder & "/out2.txt", sParams))
        Assert.False(File.Exists(sFolder & "/out2.txt"))
    End Sub

    <Fact>
    Public Sub TemplateTakesEmptyElementsAndCharacterReferences()
        Dim sFolder As String = NewFolder()
        File.WriteAllText(Path.Combine(sFolder, "t.txt"), "From: {Sender}" & vbCrLf & "Subject: Welcome, {Name}! {Place}")
        ' A self-closing param gives an empty value. Decimal (&#235;, &#38;) and hex (&#x00E9;)
        ' character references are decoded, like &amp; above.
        Dim sParams As String = "<params><param name=""Sender"" /><param name=""Name"">Zo&#235; &#38; Al</param><param name=""Place"">caf&#x00E9;</param></params>"
        Assert.Equal(1L, New Queues.MessageQueue().CreateMessageFromTemplate(sFolder & "\t.txt", sFolder & "\out.txt", sParams))
        Assert.Equal("From: " & vbCrLf & "Subject: Welcome, Zoë & Al! café", File.ReadAllText(sFolder & "/out.txt"))
    End Sub

    <Fact>
    Public Sub HostHelpersAnswerForThisMachine()
        Assert.Equal(Net.Dns.GetHostName(), GetNodeName())
        Dim sFolder As String = NewFolder(), sCurrent As String = Environment.CurrentDirectory
        File.WriteAllText(sFolder & "/doc.txt", "x")
        ' For an existing document the result is at least 33. For a missing one it is exactly 2.
        Assert.InRange(LaunchDocument(sFolder & "/doc.txt"), 33, Integer.MaxValue)
        Assert.Equal(2, LaunchDocument(sFolder & "/none.txt"))
        ' From a folder holding a "C:" folder, so the path reads as on Windows.
        Directory.CreateDirectory(sFolder & "/C:/Program Files")
        File.WriteAllText(sFolder & "/C:/Program Files/app.ini", "")
        Try
            ' Relative resolution of "C:\..." now starts in the temporary folder. The Finally
            ' block restores the directory so that later tests are not affected.
            Environment.CurrentDirectory = sFolder
            Assert.Equal("C:\Program Files\app.ini", GetLongFilename("C:\Program Files\app.ini"))
            ' A file that does not exist gives an empty string.
            Assert.Equal("", GetLongFilename("C:\Program Files\none.ini"))
        Finally
            Environment.CurrentDirectory = sCurrent
        End Try
    End Sub
End Class
