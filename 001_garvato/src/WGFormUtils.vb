Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic
''' <summary>
''' Single shared instance holding application-wide state. Obtain it only through GetInstance, since
''' the constructor is private.
''' </summary>
Friend Class WGFormUtils
    Private Shared instance As WGFormUtils
    Public istanzaform As WGMenu
    Public escpremutoaltrocontrollo As Boolean
    Public enterpremutoaltrocontrollo As Boolean
    Public applicazionegiàavviata As Boolean

    Private Shared WriteLog As New Logger()


    Private Sub New()
        'This class can not be instanced with the new operator
        escpremutoaltrocontrollo = False
    End Sub

    ''' <summary>
    ''' Mono ends a modal loop only while its window still exists, so a modal form disposed from
    ''' inside its own loop (or from another thread) is closed first, which ends the loop, and
    ''' disposed once the loop has ended. Returns True when the dispose was put off.
    ''' </summary>
    Public Shared Function RinviaDispose(finestra As Form, disposing As Boolean) As Boolean
        If Not (disposing AndAlso finestra.Modal AndAlso finestra.IsHandleCreated) Then Return False
        ' BeginInvoke, because the call can come from another thread.
        finestra.BeginInvoke(New MethodInvoker(
            Sub()
                ' Close raises FormClosed, through which Mono gives back the windows the dialog
                ' disabled; Hide ends the loop also where FormClosing is cancelled.
                finestra.Close()
                finestra.Hide()
                Dim attesa As New Timer With {.Interval = 50}
                AddHandler attesa.Tick, Sub()
                                            If finestra.Modal Then Return
                                            attesa.Dispose()
                                            finestra.Dispose()
                                        End Sub
                attesa.Start()
            End Sub))
        Return True
    End Function

    ''' <summary>
    ''' Lays out a full-screen window of the library: SynoTor's caption, no window buttons, and the
    ''' title in large bold type across the top.
    ''' </summary>
    Public Shared Sub PreparaFinestra(finestra As Form, titolo As Label)
        finestra.Text = "SynoTor"
        finestra.ControlBox = False
        finestra.WindowState = FormWindowState.Maximized
        titolo.AutoSize = True
        titolo.Dock = DockStyle.Top
        titolo.Font = New Font("arial", 30, FontStyle.Bold)
    End Sub

    ''' <summary>
    ''' Shows finestra as a modal dialog and, when it ends, leaves the windows as Windows does: Mono
    ''' gives back the windows a dialog disabled only through FormClosed, which a dialog that cancels
    ''' FormClosing never raises, and it activates the owner even over a window opened meanwhile.
    ''' </summary>
    Public Shared Sub MostraModale(finestra As Form)
        Dim aperte = Application.OpenForms.Cast(Of Form)().ToList()
        finestra.ShowDialog()
        For Each attiva In aperte.Where(Function(f) Not f.IsDisposed AndAlso f IsNot finestra)
            attiva.Enabled = True
        Next
        Dim nuova = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) Not aperte.Contains(f) AndAlso f.Visible)
        If nuova IsNot Nothing Then nuova.Activate()
    End Sub

    Public Shared Function GetInstance() As WGFormUtils

        Try
            If instance Is Nothing Then
                instance = New WGFormUtils()
            End If

            Return instance
        Catch ex As Exception
            If Diagnostics.Debugger.IsAttached Then
                Throw
            Else
                WriteLog.ScriviLog(ex.Message & ex.StackTrace)
                Dim messaggi As New TalteLor(False)
                messaggi.Messaggio("Si è verificato un'errore: " & ex.Message)
                messaggi.Show()
                Application.DoEvents()
                Application.Exit()
            End If
        End Try

        ' Reached only when no debugger is attached and the exception was logged and shown.
        ' Callers then receive Nothing.
        Return Nothing
    End Function
End Class
