Imports System.Net
Imports System.Net.Sockets

' SafeSurf's main window and its side of the UDP link to SurfGuard.
' The browsing this window was made for is not in these files.
Module f
    ''' <summary>
    ''' The main window. Declaring it WithEvents ties cf_FormClosing to whichever Form is assigned
    ''' here, so the tests swap in a new Form and still reach that handler.
    ''' </summary>
    Public WithEvents cf As New Form
    ''' <summary>
    ''' Starts at 8574. uSend overwrites it from surfguard.port whenever that file exists, and falls
    ''' back to 8574 if the parsed value is zero or less.
    ''' </summary>
    Dim SendPort As Integer = 8574

    Sub Receive()
        Dim remoteEndPoint As New IPEndPoint(IPAddress.Any, 0)
        Dim cs As UdpClient = Nothing
        Dim iPort As Integer
        ' Tries loopback ports upward from 8573 and binds the first one that works; Exit For keeps
        ' that port in iPort. If 8573 is taken, for example, 8574 is tried next. If every port
        ' fails, cs stays Nothing and the listener quits.
        For iPort = 8573 To 30000
            Try
                cs = New UdpClient(New IPEndPoint(IPAddress.Parse("127.0.0.1"), iPort))
                Exit For
            Catch ex As Exception
            End Try
        Next
        If cs Is Nothing Then Exit Sub
        Try
            ' Publishes the bound port for SurfGuard. If the write fails, the error is swallowed
            ' and listening continues anyway.
            My.Computer.FileSystem.WriteAllText(My.Application.Info.DirectoryPath & "\safesurf.port", iPort, False)
        Catch ex As Exception
        End Try
        While True
            Try
                ' Each datagram is decoded as windows-1251. "ping" is echoed back through uSend,
                ' "exit" ends the whole process, and receive errors only restart the loop.
                Dim z As String = System.Text.Encoding.GetEncoding("windows-1251").GetString(cs.Receive(remoteEndPoint))
                If z = "ping" Then uSend("ping")
                If z = "exit" Then End
            Catch ex As Exception
            End Try
        End While
    End Sub
    Sub newLis()
        On Error Resume Next
        Dim myThread As Threading.Thread
        ' A background thread keeps the blocking Receive loop off the UI thread and does not hold
        ' the process open on its own.
        myThread = New Threading.Thread(AddressOf Receive)
        myThread.IsBackground = True
        myThread.Start()
    End Sub
    Sub uSend(ByVal t As String)
        On Error Resume Next
        If My.Computer.FileSystem.FileExists(My.Application.Info.DirectoryPath & "\surfguard.port") Then
            ' Rereads the port on every send, so a SurfGuard restarted on another port is still
            ' reached. If the text is not a number, CInt fails, On Error skips the assignment, and
            ' the previous port is kept.
            SendPort = CInt(My.Computer.FileSystem.ReadAllText(My.Application.Info.DirectoryPath & "\surfguard.port"))
            If SendPort <= 0 Then SendPort = 8574
        End If
        Dim cs As UdpClient = New UdpClient()
        Dim b() As Byte = System.Text.Encoding.GetEncoding("windows-1251").GetBytes(t)
        ' Fire-and-forget: a fresh socket for each message, with no reply awaited.
        cs.Send(b, b.Length, New IPEndPoint(IPAddress.Parse("127.0.0.1"), SendPort))
        cs.Close()
    End Sub

    Private Sub cf_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles cf.FormClosing
        On Error Resume Next
        uSend("exit")
    End Sub
End Module
