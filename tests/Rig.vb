''' <summary>
''' Each test gets its own copy of the test output folder (the program, its ini files, the host
''' and the bench), with its own projector port, pty links and OUT folder, and starts the bench
''' there when it needs the devices.
''' </summary>
Public MustInherit Class Rig
    Implements IDisposable

    Protected ReadOnly Dir As String
    Protected ReadOnly Port As Integer
    Private benchProcess As Process

    Protected Sub New()
        Dir = Path.Combine(Path.GetTempPath(), "dcuniadj2-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Path.Combine(Dir, "OUT"))
        For Each f As String In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory)
            File.Copy(f, Path.Combine(Dir, Path.GetFileName(f)))
        Next
        Dim l As New System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 0)
        l.Start()
        Port = CType(l.LocalEndpoint, System.Net.IPEndPoint).Port
        l.Stop()
        Edit("DC_UNI_ADJ2.ini", "PORT=43728", "PORT=" & Port)
        Edit("DC_UNI_ADJ2.ini", "AverageNum=3", "AverageNum=1")
        Edit("Setting.ini", "/tmp/dcuniadj2-", Dir & "/")
    End Sub

    Protected Sub Edit(name As String, find As String, replacement As String)
        Dim p As String = Path.Combine(Dir, name)
        File.WriteAllText(p, File.ReadAllText(p).Replace(find, replacement))
    End Sub

    Protected Sub StartBench()
        benchProcess = Process.Start(New ProcessStartInfo("python3", """" & Path.Combine(Dir, "bench.py") & """ """ & Dir & """") With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        Assert.StartsWith("bench ready", benchProcess.StandardOutput.ReadLine())
    End Sub

    ''' <summary>A line to the bench's control port; the answer is its state.</summary>
    Protected Function Bench(cmd As String) As String
        Using c As New System.Net.Sockets.TcpClient("127.0.0.1", Port + 1), s = c.GetStream(),
              w As New StreamWriter(s), r As New StreamReader(s)
            w.WriteLine(cmd)
            w.Flush()
            Return r.ReadLine()
        End Using
    End Function

    ''' <summary>
    ''' Runs the program as the user starts it, DC_UNI_ADJ2.exe with the tokens; with a script,
    ''' runs it inside the host that plays that script. Gives what the host printed.
    ''' </summary>
    Protected Function Run(script As String, tokens As String, Optional seconds As Integer = 300) As String
        Dim exe As String = If(script Is Nothing, "DC_UNI_ADJ2.exe", "DCUNIADJ2.Tests.exe " & script)
        Dim info As New ProcessStartInfo("mono", exe & " " & tokens) With {
            .WorkingDirectory = Dir, .UseShellExecute = False, .RedirectStandardOutput = True}
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        info.EnvironmentVariables("LD_PRELOAD") = Path.Combine(Dir, "libptyioctl.so")
        Using p As Process = Process.Start(info)
            Dim out = p.StandardOutput.ReadToEndAsync()
            If Not p.WaitForExit(seconds * 1000) Then
                p.Kill()
                Assert.Fail(script & " " & tokens & " did not end in " & seconds & " s: " & out.Result)
            End If
            Return out.Result
        End Using
    End Function

    ''' <summary>END.csv as lines, without the BOM Mono's default encoding puts first.</summary>
    Protected Function EndCsv() As String()
        Return File.ReadAllText(OutFile("END.csv")).TrimStart(ChrW(&HFEFF)).Split({vbCrLf}, StringSplitOptions.None)
    End Function

    Protected Function OutFile(name As String) As String
        Return Path.Combine(Dir, "OUT", name)
    End Function

    ''' <summary>A LOG.csv row by its name, without the name.</summary>
    Protected Function LogRow(name As String) As Single()
        Dim line = File.ReadAllLines(OutFile("LOG.csv")).First(Function(l) l.StartsWith(name & ","))
        Return line.Split(","c).Skip(1).Where(Function(v) v <> "").Select(Function(v) CSng(v)).ToArray()
    End Function

    ''' <summary>
    ''' Checks the gain files against the log: 2 header rows and one row a column, the channels in
    ''' the order given; at each measuring column the log's gains clamped to LimitGain..1, the
    ''' largest 1; the SCC file the same gains as three planes of 16-bit words; the flip files
    ''' the same columns reversed.
    ''' </summary>
    Protected Sub CheckGains(columns As Integer, order As String)
        Dim gains = Function(name As String) File.ReadAllLines(OutFile(name)).Skip(2).Select(Function(l) l.Split(","c).Skip(1).Select(Function(v) CSng(v)).ToArray()).ToArray()
        Dim csv = gains("GAIN.csv")
        Dim flip = gains("GAIN_FLIP.csv")
        Dim scc = File.ReadAllBytes(OutFile("GAIN.scc"))
        Dim sccFlip = File.ReadAllBytes(OutFile("GAIN_FLIP.scc"))
        Assert.Equal(columns, csv.Length)
        Assert.Equal(columns * 6, scc.Length)
        Assert.Equal(columns * 6, sccFlip.Length)
        Assert.All(csv, Sub(row) Assert.All(row, Sub(g) Assert.InRange(g, 0.8F, 1.0F)))
        Dim pix = LogRow("Pixel")
        For p As Integer = 0 To pix.Length - 1
            Dim row = csv(CInt(pix(p)) - 1)
            For c As Integer = 0 To 2
                Dim logged = LogRow("gain" & order(c))(p)
                Assert.Equal(Math.Min(1.0F, Math.Max(0.8F, logged)), row(c), 3)
            Next
            Assert.Equal(1.0F, row.Max())
        Next
        Dim word = Function(b As Byte(), c As Integer, col As Integer) CInt(b(c * columns * 2 + col * 2)) + 256 * b(c * columns * 2 + col * 2 + 1)
        For col As Integer = 0 To columns - 1
            For c As Integer = 0 To 2
                Assert.InRange(word(scc, c, col), CInt(csv(col)(c) * 32768) - 24, CInt(csv(col)(c) * 32768) + 8)
                Assert.Equal(csv(columns - 1 - col)(c), flip(col)(c))
                Assert.Equal(word(scc, c, columns - 1 - col), word(sccFlip, c, col))
            Next
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If benchProcess IsNot Nothing AndAlso Not benchProcess.HasExited Then benchProcess.Kill()
        Try
            Directory.Delete(Dir, True)
        Catch ex As IOException
        End Try
    End Sub
End Class
