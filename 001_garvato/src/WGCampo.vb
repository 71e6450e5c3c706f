' Shows a maximized, topmost window holding one rich text field (campo) under a title label, with
' a hidden option list (menuopzioni) that Left Alt swaps in, through a low-level keyboard hook. A
' caller runs init, then avvia. avvia shows the form, which runs OnLoad: that sets the hook and,
' through Load, lays out the controls and fills the list with aggiungiopzione. Enter and Escape in
' ProcessCmdKey either run or dismiss the selected option, or end the field by raising chiusura,
' after which the caller reads ottienitesto and calls chiudi. When the form loses activation it
' hides, and a 5 ms timer brings it back and refocuses the field once it is again the last form in
' Application.OpenForms.
Imports System.Runtime.InteropServices

<ComponentModel.Designer(GetType(MyFormDesigner))>
Public Class WGCampo
    Inherits Form
    Private formdati As WGFormUtils = WGFormUtils.GetInstance()
    ''' <summary>
    ''' Once disattivato starts it, this timer raises Elapsed every 5 milliseconds on a thread-pool
    ''' thread and keeps repeating until VerificaEPortaInFocus, chiudi or the read-only Escape path
    ''' stops it.
    ''' </summary>
    Private WithEvents controlloTimer As New Timers.Timer(5)
    ''' <summary>
    ''' Replaced by each ricerca call and disposed in campi_fine once the searched word has been
    ''' read from it.
    ''' </summary>
    Private WithEvents campi As Campi
    ''' <summary>
    ''' Maps an option's visible text to its handler. Because the key is the text, adding the same
    ''' text twice adds a second list row but replaces the stored handler, so both rows run the most
    ''' recent one.
    ''' </summary>
    Private eventiOpzioni As New Dictionary(Of String, EventHandler)()
    ''' <summary>
    ''' True while the option list stands in place of the field. apriopzioni sets it, and Enter or
    ''' Escape in ProcessCmdKey clear it, which also makes repeated Left Alt presses harmless.
    ''' </summary>
    Private MenuOpzioniAperto As Boolean = False
    ''' <summary>
    ''' Holds the last selected list index in string form, so inizializza can reselect the same row
    ''' when the list opens again.
    ''' </summary>
    Private ultimoelementoopzioni As String
    ''' <summary>
    ''' Set only by init; both avvia and Load treat an empty value as an error and exit the
    ''' application, so init has to run first.
    ''' </summary>
    Private titolo As String
    ''' <summary>
    ''' Raised when the user finishes with the field: Enter on a single-line field, Escape on an
    ''' editable one, or the "Chiudi campo" option. Sender is this form and the arguments are
    ''' Nothing.
    ''' </summary>
    Public Event chiusura As EventHandler
    ''' <summary>
    ''' Shared instance whose nvdarunning result decides, throughout the form, whether controls are
    ''' only hidden or hidden and disabled as well.
    ''' </summary>
    Private lettura As sintesivocale = sintesivocale.GetInstance
    ''' <summary>
    ''' multiriga and solonumeri are read by Load and by the key and paste filters, so they only
    ''' take effect when init sets them before the form is shown.
    ''' </summary>
    Private multiriga As Boolean = False
    Private solonumeri As Boolean = False
    Private campopassword As Boolean = False
    Dim WriteLog As New Logger
    ''' <summary>
    ''' The hook is set after the base OnLoad, which raises Load and so runs WGCampo_Load first. The
    ''' handle kept in _hookID is passed on by HookCallback and released by chiudi or the read-only
    ''' Escape path.
    ''' </summary>
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        _hookID = SetHook(_proc)
    End Sub
    ''' <summary>
    ''' Dropping every WM_SYSCOMMAND also drops close, move and resize requests from the system
    ''' menu, and the system close shortcut, so the form ends only through its own code.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        ' Ignora i comandi di sistema, impedendo anche l'attivazione della barra dei menu con ALT
        If m.Msg = WM_SYSCOMMAND Then
            ' Ignora il messaggio e non chiamare l'implementazione di base
            Return
        End If

        ' Passa gli altri messaggi al gestore di base
        MyBase.WndProc(m)
    End Sub

    ''' <summary>
    ''' Stores the title and mode flags that WGCampo_Load reads. An empty stringa leaves the field's
    ''' text unchanged. solalettura sets ReadOnly, which later decides which options Load adds and
    ''' what Escape does.
    ''' </summary>
    Public Sub init(titolocampo As String, Optional stringa As String = "", Optional multilinea As Boolean = False, Optional solalettura As Boolean = False, Optional numeri As Boolean = False)
        Try
            solonumeri = numeri
            multiriga = multilinea
            titolo = titolocampo
            Me.TopMost = True
            If stringa = "" Then
            Else
                campo.Text = stringa
            End If
            campo.ReadOnly = solalettura
        Catch ex As Exception
            ' Under a debugger the exception is rethrown. Otherwise it is logged, shown in a
            ' TalteLor message and the whole application exits; most handlers below follow this
            ' pattern.
            If Debugger.IsAttached Then
                Throw
            End If
            WriteLog.ScriviLog(ex.Message & ex.StackTrace)
            Dim mes As New TalteLor(False)
            mes.Messaggio("Si è verificato un'errore: " & ex.Message)
            mes.ShowDialog()
            Application.DoEvents()
            Application.Exit()
        End Try
    End Sub
    ''' <summary>
    ''' Showing the form creates its handle and triggers OnLoad and Load. When lettura.nvdarunning
    ''' is true, the title becomes the field's AccessibleName, and an empty title ends the
    ''' application instead. In design mode nothing is shown.
    ''' </summary>
    Public Sub avvia()
        Try
            Me.Text = "SynoTor"
            If Me.DesignMode Then
            Else
                If lettura.nvdarunning Then
                    If titolo = "" Then
                        Dim mes As New TalteLor(False)
                        mes.Messaggio("Si è verificato un'errore imprevisto")
                        mes.ShowDialog()
                        Application.DoEvents()
                        Application.Exit()
                    Else
                        campo.AccessibleName = titolo
                    End If

                End If
                Me.Show()
            End If
        Catch ex As Exception
            ' Unlike most handlers here, an attached debugger makes this catch swallow the
            ' exception, and the message it shows otherwise includes the stack trace.
            If Debugger.IsAttached Then
            Else
                WriteLog.ScriviLog(ex.Message & ex.StackTrace)
                Dim mes As New TalteLor(False)
                mes.Messaggio("Si è verificato un'errore: " & ex.Message & ex.StackTrace)
                mes.ShowDialog()
                Application.DoEvents()
                Application.Exit()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Appends a visible row, stores its handler under the same text for ProcessCmdKey to look up
    ''' on Enter, and resizes the list to fit the new count. Any exception is swallowed without a
    ''' message.
    ''' </summary>
    Public Sub aggiungiopzione(testoVoce As String, evento As EventHandler)
        Try
            menuopzioni.Items.Add(testoVoce)
            eventiOpzioni(testoVoce) = evento
            AggiornaAltezzaListBox(menuopzioni)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Only records the index for inizializza. Moving through the rows runs nothing; an option runs
    ''' only when Enter is pressed.
    ''' </summary>
    Private Sub menuopzioni_SelectedIndexChanged(sender As Object, e As EventArgs)
        Try
            Dim itemSelezionato As String = menuopzioni.SelectedItem.ToString()
            ultimoelementoopzioni = menuopzioni.SelectedIndex
        Catch ex As Exception
            If Debugger.IsAttached Then
            Else
                WriteLog.ScriviLog(ex.Message & ex.StackTrace)
                Dim messaggio As New TalteLor(False)
                messaggio.Messaggio("Si è verrificato un'errore: " & ex.Message)
                messaggio.ShowDialog()
                menuopzioni.Visible = False
                menuopzioni.Enabled = False
                If lettura.nvdarunning Then
                Else
                    campo.Enabled = True
                End If
                campo.Visible = True
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Each call overrides the 200-pixel height Load sets. For example, an editable single-line
    ''' field ends with six options, so 6 × 20 + 2 = 122 pixels, and a read-only multi-line field
    ''' with five options gets 102.
    ''' </summary>
    Private Sub AggiornaAltezzaListBox(listBox As ListBox)
        Try
            Dim itemHeight As Integer = 20 ' Altezza calcolata per ogni elemento
            Dim padding As Integer = 2 ' Margine aggiuntivo opzionale
            listBox.Height = listBox.Items.Count * itemHeight + padding
        Catch ex As Exception
            If Debugger.IsAttached Then
                Throw
            End If
            WriteLog.ScriviLog(ex.Message & ex.StackTrace)
            Dim messaggio As New TalteLor(False)
            messaggio.Messaggio("Si è verificato un'errore: " & ex.Message)
            messaggio.ShowDialog()
            Application.DoEvents()
            Application.Exit()
        End Try
    End Sub
    ''' <summary>
    ''' Swaps the field for the option list: it hides the field, retitles the label, shows and
    ''' focuses the list, then reselects the remembered row. When lettura.nvdarunning is true, only
    ''' visibility changes, and the list gets a name and the default accessible role. Otherwise the
    ''' field is disabled and the list gets no accessible role.
    ''' </summary>
    Private Sub apriopzioni()
        Try
            ' Mostra il menuopzioni SOLO se non è già aperto
            If MenuOpzioniAperto Then
                Exit Sub
            End If

            If menuopzioni.Items.Count > 0 Then
                MenuOpzioniAperto = True
                campo.Visible = False
                If lettura.nvdarunning() Then
                Else
                    campo.Enabled = False
                End If
                LBTitolo.Text = "Menù opzioni " & titolo
                If lettura.nvdarunning Then
                    menuopzioni.AccessibleName = "Menù opzioni " & titolo
                    menuopzioni.AccessibleRole = AccessibleRole.Default
                Else
                    menuopzioni.AccessibleRole = AccessibleRole.None
                End If
                menuopzioni.Visible = True
                If lettura.nvdarunning Then
                Else
                    menuopzioni.Enabled = True
                End If

                menuopzioni.Focus()
                inizializza()

            Else
                Dim messaggio As New TalteLor(False)
                messaggio.Messaggio("Non sono presenti opzioni per questa funzionalità")
                ' Shown with Show rather than ShowDialog, so this call, usually made from the hook
                ' callback, returns at once; MenuOpzioniAperto stays False.
                messaggio.Show()
            End If
        Catch ex As Exception
            If Debugger.IsAttached Then
                Throw
            End If
            WriteLog.ScriviLog(ex.Message & ex.StackTrace)
            Dim messaggio As New TalteLor(False)
            messaggio.Messaggio("Si è verificato un'errore " & ex.Message)
            messaggio.ShowDialog()
            ' An error here closes only this form through chiudi, not the application.
            chiudi()
        End Try
    End Sub
    ''' <summary>
    ''' Removes the handlers added in Load, the keyboard hook and the focus timer before Dispose.
    ''' While the hook is still set, Left Alt would call apriopzioni on a disposed form.
    ''' </summary>
    Public Sub chiudi()
        Try
            RemoveHandler menuopzioni.SelectedIndexChanged, AddressOf menuopzioni_SelectedIndexChanged
            RemoveHandler campo.KeyPress, AddressOf numericocontrollo
            UnhookWindowsHookEx(_hookID)
            controlloTimer.Stop()
            Me.Dispose()
        Catch ex As Exception
            If Debugger.IsAttached Then
                Throw
            End If
            WriteLog.ScriviLog(ex.Message & ex.StackTrace)
            Dim messaggio As New TalteLor(False)
            messaggio.Messaggio("Si è verificato un'errore: " & ex.Message)
            messaggio.ShowDialog()
            Application.DoEvents()
            Application.Exit()
        End Try
    End Sub
    ''' <summary>
    ''' Reselects a row each time the list opens, which gives ProcessCmdKey a SelectedItem to read
    ''' when Enter is pressed.
    ''' </summary>
    Private Sub inizializza()
        Try
            If Me.DesignMode Then
                Exit Sub
            End If
            ' In VB, a String compared with Nothing is compared with the empty string, so this is
            ' true both before any selection is stored and for an empty value; a stored "2"
            ' selects the third row.
            If ultimoelementoopzioni = Nothing Then
                menuopzioni.SelectedIndex = 0
            Else
                menuopzioni.SelectedIndex = ultimoelementoopzioni
            End If
        Catch ex As Exception
            If Debugger.IsAttached Then
                Throw
            End If
            WriteLog.ScriviLog(ex.Message & ex.StackTrace)
            Dim messaggio As New TalteLor(False)
            messaggio.Messaggio("Si è verificato un'errore " & ex.Message)
            messaggio.ShowDialog()
            Application.DoEvents()
            Application.Exit()
        End Try
    End Sub
    ''' <summary>
    ''' Filters each typed character by setting Handled before it reaches the field. With
    ''' solonumeri, "5" and Backspace pass but "a" is blocked with a message. Otherwise, a read-only
    ''' field blocks every key press, control keys included, and shows a message.
    ''' </summary>
    Private Sub numericocontrollo(sender As Object, e As KeyPressEventArgs)
        Try
            If solonumeri Then
                ' Only digits and control keys such as Backspace get through.
                If Not Char.IsControl(e.KeyChar) AndAlso Not Char.IsDigit(e.KeyChar) Then
                    e.Handled = True
                    Dim messaggio As New TalteLor(False)
                    messaggio.Messaggio("Non sono consentite lettere o altri simboli, solo numeri")
                    messaggio.ShowDialog()
                End If
            Else
                If campo.ReadOnly Then
                    e.Handled = True
                    Dim messaggio As New TalteLor(False)
                    messaggio.Messaggio("Non è possibile scrivere in questo contesto poichè è un campo di sola lettura")
                    messaggio.ShowDialog()
                End If

            End If
        Catch ex As Exception
            If Debugger.IsAttached Then
                Throw
            End If
            WriteLog.ScriviLog(ex.Message & ex.StackTrace)
            Dim messaggio As New TalteLor(False)
            messaggio.Messaggio("Si è verificato un'errore" & ex.Message)
            messaggio.ShowDialog()
            chiudi()
        End Try
    End Sub

    ''' <summary>
    ''' Lays out the title, field and list at fixed positions and attaches the two handlers that
    ''' chiudi later removes. It reads titolo, multiriga and ReadOnly, so it relies on init having
    ''' run before avvia showed the form.
    ''' </summary>
    Private Sub WGCampo_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Try
            If Me.DesignMode Then
                Exit Sub
            End If
            Me.WindowState = FormWindowState.Maximized
            If titolo = "" Then
                Dim mes As New TalteLor(False)
                mes.Messaggio("Si è verificato un'errore imprevisto")
                mes.ShowDialog()
                Application.DoEvents()
                Application.Exit()
            Else
                LBTitolo.Font = New Font(LBTitolo.Font.FontFamily, 24, FontStyle.Regular)
                LBTitolo.Text = titolo
                LBTitolo.AutoSize = True
                LBTitolo.Location = New Point(10, 10)
                Me.Controls.Add(LBTitolo)
            End If

            ' LBTitolo.Bottom depends on the 24-point font and AutoSize set just above. The field
            ' and the list share this spot, so the list covers the field's place when apriopzioni
            ' swaps it in.
            campo.Location = New Point(10, LBTitolo.Bottom + 10)
            campo.Height = 800
            campo.Width = 600
            campo.Font = New Font(campo.Font.FontFamily, 24)
            Me.Controls.Add(campo)
            campo.Focus()
            menuopzioni.Location = New Point(10, LBTitolo.Bottom + 10)
            menuopzioni.Width = campo.Width
            menuopzioni.Height = 200
            ' The list starts hidden. When lettura.nvdarunning is false it is also disabled, so it
            ' cannot take focus until apriopzioni enables it.
            menuopzioni.Visible = False
            If lettura.nvdarunning Then
            Else
                menuopzioni.Enabled = False
            End If

            AddHandler menuopzioni.SelectedIndexChanged, AddressOf menuopzioni_SelectedIndexChanged
            Me.Controls.Add(menuopzioni)
            If multiriga Then
                campo.Multiline = True
            Else
                campo.Multiline = False
            End If
            AddHandler campo.KeyPress, AddressOf numericocontrollo
            Me.ControlBox = False
            ' AddressOf of a parameterless Sub is accepted as an EventHandler through VB's relaxed
            ' delegate conversion, so the sender and arguments passed from ProcessCmdKey are
            ' dropped. A read-only field gets three editing options and an editable one five,
            ' before the optional "Ricerca" and the final "Chiudi campo".
            If campo.ReadOnly = True Then
                aggiungiopzione("Copia", AddressOf CopiaTesto)
                aggiungiopzione("Seleziona riga corrente", AddressOf SelezionaRigaCorrente)
                aggiungiopzione("Seleziona tutto", AddressOf SelezionaTutto)
            Else
                aggiungiopzione("Taglia", AddressOf TagliaTesto)
                aggiungiopzione("Copia", AddressOf CopiaTesto)
                aggiungiopzione("Incolla", AddressOf IncollaTesto)
                aggiungiopzione("Seleziona riga corrente", AddressOf SelezionaRigaCorrente)
                aggiungiopzione("Seleziona tutto", AddressOf SelezionaTutto)
            End If
            If multiriga Then
                aggiungiopzione("Ricerca", AddressOf ricerca)
            End If
            aggiungiopzione("Chiudi campo", AddressOf campochiudi)
            ' Puts the caret at the start, so the text given to init is read and searched from the
            ' top.
            campo.SelectionStart = 0
        Catch ex As Exception
            If Debugger.IsAttached Then
                Throw
            End If
            WriteLog.ScriviLog(ex.Message & ex.StackTrace)
            Dim messaggio As New TalteLor(False)
            messaggio.Messaggio("Si è verificato un'errore: " & ex.Message)
            messaggio.ShowDialog()
            Application.DoEvents()
            Application.Exit()
        End Try
    End Sub
    ''' <summary>
    ''' Only raises chiusura and leaves closing and disposal to the subscriber.
    ''' </summary>
    Private Sub campochiudi()
        RaiseEvent chiusura(Me, Nothing)

    End Sub
    ''' <summary>
    ''' Opens a one-field Campi prompt under the key "c.cercaparola". The search itself runs in
    ''' campi_fine when the prompt raises Fine.
    ''' </summary>
    Private Sub ricerca()
        campi = New Campi
        campi.Aggiungi("Scrivi la parola da cercare", "c.cercaparola", True, False, "")
        AddHandler campi.Fine, AddressOf campi_fine
        campi.avvia()
    End Sub
    ''' <summary>
    ''' Reads the word under the same key ricerca used and disposes the prompt before searching. An
    ''' empty word does nothing.
    ''' </summary>
    Private Sub campi_fine()
        Dim parola As String = campi.RecuperaValore("c.cercaparola")
        campi.Dispose()
        If parola = "" Then

        Else
            ' For the text "uno due uno" with the caret at 0, a first search for "uno" starts at 0
            ' and selects characters 0–3. A second search starts at 3 and selects 8–11.
            Dim startIndex As Integer = campo.SelectionStart + campo.SelectionLength
            ' The search starts after the selection, so a word found before is passed over, and
            ' matches whole words only. A match becomes the selection. When nothing is found, the
            ' selection stays as it was.
            Dim trovata As Integer = campo.Find(parola, startIndex, RichTextBoxFinds.WholeWord)
            ' Mono's Find gives the place but, unlike Windows, does not select it.
            If trovata >= 0 Then campo.Select(trovata, parola.Length)
        End If
    End Sub
    ''' <summary>
    ''' Searches from the start of the text for any substring, case-sensitively, and scrolls to the
    ''' first match. HideSelection = False keeps the highlight visible when the field loses focus.
    ''' Errors return False with no message.
    ''' </summary>
    Private Function CercaTesto(parola As String) As Boolean
        Try
            Dim indice As Integer = campo.Text.IndexOf(parola)
            If indice >= 0 Then
                campo.SelectionStart = indice
                campo.SelectionLength = parola.Length
                campo.ScrollToCaret()
                campo.HideSelection = False
                Return True
            Else
                Dim mes As New TalteLor(False)
                mes.Messaggio("La parola " & parola & " non è stata trovata")
                mes.ShowDialog()
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Cutting needs a selection; without one, a message is shown and the text is left untouched.
    ''' </summary>
    Private Sub TagliaTesto()
        Try
            If campo.ReadOnly Then
                Dim mes As New TalteLor(False)
                mes.Messaggio("Il campo è di sola lettura, impossibile tagliare il testo")
                mes.ShowDialog()
            Else
                Dim testoSelezionato As String = campo.SelectedText
                If testoSelezionato <> "" Then
                    campo.Cut()
                Else
                    Dim mes As New TalteLor(False)
                    mes.Messaggio("Nessun testo selezionato")
                    mes.ShowDialog()
                End If
            End If
        Catch ex As Exception
            If Debugger.IsAttached Then
                Throw
            End If
            WriteLog.ScriviLog(ex.Message & ex.StackTrace)
            Dim mes As New TalteLor(False)
            mes.Messaggio("Si è verificato un'errore : " & ex.Message)
            mes.ShowDialog()
            chiudi()
        End Try
    End Sub

    ''' <summary>
    ''' Works on read-only fields too, matching the "Copia" option that Load adds in both modes.
    ''' </summary>
    Private Sub CopiaTesto()
        Try
            Dim testoSelezionato As String = campo.SelectedText
            If testoSelezionato <> "" Then
                campo.Copy()
            Else
                Dim mes As New TalteLor(False)
                mes.Messaggio("Nessun testo selezionato")
                mes.ShowDialog()
            End If
        Catch ex As Exception
            If Debugger.IsAttached Then
                Throw
            End If
            WriteLog.ScriviLog(ex.Message & ex.StackTrace)
            Dim mes As New TalteLor(False)
            mes.Messaggio("Si è verificato un'errore: " & ex.Message)
            mes.ShowDialog()
            chiudi()
        End Try
    End Sub

    ''' <summary>
    ''' Checks the clipboard text against the field's mode before Paste inserts the clipboard
    ''' contents. It is also reached through Ctrl+V in ProcessCmdKey. A clipboard without text does
    ''' nothing and shows no message.
    ''' </summary>
    Private Sub IncollaTesto()
        Try
            If campo.ReadOnly Then
                Dim mes As New TalteLor(False)
                mes.Messaggio("Impossibile incollare il testo, questo è un campo di sola lettura")
                mes.ShowDialog()
            Else
                If Clipboard.ContainsText() Then
                    Dim testo As String = Clipboard.GetText()
                    ' Spaces are removed only from this copy, which is used for the checks. For
                    ' example, "12 34" becomes "1234" and passes the digits-only check.
                    testo = testo.Replace(" ", "")
                    Dim riga As Boolean = TestoSingolaRiga(testo)
                    Dim numeri As Boolean = ContieneSoloNumeri(testo)
                    ' The three checks are independent. A multi-line numeric field meets only the
                    ' digits check, because the first and third branches both require solonumeri
                    ' to be False.
                    If multiriga = False AndAlso solonumeri = False Then
                        If riga = False Then
                            Dim mes As New TalteLor(False)
                            mes.Messaggio("Questo campo accetta solo una riga di testo.")
                            mes.ShowDialog()
                        Else
                            campo.Paste()
                        End If
                    End If
                    If solonumeri Then
                        If numeri = False Then
                            Dim mes As New TalteLor(False)
                            mes.Messaggio("Questo campo accetta solo numeri.")
                            mes.ShowDialog()
                        Else
                            campo.Paste()
                        End If
                    End If
                    If multiriga AndAlso solonumeri = False Then
                        campo.Paste()
                    End If
                End If
            End If
        Catch ex As Exception
            If Debugger.IsAttached Then
                Throw
            End If
            WriteLog.ScriviLog(ex.Message & ex.StackTrace)
            Dim mes As New TalteLor(False)
            mes.Messaggio("Si è verificato un'errore: " & ex.Message & ex.StackTrace)
            mes.ShowDialog()
            chiudi()
        End Try
    End Sub

    ''' <summary>
    ''' Selects the whole text, or shows a message when the field is empty.
    ''' </summary>
    Private Sub SelezionaTutto()
        Try
            If campo.Text.Length > 0 Then
                campo.SelectAll()
            Else
                Dim mes As New TalteLor(False)
                mes.Messaggio("Non è presente testo da poter selezionare")
                mes.ShowDialog()
            End If
        Catch ex As Exception
            If Debugger.IsAttached Then
                Throw
            End If
            WriteLog.ScriviLog(ex.Message & ex.StackTrace)
            Dim mes As New TalteLor(False)
            mes.Messaggio("Si è verificato un'errore: " & ex.Message)
            mes.ShowDialog()
        End Try
    End Sub
    ''' <summary>
    ''' Selects from the first character of the caret's line up to the first character of the next
    ''' line, so the line break is included. For "ab" + LF + "cd" with the caret at 1, this selects
    ''' 0–3. With the caret at 4 there is no next line, so the -1 becomes the text length and 3–5 is
    ''' selected. Unlike the other options, an error here exits the application.
    ''' </summary>
    Private Sub SelezionaRigaCorrente()
        Try
            If campo.Text.Length > 0 Then
                Dim cursorPosition As Integer = campo.SelectionStart
                Dim corrente As Integer = campo.GetLineFromCharIndex(cursorPosition)
                Dim start As Integer = campo.GetFirstCharIndexFromLine(corrente)
                Dim fine As Integer = campo.GetFirstCharIndexFromLine(corrente + 1)
                If fine = -1 Then
                    fine = campo.Text.Length
                End If
                campo.Select(start, fine - start)
            Else
                Dim mes As New TalteLor(False)
                mes.Messaggio("Nessun testo da selezionare")
                mes.ShowDialog()
            End If
        Catch ex As Exception
            If Debugger.IsAttached Then
                Throw
            End If
            WriteLog.ScriviLog(ex.Message & ex.StackTrace)
            Dim mes As New TalteLor(False)
            mes.Messaggio("Si è verificato un'errore: " & ex.Message)
            mes.ShowDialog()
            Application.DoEvents()
            Application.Exit()
        End Try
    End Sub
    ''' <summary>
    ''' Returns True for empty text. Either CR or LF alone counts as a line break.
    ''' </summary>
    Private Function TestoSingolaRiga(testo As String) As Boolean
        Try
            For Each carattere As Char In testo
                If carattere = vbCr OrElse carattere = vbLf Then
                    Return False ' C'è un ritorno a capo, quindi è più di una riga
                End If
            Next
            Return True ' Non è stato trovato alcun ritorno a capo, quindi è una singola riga
        Catch ex As Exception
            If Debugger.IsAttached Then
                Throw
            End If
            WriteLog.ScriviLog(ex.Message & ex.StackTrace)
            Dim mes As New TalteLor(False)
            mes.Messaggio("Si è verificato un'errore: " & ex.Message)
            mes.ShowDialog()
            chiudi()
        End Try
    End Function
    ''' <summary>
    ''' All returns True for an empty string, so a clipboard holding only spaces passes.
    ''' Char.IsDigit accepts any Unicode decimal digit, not only 0–9.
    ''' </summary>
    Private Function ContieneSoloNumeri(testo As String) As Boolean
        Try
            ' Verifica se ogni carattere del testo è un numero
            Return testo.All(AddressOf Char.IsDigit)
        Catch ex As Exception
            If Debugger.IsAttached Then
                Throw
            End If
            WriteLog.ScriviLog(ex.Message & ex.StackTrace)
            Dim mes As New TalteLor(False)
            mes.Messaggio("Si è verificato un'errore: " & ex.Message)
            mes.ShowDialog()
            chiudi()
        End Try
    End Function

    ''' <summary>
    ''' Each activation makes the form visible again if it was hidden and moves focus into the
    ''' field.
    ''' </summary>
    Private Sub attivato(sender As Object, e As EventArgs) Handles MyBase.Activated

        Try
            If Not Me.Visible Then
                Me.Visible = True
            End If
            Me.Focus()
            campo.Focus()
        Catch ex As Exception
            If Debugger.IsAttached Then
                Throw
            End If
            WriteLog.ScriviLog(ex.Message & ex.StackTrace)
            Dim mes As New TalteLor(False)
            mes.Messaggio("Si è verificato un'errore: " & ex.Message)
            mes.ShowDialog()
            chiudi()
        End Try
    End Sub
    ''' <summary>
    ''' The chiusura event carries no value, so subscribers read the entered text here, before
    ''' disposing the form.
    ''' </summary>
    Public Function ottienitesto() As String
        Return campo.Text
    End Function

    ''' <summary>
    ''' Standard Win32 values for the user32 calls below.
    ''' </summary>
    Private Const GWL_STYLE As Integer = -16
    Private Const WS_SYSMENU As Integer = &H80000
    Private Const SW_MAXIMIZE As Integer = 3
    Private Const WM_SYSCOMMAND As Integer = &H112
    Private Const SC_KEYMENU As Integer = &HF100
    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function SetWindowLong(hWnd As IntPtr, nIndex As Integer, dwNewLong As Integer) As Integer
    End Function

    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function GetWindowLong(hWnd As IntPtr, nIndex As Integer) As Integer
    End Function

    <DllImport("user32.dll")>
    Private Shared Function ShowWindow(hWnd As IntPtr, nCmdShow As Integer) As Boolean
    End Function

    Private Const WH_KEYBOARD_LL As Integer = 13
    Private Const WM_KEYDOWN As Integer = &H100
    Private Const WM_KEYUP As Integer = &H101
    ''' <summary>
    ''' Matches the signature Windows calls for a low-level keyboard hook.
    ''' </summary>
    Private Delegate Function LowLevelKeyboardProc(nCode As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
    ''' <summary>
    ''' Keeping the delegate in a field stops the garbage collector from freeing it while the native
    ''' hook still points at it.
    ''' </summary>
    Private _proc As LowLevelKeyboardProc = AddressOf HookCallback
    ''' <summary>
    ''' Stays zero until OnLoad sets the hook.
    ''' </summary>
    Private _hookID As IntPtr = IntPtr.Zero
    <DllImport("user32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function SetWindowsHookEx(idHook As Integer, lpfn As LowLevelKeyboardProc, hMod As IntPtr, dwThreadId As UInteger) As IntPtr
    End Function
    <DllImport("user32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function UnhookWindowsHookEx(hhk As IntPtr) As Boolean
    End Function
    <DllImport("user32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function CallNextHookEx(hhk As IntPtr, nCode As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
    End Function
    <DllImport("kernel32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function GetModuleHandle(lpModuleName As String) As IntPtr
    End Function
    Private Function SetHook(proc As LowLevelKeyboardProc) As IntPtr
        ' The Using blocks dispose only the Process and ProcessModule wrappers; the module handle
        ' passed to SetWindowsHookEx belongs to the loaded module.
        Using currentProcess As Process = Process.GetCurrentProcess()
            Using currentModule As ProcessModule = currentProcess.MainModule
                ' Thread id 0 makes the low-level hook system-wide, so key presses meant for other
                ' applications also pass through HookCallback while this form exists; it acts only
                ' while the form is the active one.
                Return SetWindowsHookEx(WH_KEYBOARD_LL, proc, GetModuleHandle(currentModule.ModuleName), 0)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' lParam points at the low-level hook's key structure, whose first field is the virtual-key
    ''' code, so one Int32 read gives the key. The event is always passed on with CallNextHookEx, so
    ''' Left Alt still reaches other handlers.
    ''' </summary>
    Private Function HookCallback(nCode As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
        Dim vkCode As Integer = Marshal.ReadInt32(lParam)
        Dim key As Keys = CType(vkCode, Keys)
        ' wParam is not checked, so a Left Alt key-down and its key-up each call apriopzioni. The
        ' MenuOpzioniAperto guard turns the second call into a no-op. Only the active window
        ' answers, so Left Alt pressed in another one is left to it.
        If key = Keys.LMenu AndAlso Form.ActiveForm Is Me Then
            apriopzioni()
        End If
        Return CallNextHookEx(_hookID, nCode, wParam, lParam)
    End Function

    ''' <summary>
    ''' Handles Enter, Escape and Ctrl+V before the focused control sees them; returning True stops
    ''' the key here. When the list is open, Enter and Escape both close it and restore the field,
    ''' and Enter then runs the selected option.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
        If keyData = Keys.Enter Then
            ' Azioni da eseguire quando viene premuto Invio

            If MenuOpzioniAperto Then
                ' Chiude il menù opzioni ed esegue la voce selezionata
                MenuOpzioniAperto = False
                menuopzioni.Visible = False
                menuopzioni.Enabled = False
                LBTitolo.Text = titolo

                If lettura.nvdarunning Then
                    campo.Visible = True
                Else
                    campo.Visible = True
                    campo.Enabled = True
                End If
                ' Focus returns to the field before the handler runs, so the editing options act
                ' on the field.
                campo.Focus()
                Dim itemSelezionato As String = menuopzioni.SelectedItem.ToString()
                If eventiOpzioni.ContainsKey(itemSelezionato) Then
                    eventiOpzioni(itemSelezionato).Invoke(Me, EventArgs.Empty)

                End If

            Else

                ' With the list closed, Enter ends a single-line field by raising chiusura. A
                ' read-only multi-line field shows a message. An editable multi-line field passes
                ' Enter on, so the field gets the key and starts a new line.
                If campo.Multiline = False Then
                    RaiseEvent chiusura(Me, Nothing)
                Else
                    If campo.ReadOnly Then
                        Dim messaggio As New TalteLor(False)
                        messaggio.Messaggio("Non è possibile scrivere in questo contesto. Questo è un campo di sola lettura")
                        messaggio.ShowDialog()
                    Else
                        Return MyBase.ProcessCmdKey(msg, keyData)
                    End If

                End If

            End If
            Return True
        ElseIf keyData = Keys.Escape Then
            If MenuOpzioniAperto Then
                ' Chiude il menù opzioni e torna al campo
                MenuOpzioniAperto = False
                menuopzioni.Visible = False
                menuopzioni.Enabled = False
                LBTitolo.Text = titolo
                If lettura.nvdarunning Then
                    campo.Visible = True
                Else
                    campo.Visible = True
                    campo.Enabled = True
                End If
                Me.Focus()
                campo.Focus()
            Else
                ' A read-only field closes itself right away: it unhooks, stops the timer and
                ' disposes, without raising chiusura. An editable field leaves closing to the
                ' chiusura subscriber.
                If campo.ReadOnly Then
                    UnhookWindowsHookEx(_hookID)
                    controlloTimer.Stop()
                    Me.Dispose()

                Else
                    RaiseEvent chiusura(Me, Nothing)

                End If
            End If
            Return True
        ElseIf keyData = (Keys.V Or Keys.Control) Then
            IncollaTesto()
            Return True
        Else
            Return MyBase.ProcessCmdKey(msg, keyData)

        End If


    End Function
    ''' <summary>
    ''' Elapsed runs on a thread-pool thread, so the method calls itself again on the UI thread
    ''' through Invoke, then checks that the form still has a live handle before refocusing it.
    ''' </summary>
    Private Sub ControlloTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles controlloTimer.Elapsed
        Try
            ' Riesegue il metodo sul thread dell'interfaccia se InvokeRequired restituisce True
            If Me.InvokeRequired Then
                Me.Invoke(New MethodInvoker(Sub() ControlloTimer_Elapsed(sender, e)))
            Else
                ' Verifica se la finestra è ancora valida
                If Not Me.IsHandleCreated OrElse Me.IsDisposed Then
                    Exit Sub
                End If

                ' Verifica e porta in focus se necessario
                If Me.InvokeRequired Then
                    Me.Invoke(New Action(AddressOf VerificaEPortaInFocus))
                Else
                    VerificaEPortaInFocus()
                End If
            End If
        Catch ex As ObjectDisposedException
            ' Gestione dell'errore quando il controllo è stato disposto
        Catch ex As InvalidOperationException When Me.IsDisposed
            ' Mono reports an Invoke on a disposed form this way instead of ObjectDisposedException.
        Catch ex As Exception
            If Debugger.IsAttached Then
                Throw
            End If
            WriteLog.ScriviLog(ex.Message & ex.StackTrace)
            Dim mes As New TalteLor(False)
            mes.Messaggio("Si è verificato un errore: " & ex.Message)
            mes.ShowDialog()
            Application.DoEvents()
            Application.Exit()
        End Try
    End Sub


    ''' <summary>
    ''' Losing activation hides the form and starts the 5 ms timer. Each tick then tries to bring
    ''' the form back until VerificaEPortaInFocus succeeds and stops it.
    ''' </summary>
    Private Sub disattivato(sender As Object, e As EventArgs) Handles Me.Deactivate
        Try
            ' Nascondi la finestra quando perde il focus
            Me.Hide()

            ' Abilita il timer per gestire la visibilità della finestra
            If controlloTimer IsNot Nothing Then
                controlloTimer.Start()
            End If
        Catch ex As ObjectDisposedException
            ' Gestione dell'errore quando il controllo è stato disposto
            Application.Exit()
        Catch ex As Exception
            If Debugger.IsAttached Then
                Throw
            End If
            WriteLog.ScriviLog(ex.Message & ex.StackTrace)
            Dim mes As New TalteLor(False)
            mes.Messaggio("Si è verificato un errore: " & ex.Message)
            mes.ShowDialog()
            Application.DoEvents()
            Application.Exit()
        End Try
    End Sub


    Private Sub VerificaEPortaInFocus()
        Try
            ' Invoca l'azione sul thread principale se InvokeRequired restituisce True
            If Me.InvokeRequired Then
                Me.Invoke(New Action(AddressOf VerificaEPortaInFocus))
            Else
                ' Recupera le finestre aperte
                Dim finestreAperte = Application.OpenForms
                If finestreAperte.Count > 0 AndAlso Not Me.IsDisposed AndAlso Me.IsHandleCreated Then
                    ' Focused refers to the form itself, not its child controls, so with the caret
                    ' in the field it is False. Being the last entry of Application.OpenForms is
                    ' what decides, and until then the timer keeps ticking.
                    If finestreAperte(finestreAperte.Count - 1) Is Me AndAlso Not Me.Focused Then
                        ' WGCampo più recente, portarlo in focus se non lo è ancora
                        Me.Show() ' Assicurati che il WGCampo sia visibile
                        Me.Focus()
                        campo.Focus()
                        ' Arresta il timer
                        controlloTimer.Stop()
                    End If
                End If
            End If
        Catch ex As ObjectDisposedException
            ' Gestione dell'errore quando il controllo è stato disposto
        Catch ex As InvalidOperationException When Me.IsDisposed
            ' Mono reports an Invoke on a disposed form this way instead of ObjectDisposedException.
        Catch ex As Exception
            If Debugger.IsAttached Then
                Throw
            End If
            WriteLog.ScriviLog(ex.Message & ex.StackTrace)
            Dim mes As New TalteLor(False)
            mes.Messaggio("Si è verificato un errore: " & ex.Message)
            mes.ShowDialog()
            Application.DoEvents()
            Application.Exit()
        End Try
    End Sub
    ''' <summary>
    ''' RichTextBox.LoadFile with only a path expects rich text format and throws ArgumentException
    ''' for other content. With no catch here, that exception reaches the caller.
    ''' </summary>
    Public Sub Carica(percorso As String)
        campo.LoadFile(percorso)
    End Sub
End Class
