Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

' Runs a built program with mono in a folder of its own and talks to it as its partner does.
Module Run
    ReadOnly Bin As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../bin"))
    ReadOnly Cp1251 As Encoding = Encoding.GetEncoding("windows-1251")

    Function Folder(ParamArray exes() As String) As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(dir)
        For Each file As String In Directory.GetFiles(Bin)
            If file.EndsWith(".dll") OrElse Array.IndexOf(exes, Path.GetFileName(file)) >= 0 Then IO.File.Copy(file, Path.Combine(dir, Path.GetFileName(file)))
        Next
        Return dir
    End Function

    Function Start(dir As String, exe As String) As Process
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(dir, exe) & """") With {.UseShellExecute = False}
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Return Process.Start(info)
    End Function

    ' Ends every program started in the folder, those that the programs started themselves too.
    Sub Clean(dir As String)
        Process.Start("pkill", "-f " & dir).WaitForExit()
        Directory.Delete(dir, True)
    End Sub

    ' A socket that stands for the partner, its port written where the program reads it.
    Function Listen(portFile As String) As UdpClient
        Dim u As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
        File.WriteAllText(portFile, CType(u.Client.LocalEndPoint, IPEndPoint).Port.ToString())
        Return u
    End Function

    Function Receive(u As UdpClient, seconds As Integer) As String
        u.Client.ReceiveTimeout = seconds * 1000
        Return Cp1251.GetString(u.Receive(Nothing))
    End Function

    ' Waits for the program to write its port file.
    Function PortOf(portFile As String) As Integer
        For i As Integer = 1 To 150
            Try
                Return CInt(File.ReadAllText(portFile))
            Catch ex As Exception
                Threading.Thread.Sleep(100)
            End Try
        Next
        Return 0
    End Function

    Sub Send(port As Integer, t As String)
        Dim b() As Byte = Cp1251.GetBytes(t)
        Using u As New UdpClient()
            u.Send(b, b.Length, "127.0.0.1", port)
        End Using
    End Sub
End Module
