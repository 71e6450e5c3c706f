' A maximized message window that shows one text in a large label and has it read aloud through
' lettura.LeggiTesto, either at once or after a 600 ms timer when lettura.nvdarunning() is True.
' Messaggio has to fill the label before the form loads, because Load ends the application when
' messaggiotesto is empty. OnLoad clears the system-menu style bit and maximizes the window
' through ShowWindow, and WndProc discards the keyboard system-menu command. Holding Alt opens an
' options list whose entries are matched by their text to handlers in eventiOpzioni. In that list,
' Enter runs the selected handler and Escape closes it, and most other keys dispose the form. Many
' handlers log failures through WriteLog and end the application, but rethrow instead when a
' debugger is attached.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms.Design
Imports System.ComponentModel

''' <summary>
''' The Designer attribute attaches MyFormDesigner to this form at design time.
''' </summary>
<Designer(GetType(MyFormDesigner))>
Public Class TalteLor

#Region "Hide properties and events"

    ''' <summary>
    ''' Browsable(False) keeps each of these Shadows members out of the designer property grid.
    ''' </summary>
    <Browsable(False)>
    Public Shadows Property AcceptButton As IButtonControl

    <Browsable(False)>
    Public Shadows Property AutoScaleMode As AutoScaleMode

    <Browsable(False)>
    Public Shadows Property AutoScroll As Boolean

    <Browsable(False)>
    Public Shadows Property AutoScrollMargin As Size

    <Browsable(False)>
    Public Shadows Property AutoScrollMinSize As Size

    <Browsable(False)>
    Public Shadows Property BackColor As Color

    <Browsable(False)>
    Public Shadows Property BackgroundImage As Image

    <Browsable(False)>
    Public Shadows Property BackgroundImageLayout As ImageLayout

    <Browsable(False)>
    Public Shadows Property CancelButton As IButtonControl

    <Browsable(False)>
    Public Shadows Property ControlBox As Boolean = False

    <Browsable(False)>
    Public Shadows Property FormBorderStyle As FormBorderStyle

    <Browsable(False)>
    Public Shadows Property HelpButton As Boolean

    <Browsable(False)>
    Public Shadows Property Icon As Icon

    <Browsable(False)>
    Public Shadows Property IsMdiContainer As Boolean

    <Browsable(False)>
    Public Shadows Property KeyPreview As Boolean = False

    <Browsable(False)>
    Public Shadows Property MaximizeBox As Boolean

    <Browsable(False)>
    Public Shadows Property MinimizeBox As Boolean

    <Browsable(False)>
    Public Shadows Property Opacity As Double

    <Browsable(False)>
    Public Shadows Property ShowIcon As Boolean

    <Browsable(False)>
    Public Shadows Property ShowInTaskbar As Boolean

    <Browsable(False)>
    Public Shadows Property SizeGripStyle As SizeGripStyle

    <Browsable(False)>
    Public Shadows Property StartPosition As FormStartPosition

    <Browsable(False)>
    Public Shadows Property TransparencyKey As Color

    ''' <summary>
    ''' These Shadows auto-properties only hide the Form members from the property grid. Setting one
    ''' through a TalteLor reference stores a separate value and does not change the form, so the
    ''' Maximized default here maximizes nothing; OnLoad maximizes through ShowWindow instead.
    ''' </summary>
    <Browsable(False)>
    Public Shadows Property WindowState As FormWindowState = FormWindowState.Maximized


#End Region

#Region "API Declarations"

    ''' <summary>
    ''' Win32 values: GWL_STYLE selects the window style for Get/SetWindowLong, WS_SYSMENU is the
    ''' style bit for the window menu, and SW_MAXIMIZE is the ShowWindow command that maximizes.
    ''' </summary>
    Private Const GWL_STYLE As Integer = -16
    Private Const WS_SYSMENU As Integer = &H80000
    Private Const SW_MAXIMIZE = 3
    ''' <summary>
    ''' Windows sends WM_SYSCOMMAND with wParam SC_KEYMENU when a keystroke such as Alt or F10 would
    ''' open the window menu.
    ''' </summary>
    Private Const WM_SYSCOMMAND As Integer = &H112
    Private Const SC_KEYMENU As Integer = &HF100

    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function SetWindowLong(ByVal hWnd As IntPtr, ByVal nIndex As Integer, ByVal dwNewLong As Integer) As Integer
    End Function

    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function GetWindowLong(ByVal hWnd As IntPtr, ByVal nIndex As Integer) As Integer
    End Function

    <DllImport("user32.dll")>
    Private Shared Function ShowWindow(ByVal hWnd As IntPtr, ByVal nCmdShow As Integer) As Boolean
    End Function

#End Region

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        ' MyBase.OnLoad raises Load, so TalteLor_Load adds the option and makes the first reading
        ' before the title is set, the style is changed and the window is maximized.
        MyBase.OnLoad(e)
        ' Imposta il titolo della finestra
        Me.Text = "SynoTor"
        ' Reading Handle creates the window if needed. Only the system menu bit is cleared and
        ' every other style bit is kept.
        Dim handle As IntPtr = Me.Handle
        ' Recupera lo stile corrente della finestra
        Dim style As Integer = GetWindowLong(handle, GWL_STYLE)
        ' Modifica lo stile per rimuovere il menu di sistema
        SetWindowLong(handle, GWL_STYLE, style And Not WS_SYSMENU)
        ' Imposta la finestra in modalità massimizzata
        ShowWindow(handle, SW_MAXIMIZE)
    End Sub
    ' Gestisce l'evento per nascondere il menù dalla finestra
    Protected Overrides Sub WndProc(ByRef m As Message)
        ' Nasconde la barra dei menu
        If m.Msg = WM_SYSCOMMAND AndAlso m.WParam.ToInt32() = SC_KEYMENU Then Return

        ' Every other message, and WM_SYSCOMMAND with any other command, goes to the base handler.
        MyBase.WndProc(m)
    End Sub
    ''' <summary>
    ''' Every catch block in this class writes ex.Message followed by ex.StackTrace through this
    ''' logger.
    ''' </summary>
    Dim WriteLog As New Logger
    ''' <summary>
    ''' The nvdarunning() result chooses the reading path in Load and whether hidden controls are
    ''' also disabled.
    ''' </summary>
    Dim lettura As sintesivocale = sintesivocale.GetInstance()
    ''' <summary>
    ''' menuopzioni is passed to AggiornaAltezzaListBox as a ListBox; New adds it to Controls, and
    ''' it stays hidden until Alt opens it.
    ''' </summary>
    Dim WithEvents menuopzioni As New MenuObject
    ''' <summary>
    ''' Entries are stored by key, so adding the same text twice replaces its handler while the list
    ''' shows two identical entries.
    ''' </summary>
    Dim eventiOpzioni As New Dictionary(Of String, EventHandler)
    ''' <summary>
    ''' Set to True by apriopzioni and cleared by Enter or Escape. ProcessCmdKey reads it to decide
    ''' whether those keys act on the menu or close the form.
    ''' </summary>
    Dim MenuOpzioniAperto As Boolean = False
    ''' <summary>
    ''' Holds the last selected index as text, for example "2"; inizializza turns it back into an
    ''' index.
    ''' </summary>
    Dim ultimoelementoopzioni As String
    ''' <summary>
    ''' Set only by Messaggio. Load compares it with "", and Nothing also equals "" for a VB string,
    ''' so a form that never received a message exits.
    ''' </summary>
    Private messaggiotesto As String
    ''' <summary>
    ''' Used once per load: Load starts it, and finetimer stops it on the first Tick before reading.
    ''' </summary>
    Private WithEvents timernvda As New Timer
    ''' <summary>
    ''' The label's Text, including the added prompt, is what gets read, copied and checked for
    ''' error text.
    ''' </summary>
    Private labelmessaggio As New Label
    ''' <summary>
    ''' When ProcessCmdKey finds enterpremutoaltrocontrollo or escpremutoaltrocontrollo set, it
    ''' clears the flag and skips the menu and close branch for that key.
    ''' </summary>
    Dim formdati As WGFormUtils

    Public Sub New(Optional stopvoce As Boolean = False)

        formdati = WGFormUtils.GetInstance()
        Try

            ' The speech is stopped only when stopvoce is True and nvdarunning() returns False.
            If stopvoce = True Then
                Dim nvdarunning As Boolean = lettura.nvdarunning()
                If nvdarunning Then
                Else
                    lettura.stoppavoce()
                End If
            End If
            labelmessaggio.Font = New System.Drawing.Font("arial", 30)
            labelmessaggio.Location = New Point(0, 0)
            labelmessaggio.AutoSize = True
            Me.Controls.Add(labelmessaggio)
            Me.Controls.Add(menuopzioni)

        Catch ex As Exception
            ' A failure while building the form is only logged before the application exits, with
            ' no dialog.
            WriteLog.ScriviLog(ex.Message & ex.StackTrace)
            Application.DoEvents()
            Application.Exit()
        End Try

    End Sub
    ' Metodo per mostrare una label con il messaggio da leggere senza premere enter per tornare indietro
    Public Sub Messaggio(ByVal messaggio As String)
        Try
            ' For Messaggio("File salvato") the label reads "File salvato. Premere un tasto per
            ' continuare". Load reads the label only once, so a later call is spoken again only on
            ' Up or Down.
            messaggiotesto = messaggio
            labelmessaggio.Text = messaggiotesto & ". Premere un tasto per continuare"
            labelmessaggio.AccessibleName = labelmessaggio.Text
            labelmessaggio.AccessibleDescription = labelmessaggio.Text
        Catch ex As Exception
            WriteLog.ScriviLog(ex.Message & ex.StackTrace)
            Application.DoEvents()
            Application.Exit()
        End Try

    End Sub
    ' Gestisce l'aggiunda di una voce di menù
    Private Sub aggiungiopzione(ByVal testoVoce As String, ByVal evento As EventHandler)
        ' The list height is recalculated after each added entry, so the list always fits the
        ' number of entries.
        Try
            menuopzioni.Items.Add(testoVoce)
            eventiOpzioni(testoVoce) = evento
            AggiornaAltezzaListBox(menuopzioni)
        Catch ex As Exception
            If Debugger.IsAttached = True Then
                ' Under a debugger the exception propagates. Otherwise it is logged, shown in a
                ' new TalteLor dialog, and the application exits.
                Throw
            Else
                WriteLog.ScriviLog(ex.Message & ex.StackTrace)
                Dim messaggio As New TalteLor
                messaggio.Messaggio("Si è verificato un'errore: " & ex.Message)
                messaggio.ShowDialog()
                Application.DoEvents()
                Application.Exit()
            End If
        End Try
    End Sub
    ' Gestisce il cambiamento delle voci del menù
    Private Sub menuopzioni_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim testoselezionatomenuopzioni As String = menuopzioni.SelectedItem.ToString()
            ' With no selection, SelectedItem is Nothing, so the ToString call above throws and
            ' the index is not stored.
            ultimoelementoopzioni = menuopzioni.SelectedIndex


        Catch ex As Exception
            ' Under a debugger the error is swallowed. Otherwise it is logged and shown, the menu
            ' is hidden and disabled, and the label is shown again.
            If Debugger.IsAttached = True Then
            Else
                WriteLog.ScriviLog(ex.Message & ex.StackTrace)
                Dim messaggio As New TalteLor
                messaggio.Messaggio("Si è verrificato un'errore: " & ex.Message)
                messaggio.ShowDialog()
                menuopzioni.Visible = False
                menuopzioni.Enabled = False
                Dim nvdarunning As Boolean = lettura.nvdarunning()
                If nvdarunning Then
                    labelmessaggio.Visible = True
                Else
                    labelmessaggio.Enabled = True
                    labelmessaggio.Visible = True
                End If
            End If
        End Try
    End Sub
    'Aggiorna l'altezza del menù in base alle voci che ci sono
    Private Sub AggiornaAltezzaListBox(ByVal listBox As ListBox)
        Try
            Dim itemHeight As Integer = listBox.ItemHeight ' Altezza di una riga
            ' The margin is the border taken by the frame plus 2 pixels. With Height 100 and
            ' ClientSize.Height 96 the margin is 6, so one entry of ItemHeight 13 gives a height
            ' of 19.
            Dim margine As Integer = listBox.Height - listBox.ClientSize.Height + 2 ' Margine per evitare tagli
            ' Imposta l'altezza della ListBox in base al numero di elementi
            listBox.Height = listBox.Items.Count * itemHeight + margine

        Catch ex As Exception
            If Debugger.IsAttached = True Then
                Throw
            Else
                WriteLog.ScriviLog(ex.Message & ex.StackTrace)
                Dim messaggio As New TalteLor
                messaggio.Messaggio("Si è verificato un'errore: " & ex.Message)
                messaggio.ShowDialog()
                Application.DoEvents()
                Application.Exit()
            End If
        End Try
    End Sub


    Private Sub apriopzioni()
        Try
            ' A second Alt while the list is open only shows a modal notice.
            If MenuOpzioniAperto = True Then
                ' Messaggio se il menù è già aperto
                Dim messaggio As New TalteLor
                messaggio.Messaggio("Il menù delle opzioni è già aperto")
                messaggio.ShowDialog()
            Else
                ' Se ci sono oggetti nel menù, apri il menù
                If menuopzioni.Items.Count > 0 Then
                    ' The flag is set before the list appears, so the Enter and Escape branches of
                    ' ProcessCmdKey apply from here on.
                    MenuOpzioniAperto = True
                    ' Nascondi o disabilita alcuni elementi
                    labelmessaggio.Visible = False
                    Dim nvdarunning As Boolean = lettura.nvdarunning()
                    If nvdarunning Then
                    Else
                        labelmessaggio.Enabled = False
                    End If

                    nvdarunning = lettura.nvdarunning()
                    If nvdarunning Then
                        menuopzioni.AccessibleName = "Menù opzioni messaggi"
                        menuopzioni.AccessibleRole = AccessibleRole.Default
                    Else
                        menuopzioni.AccessibleRole = AccessibleRole.None
                    End If
                    ' Mostra e abilita il menù e imposta il focus
                    menuopzioni.Visible = True
                    nvdarunning = lettura.nvdarunning()
                    If nvdarunning Then
                    Else
                        menuopzioni.Enabled = True
                    End If

                    ' Focus moves to the list before inizializza restores the previous selection.
                    menuopzioni.Focus()
                    inizializza()
                Else
                    ' Se non ci sono voci nel menù, mostra un messaggio
                    Dim messaggio As New TalteLor
                    ' The notice is shown modeless, and the method returns right away.
                    messaggio.Messaggio("Non sono presenti opzioni per questa funzionalità")
                    messaggio.Show()
                    Return
                End If
            End If
        Catch ex As Exception
            If Debugger.IsAttached = True Then
                Throw
            Else
                WriteLog.ScriviLog(ex.Message & ex.StackTrace)
                Dim messaggio As New TalteLor
                messaggio.Messaggio("Si è verificato un'errore " & ex.Message)
                messaggio.ShowDialog()
                ' Unlike the other handlers, an error here closes only this form.
                Me.Close()
            End If

        End Try
    End Sub
    ' Contiene logca di gestione degli errori
    Private Function ContieneErrore(ByVal messaggio As String) As Boolean
        ' Case-sensitive substring test for the prefix used by the error dialogs of
        ' aggiungiopzione, AggiornaAltezzaListBox and copia. The texts from apriopzioni and
        ' menuopzioni_SelectedIndexChanged differ from it and do not match.
        Return messaggio.Contains("Si è verificato un'errore:")
    End Function
    ' Gestisce idati quando viene caricato il form
    Private Sub TalteLor_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            If Me.DesignMode = True Then

            Else
                If messaggiotesto = "" Then
                    Application.DoEvents()
                    Application.Exit()
                End If

                ' "Copia messaggio" is the one entry this class adds, so the list is never empty
                ' after Load.
                aggiungiopzione("Copia messaggio", Sub() copia())
                Dim nvdarunning As Boolean = lettura.nvdarunning()
                If nvdarunning Then
                    labelmessaggio.AccessibleRole = AccessibleRole.Default
                    labelmessaggio.AccessibleName = labelmessaggio.Text
                    ' When nvdarunning() is True, reading waits 600 ms for finetimer; otherwise
                    ' the label is read immediately.
                    timernvda.Interval = 600
                    timernvda.Start()
                Else
                    labelmessaggio.AccessibleRole = AccessibleRole.Default
                    lettura.LeggiTesto(labelmessaggio.Text)
                End If
                ' The options list starts hidden and is disabled as well when nvdarunning() is
                ' False.
                menuopzioni.Visible = False
                nvdarunning = lettura.nvdarunning()
                If nvdarunning Then
                Else
                    menuopzioni.Enabled = False
                End If

                Me.Focus()
                labelmessaggio.Focus()
            End If
            ' This check also runs in design mode, and it logs the full label text of an error
            ' dialog created by the handlers here.
            Dim erroredevalutare As Boolean = ContieneErrore(labelmessaggio.Text)
            If erroredevalutare = True Then
                WriteLog.ScriviLog(labelmessaggio.Text)
            End If
        Catch ex As Exception
            WriteLog.ScriviLog(ex.Message & ex.StackTrace)
            Application.DoEvents()
            Application.Exit()
        End Try
    End Sub
    ' Timer per la lettura nvda
    Private Sub finetimer(ByVal sender As Object, ByVal e As EventArgs) Handles timernvda.Tick
        ' The timer is stopped first, so the label is read only once per start.
        timernvda.Stop()
        lettura.LeggiTesto(labelmessaggio.Text)
    End Sub
    ' Metodo che gestisce le scorciatoie da tastiera
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean

        Try
            ' Any key pressed while Alt is held opens the options list and is consumed.
            If My.Computer.Keyboard.AltKeyDown Then
                apriopzioni()
                Return True
            End If

            If keyData = Keys.Enter Then
                If formdati.enterpremutoaltrocontrollo = True Then
                    formdati.enterpremutoaltrocontrollo = False
                Else
                    If MenuOpzioniAperto Then
                        ' The handler is found by the displayed entry text and invoked with this
                        ' form as sender.
                        Dim testoselezionatomenuopzioni As String = menuopzioni.SelectedItem.ToString()
                        If eventiOpzioni.ContainsKey(testoselezionatomenuopzioni) Then
                            eventiOpzioni(testoselezionatomenuopzioni).Invoke(Me, EventArgs.Empty)
                        End If
                        MenuOpzioniAperto = False
                        menuopzioni.Visible = False
                        Dim nvdarunning As Boolean = lettura.nvdarunning()
                        If nvdarunning Then
                        Else
                            menuopzioni.Enabled = False
                        End If

                        nvdarunning = lettura.nvdarunning()
                        If nvdarunning Then
                            ' The label is shown again in both branches, and it is re-enabled only
                            ' when nvdarunning() is False.
                            labelmessaggio.Visible = True
                        Else
                            labelmessaggio.Visible = True
                            labelmessaggio.Enabled = True
                        End If
                        labelmessaggio.Focus()
                        Return True
                    Else
                        Dispose()
                    End If
                End If
            End If

            If keyData = Keys.Escape Then
                If formdati.escpremutoaltrocontrollo = True Then
                    formdati.escpremutoaltrocontrollo = False
                Else
                    If MenuOpzioniAperto Then
                        MenuOpzioniAperto = False
                        menuopzioni.Visible = False
                        Dim nvdarunning As Boolean = lettura.nvdarunning()
                        If nvdarunning Then
                        Else
                            menuopzioni.Enabled = False
                        End If

                        nvdarunning = lettura.nvdarunning()
                        If nvdarunning Then
                            labelmessaggio.Visible = True
                        Else
                            labelmessaggio.Visible = True
                            labelmessaggio.Enabled = True
                        End If
                        Me.Focus()
                        labelmessaggio.Focus()
                        Return True
                    Else
                        ' Without the list open, Escape closes the form.
                        Me.Close()
                    End If
                End If
            End If
            ' Every key other than Alt, Up and Down reaches the Else below and disposes the form,
            ' Enter and Escape included, unless they acted in the options menu: the message then
            ' stays, as the branches above leave it.
            If keyData = Keys.Up Then
                ' Up and Down leave the function with the default False, so after the message is
                ' read the key still reaches the focused control, for example to move through the
                ' open list.
                lettura.LeggiTesto(labelmessaggio.Text)

            ElseIf keyData = Keys.Down Then
                lettura.LeggiTesto(labelmessaggio.Text)


            Else
                Me.Dispose()
            End If
        Catch ex As Exception
            WriteLog.ScriviLog(ex.Message & ex.StackTrace)
            Application.DoEvents()
            Application.Exit()
        End Try
    End Function
    ' Gestisce la copia del messaggio nella clipboard
    Private Sub copia()
        Try
            ' The copied text includes the ". Premere un tasto per continuare" suffix that
            ' Messaggio adds.
            Clipboard.SetText(labelmessaggio.Text)
        Catch ex As Exception
            If Debugger.IsAttached = True Then
                Throw
            Else
                WriteLog.ScriviLog(ex.Message & ex.StackTrace)
                Dim messaggio As New TalteLor
                messaggio.Messaggio("Si è verificato un'errore: " & ex.Message)
                messaggio.ShowDialog()
                Application.DoEvents()
                Application.Exit()
            End If
        End Try
    End Sub
    ' Inizializza i controlli
    Private Sub inizializza()
        Try
            If Me.DesignMode Then
            Else
                ' With no recorded selection (Nothing, which also equals "") the first entry is
                ' selected. A stored "2" becomes index 2, and an index beyond the current entries
                ' makes this assignment throw.
                If ultimoelementoopzioni = Nothing Then
                    menuopzioni.SelectedIndex = 0
                Else
                    menuopzioni.SelectedIndex = ultimoelementoopzioni
                End If

            End If
        Catch ex As Exception
            If Debugger.IsAttached = True Then
                Throw
            Else
                WriteLog.ScriviLog(ex.Message & ex.StackTrace)
                Application.DoEvents()
                Application.Exit()
            End If
        End Try
    End Sub


End Class
