Namespace My
    Partial Friend Class MyApplication
        ''' <summary>
        ''' Shows an error that leaves a button's handler, such as a malformed export, and keeps the
        ''' window open; Mono would otherwise end the program without a word.
        ''' </summary>
        Private Sub MyApplication_UnhandledException(ByVal sender As Object, ByVal e As ApplicationServices.UnhandledExceptionEventArgs) Handles Me.UnhandledException
            MsgBox(e.Exception.Message, MsgBoxStyle.Critical)
            e.ExitApplication = False
        End Sub
    End Class
End Namespace
