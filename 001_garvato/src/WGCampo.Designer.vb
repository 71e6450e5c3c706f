Partial Class WGCampo
    Inherits System.Windows.Forms.Form

    Private Sub InitializeComponent()
        Try
            If Me.DesignMode Then
                Exit Sub
            End If
            SuspendLayout()
            ' 
            ' WGCampi
            ' 
            ClientSize = New Size(282, 253)
            Name = "WGCampi"
            ResumeLayout(False)
        Catch ex As Exception
            If Debugger.IsAttached Then
                Throw
            End If
            WriteLog.ScriviLog(ex.Message & ex.StackTrace)
            Dim messaggio As New TalteLor(False)
            messaggio.Messaggio("Si è verificato un'errore: " & ex.Message & ex.StackTrace)
            messaggio.ShowDialog()
            Application.DoEvents()
            Application.Exit()
        End Try
    End Sub

    Private WithEvents LBTitolo As New Label()
    Private WithEvents menuopzioni As New MenuObject()
    Private WithEvents campo As New RichTextBox()
End Class
