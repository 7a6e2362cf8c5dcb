Namespace My

    Partial Friend Class MyApplication

        Private Sub MyApplication_Startup(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) Handles Me.Startup
            ' A missing surfguard.exe does not stop SafeSurf.
            On Error Resume Next
            f.newLis()
            Shell(My.Application.Info.DirectoryPath & "\surfguard.exe", AppWinStyle.NormalFocus)
        End Sub

    End Class

End Namespace
