Namespace My
    Partial Friend Class MyApplication
        ''' <summary>
        ''' Form2 is the main form; the argument Form1 starts the one-client chat instead.
        ''' </summary>
        Protected Overrides Sub OnCreateMainForm()
            If Me.CommandLineArgs.Contains("Form1") Then
                Me.MainForm = Global.Dork.Form1
            Else
                Me.MainForm = Global.Dork.Form2
            End If
        End Sub
    End Class
End Namespace
