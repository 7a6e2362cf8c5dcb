''' <summary>
''' Keeps this form off-screen and passive: any focus it gets is handed to f.cf, and minimizing it
''' restores it while minimizing f.cf in its place.
''' </summary>
Public Class FormTaskMenu

    Public Sub New()

        InitializeComponent()
    End Sub

#Region "No Trace"
    Private Sub FocusTheForm(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.GotFocus
        On Error Resume Next
        f.cf.Focus()
    End Sub

    Private Sub HideForm(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        On Error Resume Next
        'This control should hide the form
        Me.Left = -1000
    End Sub

    Private Sub RunMinimize(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Resize
        On Error Resume Next
        If Me.WindowState = FormWindowState.Minimized Then
            ' This form is restored first so it never stays minimized, and the minimize goes to
            ' f.cf instead.
            Me.WindowState = FormWindowState.Normal
            f.cf.WindowState = FormWindowState.Minimized
        End If
    End Sub
#End Region
End Class
