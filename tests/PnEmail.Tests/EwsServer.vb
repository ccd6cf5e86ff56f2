' Starts the EWS server stand-in under Mono with a fresh certificate for localhost, which only the
' trusted folder's Mono trusts, and runs PnEmail.exe against it as a user would.
Public Class EwsServer
    Implements IDisposable

    ''' <summary>
    ''' Each instance owns a fresh temporary Work folder holding the certificate files, the Current
    ''' folder that runs start in, the server's pickup folder and the Trusted config home; Dispose
    ''' ends the server and then deletes that folder. Logged takes the server's next output line,
    ''' and there is one per completed CreateItem, so a delivering run whose line goes unread leaves
    ''' that line for the next call.
    ''' </summary>
    Private Shared ReadOnly Built As New DirectoryInfo(AppContext.BaseDirectory)
    ''' <summary>
    ''' From &lt;root&gt;/tests/PnEmail.Tests/bin/&lt;configuration&gt;/&lt;framework&gt;, five
    ''' levels up reach &lt;root&gt;, which Program resolves against.
    ''' </summary>
    Private Shared ReadOnly Root As String = Built.Parent.Parent.Parent.Parent.Parent.FullName
    Public ReadOnly Work As String = Directory.CreateTempSubdirectory("pnemail").FullName
    Public ReadOnly Current As String = Directory.CreateDirectory(Path.Combine(Work, "current")).FullName
    Public ReadOnly Trusted As String = Path.Combine(Work, "trusted")
    Private ReadOnly pickup As String = Directory.CreateDirectory(Path.Combine(Work, "pickup")).FullName
    Private ReadOnly server As Process
    Public ReadOnly Address As String

    Public Sub New()
        Using key = RSA.Create(2048)
            Dim request As New CertificateRequest("CN=localhost", key, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
            Dim names As New SubjectAlternativeNameBuilder()
            names.AddDnsName("localhost")
            request.CertificateExtensions.Add(names.Build())
            Using certificate = request.CreateSelfSigned(DateTimeOffset.Now.AddDays(-1), DateTimeOffset.Now.AddDays(30))
                ' The certificate is exported with the empty password that the server uses to load
                ' it.
                File.WriteAllBytes(Path.Combine(Work, "cert.pfx"), certificate.ExportPkcs12(Pkcs12ExportPbeParameters.Pkcs12TripleDesSha1, ""))
                File.WriteAllText(Path.Combine(Work, "cert.pem"), certificate.ExportCertificatePem())
            End Using
        End Using
        ' With XDG_CONFIG_HOME set to Trusted, cert-sync --user stores the certificate under that
        ' folder; waiting for it to exit has the store written before the server starts.
        Start(Trusted, "cert-sync", "--user", Path.Combine(Work, "cert.pem")).WaitForExit()
        ' Port 0 lets the system choose a free port, which is read here and then released for the
        ' server.
        Dim free As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        free.Start()
        Dim port = CType(free.LocalEndpoint, Net.IPEndPoint).Port
        free.Stop()
        server = Start(Trusted, "mono", Program("stubs/EwsServer", "EwsServer.exe"), port.ToString(), Path.Combine(Work, "cert.pfx"),
                       "CORP\alice", "secret", "alice@corp.example", pickup)
        ' Blocks until the server's first line, so the server is listening before any run; later
        ' lines are left for Logged.
        Assert.StartsWith("Listening", server.StandardOutput.ReadLine())
        Address = "localhost:" & port
    End Sub

    Private Shared Function Program(folder As String, name As String) As String
        Return Path.Combine(Root, folder, "bin", Built.Parent.Name, "net48", name)
    End Function

    Private Function Start(configHome As String, command As String, ParamArray args As String()) As Process
        Dim info As New ProcessStartInfo(command, args) With {.WorkingDirectory = Current, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        info.Environment("MONO_IOMAP") = "all"
        info.Environment("XDG_CONFIG_HOME") = configHome
        Dim started = Process.Start(info)
        ' Closing standard input gives the child end of input at once, so no read can wait on the
        ' test.
        started.StandardInput.Close()
        Return started
    End Function

    ' Runs PnEmail.exe in the current folder with standard input closed; returns what it printed.
    Public Function Run(configHome As String, ParamArray args As String()) As String
        For Each mail In Directory.GetFiles(pickup)
            File.Delete(mail)
        Next
        Using program = Start(configHome, "mono", {EwsServer.Program("src", "PnEmail.exe")}.Concat(args).ToArray())
            ' Reading all output before WaitForExit keeps a full pipe from stalling the child.
            Dim output = program.StandardOutput.ReadToEnd()
            program.WaitForExit()
            Return output
        End Using
    End Function

    ' The mails delivered by the last run, as .eml text.
    Public Function Delivered() As String()
        Return Directory.GetFiles(pickup, "*.eml").Select(AddressOf File.ReadAllText).ToArray()
    End Function

    ' The line the server printed for its last delivering request.
    Public Function Logged() As String
        Return server.StandardOutput.ReadLine()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Kill()
        server.WaitForExit()
        Directory.Delete(Work, True)
    End Sub
End Class
