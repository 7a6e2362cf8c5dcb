Imports System.IO
Imports System.Net
Imports System.Net.Sockets

Public Class SurfGuardTests
    ''' <summary>
    ''' Field separator in the messages sent to SurfGuard and in the expected state.txt contents.
    ''' </summary>
    Const S As String = "<!:^>"

    <Fact>
    Public Sub StartsOnFirstFreePortAndEndsOnExit()
        Dim dir As String = Folder("surfguard.exe")
        Try
            Using busy As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
                ' With ReuseAddress off, SurfGuard cannot share 8574. Expecting 8575 therefore
                ' shows it moves on to the next port.
                busy.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, False)
                busy.Bind(New IPEndPoint(IPAddress.Loopback, 8574))
                Dim guard As Process = Start(dir, "surfguard.exe")
                Assert.Equal(8575, PortOf(Path.Combine(dir, "surfguard.port")))
                Send(8575, "exit")
                Assert.True(guard.WaitForExit(10000))
            End Using
        Finally
            Clean(dir)
        End Try
    End Sub

    ' Starts SurfGuard beside a SafeSurf, leads it to a restart and waits for it: SurfGuard sends "exit",
    ' writes state.txt, sealed to the user, and crash, starts a new SafeSurf that keeps running, and ends. Returns state.txt.
    Private Function Restarted(lead As Action(Of String, UdpClient)) As String
        Dim dir As String = Folder("surfguard.exe", "safesurf.exe")
        Try
            ' This socket stands in for SafeSurf: its port is written to safesurf.port before
            ' SurfGuard starts, so SurfGuard's pings and its "exit" arrive here.
            Using u As UdpClient = Listen(Path.Combine(dir, "safesurf.port"))
                Dim guard As Process = Start(dir, "surfguard.exe")
                lead(dir, u)
                Dim clock As Stopwatch = Stopwatch.StartNew()
                Dim t As String
                Do
                    ' Pings are skipped until something else arrives, with up to 90 seconds
                    ' allowed for each wait.
                    t = Receive(u, 90)
                Loop While t = "ping"
                Assert.Equal("exit", t)
                ' The restart must come 58 to 70 seconds after lead returns.
                Assert.InRange(clock.Elapsed.TotalSeconds, 58, 70)
                Assert.True(guard.WaitForExit(10000))
                Assert.True(File.Exists(Path.Combine(dir, "crash")))
                ' PortOf polls for up to 15 seconds; a positive port shows a SafeSurf wrote the
                ' file.
                Assert.True(PortOf(Path.Combine(dir, "safesurf.port")) > 0)
                Threading.Thread.Sleep(3000)
                ' pgrep exits 0 only if a process whose command line matches the folder and
                ' safesurf.exe is running. The three-second sleep first gives a quickly failing
                ' SafeSurf time to end.
                Dim surf As Process = Process.Start("pgrep", "-f " & dir & ".safesurf.exe")
                surf.WaitForExit()
                Assert.Equal(0, surf.ExitCode)
                ' state.txt is decrypted with DPAPI for the current user and read as UTF-8.
                Return System.Text.Encoding.UTF8.GetString(System.Security.Cryptography.ProtectedData.Unprotect(File.ReadAllBytes(Path.Combine(dir, "state.txt")), Nothing, System.Security.Cryptography.DataProtectionScope.CurrentUser))
            End Using
        Finally
            Clean(dir)
        End Try
    End Function

    <Fact>
    Public Sub PingsSafeSurfAndRestartsItWhenAnswersStop()
        ' With only pings exchanged and no "st" messages, state.txt holds four empty fields
        ' followed by 0 and 1.
        Assert.Equal(S & S & S & S & "0" & S & "1" & S, Restarted(
            Sub(dir, u)
                Dim clock As Stopwatch = Stopwatch.StartNew()
                Assert.Equal("ping", Receive(u, 60))
                ' The first ping must arrive 44 to 60 seconds after SurfGuard starts. By then
                ' safesurf.port must be gone.
                Assert.InRange(clock.Elapsed.TotalSeconds, 44, 60)
                Assert.False(File.Exists(Path.Combine(dir, "safesurf.port")))
                ' One answer and then silence is what leads SurfGuard to restart SafeSurf.
                Send(PortOf(Path.Combine(dir, "surfguard.port")), "ping")
            End Sub))
    End Sub

    <Fact>
    Public Sub RestartsSafeSurfWhenAStepHangs()
        Assert.Equal("Логин" & S & "pw" & S & "hash" & S & "cr3" & S & "2" & S & "7" & S & "crv3", Restarted(
            Sub(dir, u)
                Dim port As Integer = PortOf(Path.Combine(dir, "surfguard.port"))
                ' A malformed "st" with a single field comes first. The expected state shows it
                ' leaves no trace.
                Send(port, "st" & S & "x")
                ' The expected state takes Логин, pw and hash from this message and cr3 and crv3
                ' from the next. The Cyrillic login also checks the windows-1251 to UTF-8 round
                ' trip.
                Send(port, "st" & S & "2" & S & "1" & S & "Логин" & S & "pw" & S & "cr1" & S & "hash" & S & "crv1" & S & "4")
                Send(port, "st" & S & "2" & S & "3" & S & "cr3" & S & "0" & S & "crv3" & S & "6")
            End Sub))
    End Sub
End Class
