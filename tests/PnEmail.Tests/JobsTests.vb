' One test a job of shared/JOBS.md: PnEmail.exe run under Mono against the EWS server stand-in.
Public Class JobsTests
    Implements IClassFixture(Of EwsServer)

    ''' <summary>
    ''' xUnit creates one EwsServer for the class and shares it across these tests, so each test
    ''' relies on Run clearing the pickup folder and on Logged being read after every delivering
    ''' send.
    ''' </summary>
    Private ReadOnly server As EwsServer

    Public Sub New(server As EwsServer)
        Me.server = server
    End Sub

    Private Function Send(version As String, password As String, attachmentPath As String, attachmentName As String,
                          throwMsg As String, Optional configHome As String = Nothing) As String
        ' The arguments go in this order: address, user, password, version code, domain,
        ' recipient, subject, HTML body, attachment path, attachment name and throwMsg.
        Return server.Run(If(configHome, server.Trusted), server.Address, "alice", password, version, "CORP", "bob@corp.example",
                          "Quarterly report", "<b>Numbers</b> inside", attachmentPath, attachmentName, throwMsg)
    End Function

    <Fact>
    Public Sub SendsTheMessageAndReportsSuccess()
        ' Code 2 picks the third name, Exchange2010_SP1, and the success text appears because
        ' throwMsg is Yes.
        Assert.Equal("Email erfolgreich verschickt", Send("2", "secret", "", "", "Yes").TrimEnd())
        Dim mail = Assert.Single(server.Delivered())
        Assert.Contains("To: bob@corp.example", mail)
        Assert.Contains("Subject: Quarterly report", mail)
        Assert.Contains("text/html", mail)
        Assert.Contains("<b>Numbers</b> inside", mail)
        Assert.Equal("CreateItem Exchange2010_SP1 CORP\alice", server.Logged())
    End Sub

    <Fact>
    Public Sub AnnouncesTheChosenVersionAndRefusesOthers()
        Dim names = {"Exchange2007_SP1", "Exchange2010", "Exchange2010_SP1", "Exchange2010_SP2", "Exchange2013"}
        For code = 0 To 4
            ' With an empty throwMsg, each code from 0 to 4 still delivers and logs its name, but
            ' prints nothing.
            Assert.Equal("", Send(code.ToString(), "secret", "", "", ""))
            Assert.Single(server.Delivered())
            Assert.Equal("CreateItem " & names(code) & " CORP\alice", server.Logged())
        Next
        ' Code 5 matches no name, so nothing is sent or printed, even with Yes.
        Assert.Equal("", Send("5", "secret", "", "", "Yes"))
        Assert.Empty(server.Delivered())
    End Sub

    <Fact>
    Public Sub AttachesTheFileUnderTheChosenName()
        ' These are 42 bytes, 0, 6, 12 and so on up to 41 × 6 = 246, which still fits in a Byte.
        Dim bytes = Enumerable.Range(0, 42).Select(Function(i) CByte(i * 6)).ToArray()
        Dim source = Path.Combine(server.Work, "source.dat")
        File.WriteAllBytes(source, bytes)
        Send("4", "secret", source, "report.bin", "Yes")
        Dim mail = Assert.Single(server.Delivered())
        Assert.Contains("filename=report.bin", mail)
        Assert.Contains(Convert.ToBase64String(bytes), mail)
        Assert.False(File.Exists(Path.Combine(server.Current, "report.bin")))
        ' Consumes this delivery's line, because the refused send below prints none.
        server.Logged()
        Assert.StartsWith("Error: ", Send("4", "wrong", source, "report.bin", "Yes"))
        Assert.False(File.Exists(Path.Combine(server.Current, "report.bin")))

        ' A missing source file still sends the mail, just without an attachment.
        Send("4", "secret", Path.Combine(server.Work, "missing.dat"), "missing.bin", "Yes")
        Assert.DoesNotContain("filename=", Assert.Single(server.Delivered()))
        server.Logged()

        File.WriteAllText(Path.Combine(server.Current, "taken.bin"), "kept")
        ' An existing file with the attachment's name stops the send and stays unchanged, and the
        ' error takes the German prefix.
        Assert.StartsWith("Fehler: ", Send("4", "secret", source, "taken.bin", "Yes"))
        Assert.Empty(server.Delivered())
        Assert.Equal("kept", File.ReadAllText(Path.Combine(server.Current, "taken.bin")))
    End Sub

    <Fact>
    Public Sub ReportsFailedRequestsOnlyWhenAsked()
        Assert.StartsWith("Error: ", Send("1", "wrong", "", "", "Yes"))
        Assert.Empty(server.Delivered())
        ' A config home where cert-sync never ran does not trust the certificate, so the
        ' connection fails.
        Assert.StartsWith("Error: ", Send("1", "secret", "", "", "Yes", Path.Combine(server.Work, "untrusting")))
        Assert.Empty(server.Delivered())
        ' Lowercase yes does not ask for errors, so nothing is printed.
        Assert.Equal("", Send("1", "wrong", "", "", "yes"))
    End Sub

    <Fact>
    Public Sub RefusesIncompleteInput()
        Assert.Equal("", server.Run(server.Trusted))
        Dim complete = {server.Address, "alice", "secret", "2", "CORP", "bob@corp.example", "Subject", "Body", "", "", "Yes"}
        ' Indexes 0 to 7, address through body, are blanked one at a time, and each blank alone
        ' stops the send without output.
        For missing = 0 To 7
            Dim args = complete.ToArray()
            args(missing) = ""
            Assert.Equal("", server.Run(server.Trusted, args))
            Assert.Empty(server.Delivered())
        Next
    End Sub
End Class
