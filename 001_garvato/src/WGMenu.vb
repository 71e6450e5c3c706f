Imports System.ComponentModel

''' <summary>
''' Form that hosts the Menu user control: entries added with aggiungi run their handler on Enter,
''' and Esc or Backspace (the control's chiudi event) close the form.
''' </summary>
<Designer(GetType(MyFormDesigner))>
Public Class WGMenu
    Inherits Form

    Private WithEvents menuvoci As New Menu
    Private titololb As New Label
    Private lettura As sintesivocale = sintesivocale.GetInstance
    Private WriteLog As New Logger

    Public Sub New()
        Try
            WGFormUtils.PreparaFinestra(Me, titololb)
            Me.Controls.Add(menuvoci)
            Me.Controls.Add(titololb)
        Catch ex As Exception
            If Debugger.IsAttached Then Throw
            WriteLog.ScriviLog(ex.Message & ex.StackTrace)
            Dim messaggio As New TalteLor(False)
            messaggio.Messaggio("Si è verificato un errore: " & ex.Message)
            messaggio.ShowDialog()
            Application.DoEvents()
            Application.Exit()
        End Try
    End Sub

    ''' <summary>
    ''' Adds an entry; Enter on it runs evento. A text already present is ignored.
    ''' </summary>
    Public Sub aggiungi(ByVal testo As String, ByVal evento As EventHandler)
        menuvoci.aggiungi(testo, evento)
    End Sub

    ''' <summary>
    ''' Shows the menu with its title, speaks the title and puts the cursor on the first entry.
    ''' </summary>
    Public Sub avvia(ByVal titolo As String)
        If Me.InvokeRequired Then
            Me.Invoke(New MethodInvoker(Sub() avvia(titolo)))
        Else
            Try
                titololb.Text = titolo
                If lettura.nvdarunning Then
                    menuvoci.AccessibleName = titolo
                Else
                    lettura.LeggiTesto(titolo)
                End If
                Me.Show()
                Me.Activate()
                menuvoci.FocusVoci()
                menuvoci.Menuvoci.Focus()
            Catch ex As Exception
                If Debugger.IsAttached OrElse TypeOf ex Is ObjectDisposedException Then Throw
                WriteLog.ScriviLog(ex.Message & ex.StackTrace)
                Dim messaggio As New TalteLor(False)
                messaggio.Messaggio("Si è verificato un errore: " & ex.Message)
                messaggio.ShowDialog()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Coming back to the menu puts the cursor back on its entries.
    ''' </summary>
    Protected Overrides Sub OnActivated(e As EventArgs)
        MyBase.OnActivated(e)
        menuvoci.Menuvoci.Focus()
    End Sub

    Private Sub chiudimenu(sender As Object, e As EventArgs) Handles menuvoci.chiudi
        Me.Close()
    End Sub
End Class
