Imports System.Windows.Forms
Imports System.Drawing.Design
Imports System.ComponentModel.Design
Imports System.Drawing
Imports System.Threading

Partial Class Menu
    Inherits UserControl

    Private formdati As WGFormUtils = WGFormUtils.GetInstance()
    Dim WriteLog As New Logger

    ''' <summary>
    ''' Keyed by item text, so two entries cannot share a label.
    ''' </summary>
    Private eventiVoci As New Dictionary(Of String, EventHandler)() ' Dizionario {nome: valore_evento}
    Private menuOpzioniAperto As Boolean = False '   Stato del menu prinicpale 
    Private posizioneCursor As Integer = 0 ' Per tenere traccia della posizione del cursore

    ''' <summary>
    ''' Shadows hides any inherited member with the same name. Subscribers must use this type, not a
    ''' base reference, to receive these events.
    ''' </summary>
    Shadows Event tabpremuto As EventHandler ' Evento scatenato quando viene premuto il tab
    Shadows Event chiudi As EventHandler ' Evento che scatta quando il menù viene chiuso
    Public Event EscPremuto As EventHandler ' Evento scatena quando viene premuto il tasto escape dai controlli interni alla user
    Public Event tastopremuto As EventHandler(Of KeyEventArgs)

    '  Mantiene la posizione dell'ultimo elemento per poter poi far ripristinare la posizione del cursore.
    Private ultimoelemento As Integer = 0
    Private titolo As String ' Dove tenere il nome dela lista
#Region "METODI"

    Public Sub New()

        Try
            Me.Dock = DockStyle.Fill ' Impostiamo il Dock su DockStyle.Fill

            Menuvoci.Dock = DockStyle.Fill ' Fa espandere la lista anche in altezza
            AddHandler Menuvoci.SelectedIndexChanged, AddressOf menuvoci_SelectedIndexChanged ' Associa il gestore dell'evento al ListBox

            Me.Controls.Add(Menuvoci)
        Catch ex As Exception
            ' Under a debugger the exception propagates. Otherwise it is logged, shown in a dialog
            ' and the application exits. Every method here follows this pattern.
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



    End Sub

    ' gestisce gli input da tastiera

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean

        ' Tab only raises tabpremuto and is not consumed, so the base handling below still moves
        ' focus as usual.
        If keyData = Keys.Tab Then
            RaiseEvent tabpremuto(Me, Nothing) ' Scatena l'evento
        End If

        If keyData = Keys.Enter Then
            ' Gestione del tasto Enter
            HandleEnterKey()
        ElseIf keyData = Keys.Back Then
            ' Gestione del tasto Backspace
            HandleBackKey()
        ElseIf keyData = Keys.Escape Then

            ' Another control sets this flag when it has already handled Escape. The flag is
            ' cleared, so the menu stays open for that one press and the next Escape closes it.
            If formdati.escpremutoaltrocontrollo = True Then
                formdati.escpremutoaltrocontrollo = False
            Else
                ' Gestione del tasto Escape
                HandleEscapeKey()

            End If

        End If

        ' Verifica dello stato della tastiera (ad esempio, SHIFT)
        ' Only Shift with an arrow, the keys that would extend the selection, is refused.
        If My.Computer.Keyboard.ShiftKeyDown AndAlso (keyData = (Keys.Shift Or Keys.Up) OrElse keyData = (Keys.Shift Or Keys.Down)) Then
            Dim Messaggio As New TalteLor(False)
            Messaggio.Messaggio("In questo menù non è consentita la multiselezione")
            Messaggio.ShowDialog()

        End If

        ' Enter, Backspace and Escape are still passed to the base class, so this control never
        ' marks them as handled.
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    Private Sub HandleEnterKey()

        If Me.InvokeRequired Then
            Me.Invoke(Sub() HandleEnterKey())
        Else
            Dim selectedOption As String
            ' Verifica che la voce selezionata esista nel dizionario
            If Menuvoci.SelectedItem Is Nothing Then Return
            selectedOption = Menuvoci.SelectedItem.ToString()
            ' The key is the item text, matching what aggiungi stored. An entry with no handler
            ' does nothing.
            If eventiVoci.ContainsKey(selectedOption) Then
                ' Esegui l'evento associato
                eventiVoci(selectedOption).Invoke(Nothing, EventArgs.Empty)
            End If
        End If

    End Sub
    Private Sub HandleBackKey()

        If Me.InvokeRequired Then
            Me.Invoke(Sub() HandleBackKey())
        Else
            ' The sender is Nothing, so subscribers cannot tell which menu closed from the
            ' arguments.
            RaiseEvent chiudi(Nothing, EventArgs.Empty)
        End If

    End Sub
    Private Sub HandleEscapeKey()

        If Me.InvokeRequired Then
            Me.Invoke(Sub() HandleEscapeKey())
        Else
            RaiseEvent chiudi(Nothing, EventArgs.Empty)
        End If

    End Sub

    ' Metodo per aggiungere una voce con l'evento da eseguire alla pressione di Invio
    Public Sub aggiungi(ByVal testoVoce As String, ByVal evento As EventHandler)
        ' Assicurati che l'operazione venga eseguita sul thread della UI
        If Me.InvokeRequired Then
            ' Invoke blocks until the item is added on the UI thread. The caller can rely on the
            ' entry existing once this returns.
            Me.Invoke(Sub() aggiungi(testoVoce, evento))
        Else
            ' A duplicate text is ignored entirely, so the first handler registered for that text
            ' is kept.
            Try
                ' Verifica se la voce esiste già per evitare duplicati
                If Not Menuvoci.Items.Contains(testoVoce) Then
                    ' Aggiungi la nuova voce alla lista
                    Menuvoci.Items.Add(testoVoce)

                    ' Aggiungi l'evento al dizionario
                    eventiVoci(testoVoce) = evento

                    ' Chiamata al metodo che regola l'altezza del ListBox in base ai contenuti
                    AggiornaAltezzaListBox(Menuvoci)
                End If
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

    ' Gestisce l'evento di cambio elemento selezionato in Menuvoci
    Private Sub menuvoci_SelectedIndexChanged(sender As Object, e As EventArgs)

        If Me.InvokeRequired Then
            Me.Invoke(Sub() menuvoci_SelectedIndexChanged(sender, e))
        Else
            Try
                ' Durante la progettazione non trasportiamo gli eventi
                If Me.DesignMode Then Return

                If Menuvoci.Items.Count > 0 Then
                    ' A list that has items but no selection keeps the last position.
                    If Menuvoci.SelectedItem Is Nothing Then Return
                    ' Salvo la posizione per ripristinarla successivamente
                    ultimoelemento = Menuvoci.SelectedIndex
                Else
                    ' Reaching this with an empty list shows a message and ends the whole
                    ' application.
                    Dim Messaggio As New TalteLor(False)
                    Messaggio.Messaggio("Non sono presenti voci da mostrare")
                    Messaggio.ShowDialog()

                    System.Windows.Forms.Application.DoEvents()
                    System.Windows.Forms.Application.Exit()

                End If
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

    ' Metodo per calcolare l'altezza del ListBox
    Private Sub AggiornaAltezzaListBox(ByVal listBox As ListBox)
        ' Assicurati che l'operazione venga eseguita sul thread della UI
        If Me.InvokeRequired Then
            Me.Invoke(Sub() AggiornaAltezzaListBox(listBox))
        Else
            Try
                ' Imposta l'altezza del singolo elemento
                Dim itemHeight As Integer = 20
                Dim extraHeight As Integer = 2 ' Spazio aggiuntivo (padding)

                ' Calcola l'altezza totale
                listBox.Height = (listBox.Items.Count * itemHeight) + extraHeight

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

    Public Function FocusVoci() As Boolean


        ' Verifica  invoke
        If Me.InvokeRequired Then
            ' The call runs on the control's thread and its result is handed back.
            Return CBool(Me.Invoke(New Func(Of Boolean)(AddressOf FocusVoci)))
        End If

        Try
            'Selezioniamo l'ultima voce in memoria
            If ultimoelemento = 0 Then
                If Menuvoci.Items.Count > 0 Then
                    Menuvoci.SelectedIndex = 0
                End If
            Else
                If Menuvoci.Items.Count > 0 Then
                    ' ultimoelemento must still be below Items.Count. A larger value makes
                    ' SelectedIndex throw, and the catch ends the application.
                    Menuvoci.SelectedIndex = ultimoelemento
                End If

            End If
            ' True is returned even when there are no items and nothing was selected.
            Return True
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
            Return False
        End Try


    End Function

    Private Sub Menu_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        If Me.InvokeRequired Then
            Me.Invoke(Sub() Menu_Load(sender, e))
        Else
            Try
                ' Verifichiamo che ci siano elementi in Menuvoci
                If Menuvoci.Items.Count > 0 Then
                    ' Selezioniamo l'elemento utilizzando l'indice
                    Menuvoci.SelectedIndex = 0
                End If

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
    ' Copia solo i valori del solo menù
    Public Sub CopiaValoriSoloMenu()

        If Me.InvokeRequired Then
            Me.Invoke(Sub() CopiaValoriSoloMenu())
        Else
            Try
                ' Creiamo una lista temporanea per memorizzare gli elementi
                Dim elementi As New List(Of String)


                ' Scriviamo ogni elemento nella lista
                For Each line As String In Menuvoci.Items
                    ' The cast to String holds because aggiungi only adds strings.
                    elementi.Add(line)
                Next

                ' Uniamo tutti gli elementi con un separatore di nuova riga
                Dim contenutoElenco As String = String.Join(Environment.NewLine, elementi)

                ' Scriviamo il contenuto negli appunti
                Clipboard.SetText(contenutoElenco)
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

    'Seleziona un dato elemento nella lista
    Public Sub selezionavoce(ByVal indice As Integer)

        If Me.InvokeRequired Then
            Me.Invoke(Sub() selezionavoce(indice))
        Else
            Try
                ' indice must be between -1 and Items.Count - 1. Any other value throws, and the
                ' catch ends the application.
                If Menuvoci.Items.Count > 0 Then
                    ' Selezioniamo l'elemento utilizzando l'indice
                    Menuvoci.SelectedIndex = indice
                End If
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

    'Restituisce l'indice dell'elemento selezionato nella lista
    Public Function elementovoceselezionato() As Integer


        ' Verifica invoke
        If Me.InvokeRequired Then
            ' The call runs on the control's thread and its result is handed back.
            Return CInt(Me.Invoke(New Func(Of Integer)(AddressOf elementovoceselezionato)))
        End If

        Try
            ' SelectedIndex itself is -1 when items exist but none is selected, so -1 alone does
            ' not mean the list is empty.
            If Menuvoci.Items.Count > 0 Then
                ' Restituiamo l'indice dell'elemento selezionato
                Return Menuvoci.SelectedIndex
            End If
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
            Return -1
        End Try

        ' Se non ci sono elementi, si ritorna -1
        Return -1

    End Function


#End Region

End Class
