Imports garvato
Imports System.Windows.Forms

Friend Class editor
    Private editorfile As New CLSEditor
    Private WithEvents campo As New garvato.WGCampo
    Private WithEvents sceltadirectory As garvato.WGFileDialog
    Private WithEvents campi As garvato.Campi
    Private percorsosalvataggio As String
    Private testosalvato As String = ""
    Private WithEvents domanda As garvato.WGDomanda
    ''' <summary>
    ''' Avvia la finestra dell'editor
    ''' </summary>
    ''' <param name="percorsofile">Percorso del file da aprire</param>
    ''' <param name="testo">Testo da visualizzare</param>
    Public Sub avvia(Optional percorsofile As String = "", Optional testo As String = "") ' Metodo per avviare l'editor
        Dim testovisualizzato As String = ""
        ' Supplied text takes precedence; the path is remembered only when no text is given, so
        ' only then does Salva write straight to that file.
        If testo = "" Then
            If percorsofile = "" Then
            Else
                percorsosalvataggio = percorsofile
                testovisualizzato = editorfile.LeggiFile(percorsofile) 'Metodo per leggere il file
            End If

        Else
            testovisualizzato = testo
        End If

        campo.aggiungiopzione("Salva", (Sub() salva()))
        campo.aggiungiopzione("Salva con nome", (Sub() salvanome()))
        AddHandler campo.chiusura, AddressOf chiuditesto
        campo.init("Editor", testovisualizzato, True, False, False) 'Iniziamo il campo di testo
        If testo = "" Then testosalvato = campo.ottienitesto()
        campo.avvia()
    End Sub

    Private Sub salva()
        ' Without a known path, saving falls back to choosing a folder and a name.
        If percorsosalvataggio = "" Then
            salvanome()
        Else
            Try
                editorfile.ScriviFile(percorsosalvataggio, campo.ottienitesto()) 'Metodo per scrivere il file
            Catch ex As Exception
                MostraErrore(ex)
                Return
            End Try
            ' Storing the saved text lets chiuditesto spot unsaved changes by comparison.
            testosalvato = campo.ottienitesto()
            Dim messaggio As New garvato.TalteLor(False)

            messaggio.Messaggio("File salvato con successo")
            messaggio.ShowDialog()
        End If
    End Sub


    Private Sub salvanome()
        sceltadirectory = New garvato.WGFileDialog
        AddHandler sceltadirectory.singolaselezione, AddressOf selezioneterminata
        sceltadirectory.MultiselezioneConsentita = False
        sceltadirectory.Avvia("")
    End Sub
    ''' <summary>
    ''' The selection is treated as a folder; the file name is asked for next.
    ''' </summary>
    Private Sub selezioneterminata(e As String)
        percorsosalvataggio = e
        campi = New garvato.Campi
        campi.Aggiungi("Scrivi il nome che vuoi dare al file", "v.filename", False, False, "")
        AddHandler campi.Fine, AddressOf chiudicampi


        campi.avvia()
    End Sub
    Private Sub chiudicampi()
        Dim valore As String = campi.RecuperaValore("v.filename")
        ' The name form is disposed, and its keyboard hook with it, which would otherwise go on
        ' holding Tab and Alt back in the editor.
        campi.Dispose()
        ' For example, folder C:\Docs and name note give C:\Docs\note.txt.
        percorsosalvataggio += "\" & valore & ".txt"
        Try
            editorfile.ScriviFile(percorsosalvataggio, campo.ottienitesto()) 'Metodo per scrivere un file
        Catch ex As Exception
            MostraErrore(ex)
            Return
        End Try

        testosalvato = campo.ottienitesto()
        Dim messaggio As New garvato.TalteLor(False)

        messaggio.Messaggio("Salvataggio avvenuto con successo") 'Messaggio di avviso

        messaggio.ShowDialog()

    End Sub

    Private Sub chiuditesto()
        ' The editor closes at once only when the shown text matches the last saved text.
        If testosalvato = campo.ottienitesto() Then
            campo.chiudi()
        Else
            domanda = New garvato.WGDomanda
            domanda.avvia("Ci sono delle modifiche al testo non salvate, si vogliono salvare?", True)

        End If
    End Sub

    Private Sub MostraErrore(ex As Exception)
        Dim messaggio As New garvato.TalteLor(False)
        messaggio.Messaggio("Si è verificato un'errore durante il salvataggio: " & ex.Message)
        messaggio.ShowDialog()
    End Sub

    Private Sub risposta(rispostadom As DialogResult) Handles domanda.rispostadomanda
        If rispostadom = DialogResult.Yes Then
            salva()
            ' The editor closes only once the text is saved; a save given up or failed keeps it.
            If testosalvato = campo.ottienitesto() Then campo.chiudi()
        ElseIf rispostadom = DialogResult.No Then
            campo.chiudi()
        ElseIf rispostadom = DialogResult.Cancel Then
            ' Cancel keeps the editor open with its text unchanged.
            Return
        End If
    End Sub

End Class
