Imports System.IO
Imports System.Net.Sockets
Imports SafeSurf

Public Class SafeSurfTests
    <Fact>
    Public Sub AnswersPingAndEndsOnExit()
        Dim dir As String = Folder("safesurf.exe")
        Try
            Using u As UdpClient = Listen(Path.Combine(dir, "surfguard.port"))
                Dim surf As Process = Start(dir, "safesurf.exe")
                Dim port As Integer = PortOf(Path.Combine(dir, "safesurf.port"))
                Assert.Equal(8573, port)
                Send(port, "ping")
                Assert.Equal("ping", Receive(u, 10))
                Send(port, "exit")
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
            Assert.Equal(8574, PortOf(Path.Combine(dir, "surfguard.port")))
        Finally
            Clean(dir)
        End Try
    End Sub

    <Fact>
    Public Sub TaskMenuHidesAndHandsFocusToMainWindow()
        Dim menu As New FormTaskMenu
        menu.Show()
        f.cf.Show()
        Assert.Equal(-1000, menu.Left)
        Assert.Equal(16, menu.Icon.Width)
        menu.Focus()
        Application.DoEvents()
        Assert.True(f.cf.Focused)
    End Sub

    ' Minimising needs a window manager.
    <Fact>
    Public Sub MinimisingTaskMenuMinimisesMainWindow()
        Dim wm As Process = Process.Start("openbox")
        Try
            Threading.Thread.Sleep(1000)
            Dim menu As New FormTaskMenu
            menu.Show()
            f.cf.Show()
            menu.WindowState = FormWindowState.Minimized
            For i As Integer = 1 To 20
                Application.DoEvents()
                Threading.Thread.Sleep(50)
            Next
            Assert.Equal(FormWindowState.Normal, menu.WindowState)
            Assert.Equal(FormWindowState.Minimized, f.cf.WindowState)
        Finally
            wm.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub ClosingMainWindowSendsExit()
        Using u As UdpClient = Listen(SafeSurf.My.Application.Info.DirectoryPath & "\surfguard.port")
            f.cf.Show()
            f.cf.Close()
            Assert.Equal("exit", Receive(u, 10))
        End Using
        f.cf = New Form
    End Sub
End Class
