Imports System.IO
Imports System.Net.Sockets
Imports SafeSurf

Public Class SafeSurfTests
    <Fact>
    Public Sub AnswersPingAndEndsOnExit()
        Dim dir As String = Folder("safesurf.exe")
        Try
            ' The partner socket writes surfguard.port before SafeSurf starts, so SafeSurf's ping
            ' reply lands here.
            Using u As UdpClient = Listen(Path.Combine(dir, "surfguard.port"))
                Dim surf As Process = Start(dir, "safesurf.exe")
                Dim port As Integer = PortOf(Path.Combine(dir, "safesurf.port"))
                ' 8573 is the first port Receive tries.
                Assert.Equal(8573, port)
                Send(port, "ping")
                Assert.Equal("ping", Receive(u, 10))
                Send(port, "exit")
                ' The "exit" message makes Receive run End, which ends the process.
                Assert.True(surf.WaitForExit(10000))
            End Using
        Finally
            Clean(dir)
        End Try
    End Sub

    <Fact>
    Public Sub StartsSurfGuardFromItsFolder()
        Dim dir As String = Folder("safesurf.exe", "surfguard.exe")
        Try
            Start(dir, "safesurf.exe")
            ' Startup shells surfguard.exe from SafeSurf's own folder. That program writing 8574
            ' to surfguard.port shows it started.
            Assert.Equal(8574, PortOf(Path.Combine(dir, "surfguard.port")))
        Finally
            Clean(dir)
        End Try
    End Sub

    <Fact>
    Public Sub TaskMenuLoadsOutOfSightWithItsIcon()
        Dim menu As New FormTaskMenu
        menu.Show()
        Assert.Equal(-1000, menu.Left)
        Assert.Equal(16, menu.Icon.Width)
    End Sub

    ' Shows a new main window and the task menu under a window manager, as on a user's desktop,
    ' and lets them handle what act does to the task menu.
    Private Function OnDesktop(act As Action(Of FormTaskMenu)) As FormTaskMenu
        ' A window manager is needed for focus and minimise requests to take effect; the
        ' one-second sleep gives it time to come up.
        Dim wm As Process = Process.Start("openbox")
        Try
            Threading.Thread.Sleep(1000)
            ' Assigning a new Form rewires the WithEvents handler to it, so each test starts with
            ' a window that has not been closed.
            f.cf = New Form
            Dim menu As New FormTaskMenu
            f.cf.Show()
            menu.Show()
            act(menu)
            ' Pumps messages for about a second, so the task menu's handlers can react to act
            ' before anything is checked.
            For i As Integer = 1 To 20
                Application.DoEvents()
                Threading.Thread.Sleep(50)
            Next
            Return menu
        Finally
            ' Ends the window manager and waits for it, so the next test can start its own.
            Process.Start("openbox", "--exit")
            wm.WaitForExit()
        End Try
    End Function

    <Fact>
    Public Sub TaskMenuHandsFocusToMainWindow()
        OnDesktop(Sub(menu) menu.Focus())
        Assert.True(f.cf.Focused)
    End Sub

    <Fact>
    Public Sub MinimisingTaskMenuMinimisesMainWindow()
        ' The task menu itself stays Normal while its minimise is passed on to the main window.
        Assert.Equal(FormWindowState.Normal, OnDesktop(Sub(menu) menu.WindowState = FormWindowState.Minimized).WindowState)
        Assert.Equal(FormWindowState.Minimized, f.cf.WindowState)
    End Sub

    <Fact>
    Public Sub ClosingMainWindowSendsExit()
        f.cf = New Form
        ' The port file goes where uSend looks, in SafeSurf's directory, so the exit sent on close
        ' reaches this socket.
        Using u As UdpClient = Listen(SafeSurf.My.Application.Info.DirectoryPath & "\surfguard.port")
            f.cf.Show()
            f.cf.Close()
            Assert.Equal("exit", Receive(u, 10))
        End Using
    End Sub
End Class
