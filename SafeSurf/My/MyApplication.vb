Namespace My

    Partial Friend Class MyApplication

        Private Sub MyApplication_Startup(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) Handles Me.Startup
            ' A missing surfguard.exe does not stop SafeSurf.
            On Error Resume Next
            AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf FromOwnFolder
            f.newLis()
            Shell(My.Application.Info.DirectoryPath & "\surfguard.exe", AppWinStyle.NormalFocus)
        End Sub

        ' Started as "folder\safesurf.exe", as SurfGuard starts it, Mono looks for the
        ' libraries in the folder above; they stand in the program's own folder.
        Private Function FromOwnFolder(ByVal sender As Object, ByVal e As ResolveEventArgs) As Reflection.Assembly
            Dim dll As String = My.Application.Info.DirectoryPath & "\" & New Reflection.AssemblyName(e.Name).Name & ".dll"
            If My.Computer.FileSystem.FileExists(dll) Then Return Reflection.Assembly.LoadFrom(dll)
            Return Nothing
        End Function

    End Class

End Namespace
