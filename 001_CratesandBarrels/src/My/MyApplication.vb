' When an exception goes unhandled, shows its stack trace in a message box and then ends the
' application.
Namespace My

    Partial Friend Class MyApplication

        Private Sub MyApplication_UnhandledException(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.UnhandledExceptionEventArgs) Handles Me.UnhandledException
            MessageBox.Show("An unhandled exception has occured and Crates and Barrels must terminate." & vbCrLf & "Source: " & e.Exception.StackTrace, "Crates and Barrels", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            ' The program ends after the box is dismissed instead of trying to continue.
            e.ExitApplication = True
        End Sub

    End Class

End Namespace
