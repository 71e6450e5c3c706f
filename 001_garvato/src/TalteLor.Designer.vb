Partial Class TalteLor
    Inherits System.Windows.Forms.Form

    Protected Overrides Sub Dispose(disposing As Boolean)
        If WGFormUtils.RinviaDispose(Me, disposing) Then Return
        MyBase.Dispose(disposing)
    End Sub

    ' Crea il design dinamico
    Private Sub InitializeComponent()
        Try

            Me.SuspendLayout()
            ' 
            ' TalteLor
            ' 
            Me.ClientSize = New System.Drawing.Size(282, 253)
            Me.Name = "TalteLor"
            Me.ResumeLayout(False)

        Catch ex As Exception
            WriteLog.ScriviLog(ex.Message & ex.StackTrace)
            Application.DoEvents()
            Application.Exit()
        End Try

    End Sub

End Class
