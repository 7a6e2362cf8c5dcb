Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Class Form1
    ''' <summary>
    ''' Loop flag for the receiver thread, which checks it only after each datagram arrives.
    ''' </summary>
    Dim Receiving As Boolean = True
    ''' <summary>
    ''' Counts tPing ticks since the last "ping" datagram; the receiver thread resets it to zero and
    ''' the timer increments it.
    ''' </summary>
    Dim Ping As Integer
    Dim SurfState As Byte
    Dim SurfAction As Byte
    Dim RestartErr As Byte

    ''' <summary>
    ''' Counts tTmr ticks since the last "st" message; Tmw is the extra tick allowance that
    ''' SurfAction 3 supplies.
    ''' </summary>
    Dim Tm As Long
    Dim Tmw As Long

    ''' <summary>
    ''' Stays False until the first "ping" arrives, which picks the longer startup timeout in
    ''' tPing_Tick.
    ''' </summary>
    Dim FirstPing As Boolean = False

    Dim Login As String
    Dim Pass As String
    Dim PassHash As String
    Dim Cr As String
    Dim Crv As String

    Dim SendPort As Integer = 8573
    Dim RecPort As Integer = 8574

    ''' <summary>
    ''' Tells the peer to exit, saves the session fields joined by "&lt;!:^&gt;" with an incremented
    ''' restart counter, kills safesurf.exe, leaves a crash marker file, launches a fresh
    ''' safesurf.exe and ends this process.
    ''' </summary>
    Private Sub Restart()
        On Error Resume Next
        Call uSend("exit")
        DoEvents()
        Dim s As String
        s = Login & "<!:^>" & Pass & "<!:^>" & PassHash & "<!:^>" & Cr & "<!:^>" & SurfState _
            & "<!:^>" & (RestartErr + 1) & "<!:^>" & Crv
        ' DPAPI with CurrentUser scope means only the same Windows account can decrypt state.txt.
        My.Computer.FileSystem.WriteAllBytes(My.Application.Info.DirectoryPath & "\state.txt", System.Security.Cryptography.ProtectedData.Protect(System.Text.Encoding.UTF8.GetBytes(s), Nothing, System.Security.Cryptography.DataProtectionScope.CurrentUser), False)
        ProcessKiller("safesurf.exe")
        My.Computer.FileSystem.WriteAllText(My.Application.Info.DirectoryPath & "\crash", "123", False)
        Shell(My.Application.Info.DirectoryPath & "\safesurf.exe", AppWinStyle.NormalFocus)
        End
    End Sub
    Sub ProcessKiller(ByVal pName As String)
        ' pName may hold several names separated by ":"; because only the process name is
        ' lowercased, these names must be given in lower case to match.
        Dim lArr() As String = Split(pName, ":")
        Dim processList() As Process = Process.GetProcesses()

        For Each pr As Process In processList
            ' Reading MainModule throws for processes this account cannot inspect; the empty Catch
            ' skips them.
            Try
                If pr.Id <> Process.GetCurrentProcess.Id Then
                    Dim nm As String = My.Computer.FileSystem.GetName(pr.MainModule.FileName.ToLower())
                    For Each fname As String In lArr
                        If nm = fname Then pr.Kill()
                    Next
                End If
            Catch e As Exception
            End Try
        Next
    End Sub
    Sub Receive()
        Dim remoteEndPoint As IPEndPoint
        Dim cs As UdpClient
        Dim bArr() As Byte
        Dim iPort As Integer = 0
        ' Binds the first free loopback port from RecPort up to 30000; if none binds, the program
        ' ends.
        For port = RecPort To 30000
            Try
                cs = New UdpClient(New IPEndPoint(IPAddress.Parse("127.0.0.1"), port))
                remoteEndPoint = New IPEndPoint(IPAddress.Parse("127.0.0.1"), port)
                iPort = port
                Exit For
            Catch ex As Exception
            End Try
        Next
        If iPort = 0 Then
            End
        Else
            Try
                ' Publishes the chosen port so the peer knows where to send.
                My.Computer.FileSystem.WriteAllText(My.Application.Info.DirectoryPath & "\surfguard.port", iPort, False)
            Catch ex As Exception
            End Try
        End If
        While Receiving
            Try
                ' Blocks until a datagram arrives; remoteEndPoint is overwritten with the sender's
                ' address.
                bArr = cs.Receive(remoteEndPoint)
                Dim z As String = System.Text.Encoding.GetEncoding("windows-1251").GetString(bArr)
                Dim f() As String = Split(z, "<!:^>")
                If z = "ping" Then
                    Ping = 0
                    FirstPing = True
                End If
                If z = "exit" Then
                    End
                End If
                ' Format is st<!:^>state<!:^>action<!:^>fields; a short message throws inside the
                ' Catch, keeping any fields already assigned.
                If f(0) = "st" Then
                    Tm = 0
                    SurfState = CByte(f(1))
                    SurfAction = CByte(f(2))
                    If SurfAction = 1 Then
                        Login = f(3)
                        Pass = f(4)
                        Cr = f(5)
                        PassHash = f(6)
                        Crv = f(7)
                        RestartErr = CByte(f(8))
                    End If
                    ' Action 3 carries its own wait in f(4): with Tmw = 120, tTmr restarts once Tm
                    ' passes 180.
                    If SurfAction = 3 Then
                        Cr = f(3)
                        Tmw = f(4)
                        Crv = f(5)
                        RestartErr = CByte(f(6))
                    End If
                End If

                GC.Collect()
            Catch ex As Exception
            End Try
        End While
        Try
            cs.Close()
        Catch ex As Exception

        End Try
    End Sub
    Sub newLis()
        On Error Resume Next
        Dim myThread As Threading.Thread
        myThread = New Threading.Thread(AddressOf Receive)
        myThread.Start()
    End Sub
    Sub uSend(ByVal t As String)
        On Error Resume Next
        ' The port file is consumed once and deleted, so SendPort keeps that value for later
        ' sends; zero or negative falls back to 8573.
        If My.Computer.FileSystem.FileExists(My.Application.Info.DirectoryPath & "\safesurf.port") Then
            SendPort = CInt(My.Computer.FileSystem.ReadAllText(My.Application.Info.DirectoryPath & "\safesurf.port"))
            If SendPort <= 0 Then SendPort = 8573
            My.Computer.FileSystem.DeleteFile(My.Application.Info.DirectoryPath & "\safesurf.port")
        End If
        Dim cs As UdpClient = New UdpClient()
        cs.Send(System.Text.Encoding.GetEncoding("windows-1251").GetBytes(t), System.Text.Encoding.GetEncoding("windows-1251").GetBytes(t).Length, New System.Net.IPEndPoint(System.Net.IPAddress.Parse("127.0.0.1"), SendPort))
        cs.Close()
        cs = Nothing
        GC.Collect()
    End Sub

    Private Sub tPing_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tPing.Tick
        On Error Resume Next
        uSend("ping")
        Interlocked.Increment(Ping)
        ' Before any reply the limit is 300 ticks; after the first reply only 30 missed ticks
        ' trigger a restart.
        If Ping > IIf(FirstPing, 30, 300) Then Restart()
    End Sub
    Sub DoEvents()
        On Error Resume Next
        Application.DoEvents()
    End Sub
    Private Sub Form1_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        On Error Resume Next
        ' End terminates the process regardless, so the receiver thread never finishes its loop.
        Receiving = False
        End
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        On Error Resume Next
        Ping = 0
        Tm = 0
        Tmw = 0
        SurfState = 0
        SurfAction = 0
        newLis()
        DoEvents()
        ' tPingStart acts as a one-shot delay: its first tick stops itself and starts tPing.
        tPingStart.Start()
        Thread.Sleep(500)
        tTmr.Start()
    End Sub

    Private Sub tTmr_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tTmr.Tick
        On Error Resume Next
        ' Timeouts apply only in state 2; actions 1 and 2 restart after 300 ticks without an "st"
        ' message.
        If SurfState = 2 Then
            If SurfAction > 0 Then Interlocked.Increment(Tm)
            If SurfAction = 1 And Tm > 300 Then Restart()
            If SurfAction = 2 And Tm > 300 Then Restart()
            If SurfAction = 3 And Tm > (Tmw + 60) Then Restart()
        End If
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Restart()
    End Sub

    Private Sub tPingStart_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tPingStart.Tick
        On Error Resume Next
        tPingStart.Stop()
        tPing.Start()
    End Sub
End Class
