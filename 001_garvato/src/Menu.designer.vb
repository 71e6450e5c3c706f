Imports Microsoft.VisualBasic.ApplicationServices

Partial Class Menu

    Inherits System.Windows.Forms.UserControl

    Friend WithEvents Menuvoci As New MenuObject 'MenuObject

    ' Metodo privato per reimpostare l'interfaccia
    Private Sub InitializeComponent()
        If Me.InvokeRequired Then
            Me.Invoke(Sub() InitializeComponent())
        Else
            Try
                Me.SuspendLayout()

                ' 
                ' Menu
                ' 
                Name = "Menu"

                ResumeLayout(False)
            Catch ex As Exception
                If Debugger.IsAttached Then
                    Throw
                End If
                WriteLog.ScriviLog(ex.Message & ex.StackTrace)
                Dim Messaggio As New TalteLor(False)
                Messaggio.Messaggio("Si è verificato un errore: " & ex.Message)
                Messaggio.ShowDialog()
                System.Windows.Forms.Application.DoEvents()
                System.Windows.Forms.Application.Exit()
            End Try
        End If

    End Sub
End Class
