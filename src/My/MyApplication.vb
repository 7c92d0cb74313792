Imports Microsoft.VisualBasic.ApplicationServices

Namespace My

    Partial Friend Class MyApplication

        ''' <summary>
        ''' An unlicensed copy whose trial has ended stops here, before the main form is created.
        ''' </summary>
        Private Sub MyApplication_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
            If Not Global.BrineLor.TrialExpiry.CheckOnStartup() Then e.Cancel = True
        End Sub

        Private Sub MyApplication_StartupNextInstance(sender As Object, e As StartupNextInstanceEventArgs) Handles Me.StartupNextInstance
            ' Nothing here skips forwarding and leaves foreground activation unchanged.
            Dim runningForm As Global.BrineLor.MainForm = TryCast(Me.MainForm, Global.BrineLor.MainForm)
            If runningForm IsNot Nothing AndAlso runningForm.HandleForwardedCommandLine(e.CommandLine) Then
                ' A handled forwarded command line keeps the running window from being brought
                ' forward.
                e.BringToForeground = False
            End If
        End Sub
    End Class
End Namespace
