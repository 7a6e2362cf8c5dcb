Namespace My

    Partial Friend Class MyApplication

        ''' <summary>
        ''' Setting ExitApplication to False keeps the application running after an unhandled
        ''' exception instead of closing it.
        ''' </summary>
        Private Sub MyApplication_UnhandledException(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.UnhandledExceptionEventArgs) Handles Me.UnhandledException
            e.ExitApplication = False
            Resume Next
        End Sub

    End Class

End Namespace
