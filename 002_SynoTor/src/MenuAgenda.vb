''' <summary>
''' Drives the agenda menus: adding an appointment, listing appointments and, from that list,
''' viewing, editing, deleting or marking one as done, all through the object CLSAgenda.GetInstance
''' returns. Each action opens a GarvaTo dialog and continues in the handler of that dialog's event,
''' so control runs from avvia to a menu choice, then to a form or list, then to the handler that
''' reads the values and calls CLSAgenda. The fields hold the values of the form in progress.
''' idmodifica carries the edited id from modificaappuntamento to modificacampi, and elenco holds
''' the open list that later actions read the selected id from.
''' </summary>
Class MenuAgenda
    Dim classeagenda As CLSAgenda
    ''' <summary>
    ''' Working copies of the last form's values, overwritten by finecampi or modificacampi just
    ''' before each save.
    ''' </summary>
    Dim oggetto As String
    Dim nome As String
    Dim data As String
    Dim orainizio As String
    Dim orafine As String
    ''' <summary>
    ''' Set to Nessuna for a new appointment; for an edit it keeps the stored value, as neither form
    ''' has a field for it.
    ''' </summary>
    Dim frequenza As CLSAgenda.Frequenza
    Dim note As String
    Dim preavviso As Integer
    ''' <summary>
    ''' Id of the appointment being edited, set in modificaappuntamento and read in modificacampi,
    ''' so it must stay unchanged while the edit form is open.
    ''' </summary>
    Dim idmodifica As Integer
    ''' <summary>
    ''' Replaced for each new or edit form; the handler of its Fine event reads the values and then
    ''' disposes it.
    ''' </summary>
    Private WithEvents campi As GarvaTo.Campi
    Private WithEvents elencoappuntamento As GarvaTo.WGMenuLista
    ''' <summary>
    ''' List built by consulta; edit, delete, view and mark-done all read the selected id from it.
    ''' </summary>
    Private WithEvents elenco As GarvaTo.WGMenuLista
    Sub New()
        classeagenda = CLSAgenda.GetInstance()
    End Sub
    Sub avvia()
        Dim menu As New GarvaTo.WGMenu
        ' Each entry binds a label to the procedure run when it is chosen.
        menu.aggiungi("Nuovo appuntamento", AddressOf nuovoappuntamento)
        menu.aggiungi("Consultazione appuntamenti", AddressOf consulta)
        menu.avvia("Menu agenda")
    End Sub
    Private Sub nuovoappuntamento()
        campi = New GarvaTo.Campi
        ' The second argument is the key later passed to RecuperaValore, and the last is the
        ' starting value, which the edit form fills with the stored data.
        campi.Aggiungi("oggetto", "c.oggetto", True, False, "")
        campi.Aggiungi("Nome appuntamento", "c.nome", True, False, "")
        campi.AggiungiData("Data appuntamento", "c.data", True, False, "")
        campi.AggiungiOrario("Ora inizio appuntamento", "c.inizio", True, False, "")
        campi.AggiungiOrario("Ora fine appuntamento", "c.fine", True, False, "")
        campi.Aggiungi("Note appuntamento", "c.note", True, False, "")
        campi.AggiungiNumerico("Numero minuti di preavviso", "c.preavviso", True, False, "")
        AddHandler campi.Fine, AddressOf finecampi
        campi.avvia()
    End Sub
    Private Sub finecampi()
        ' If any required field is empty the entry counts as cancelled and nothing is saved.
        If campi.TuttiObbligatoriRiempiti = True Then
            nome = campi.RecuperaValore("c.nome")
            data = campi.RecuperaValore("c.data")
            oggetto = campi.RecuperaValore("c.oggetto")
            orainizio = campi.RecuperaValore("c.inizio")
            orafine = campi.RecuperaValore("c.fine")
            note = campi.RecuperaValore("c.note")
            preavviso = campi.RecuperaValore("c.preavviso")
            frequenza = CLSAgenda.Frequenza.Nessuna
            ' Every value is copied out before Dispose, since the form is not read again after it.
            campi.Dispose()
            ' The result only selects which message is shown; the form is not reopened on failure.
            Dim risultato As Boolean = classeagenda.AggiungiAppuntamento(oggetto, nome, orainizio, orafine, note, preavviso, frequenza, data, "")
            If risultato = True Then
                Dim messaggio As New GarvaTo.TalteLor(False)
                messaggio.Messaggio("Appuntamento inserito con successo")
                messaggio.ShowDialog()
            Else
                Dim messaggio As New GarvaTo.TalteLor(False)
                messaggio.Messaggio("Appuntamento non salvato")
                messaggio.ShowDialog()
            End If
        Else
            Dim messaggio As New GarvaTo.TalteLor(False)
            messaggio.Messaggio("L'inserimento di un nuovo appuntamento è stato annullato")
            ' Show rather than ShowDialog, so this notice does not block.
            messaggio.Show()
            campi.Dispose()
        End If
    End Sub
    Private Sub consulta()
        Dim elenco As New List(Of CLSAgenda.Appuntamento)
        ' The local elenco hides the field of the same name, so Me.elenco is used for the menu
        ' below.
        elenco.AddRange(classeagenda.OttieniAppuntamenti())
        If elenco.Count > 0 Then
            Me.elenco = New GarvaTo.WGMenuLista()
            Me.elenco.ImpostaTitolo("Consultazione elenco appuntamenti")
            Me.elenco.multiselezioneconsentita = False
            For Each appuntamento As CLSAgenda.Appuntamento In elenco
                ' Each row shows the name and carries the id as text; that text is what
                ' OttieniElemento later returns.
                Me.elenco.AggiungiElemento(appuntamento.Nome, appuntamento.Id.ToString())
            Next
            AddHandler Me.elenco.ElementoSelezionato, AddressOf visualizzaappuntamento
            AddHandler Me.elenco.escpremuto, AddressOf chiudielenco
            Me.elenco.aggiungiopzione("Modifica appuntamento", AddressOf modificaappuntamento)
            Me.elenco.aggiungiopzione("Elimina appuntamento", AddressOf eliminaappuntamento)
            Me.elenco.aggiungiopzione("Imposta come eseguito", AddressOf impostaeseguito)
            Me.elenco.avvia(False)
        Else
            Dim domandaappuntamento As New GarvaTo.WGDomanda()
            AddHandler domandaappuntamento.rispostadomanda, AddressOf rispostaappuntamento
            ' With an empty agenda the user is offered a new entry, which rispostaappuntamento
            ' starts only on Yes.
            domandaappuntamento.avvia("Non sono presenti appuntamenti nell'agenda. si vuole procedere all'immissione di un nuovo appuntamento?", False)
        End If
    End Sub
    Private Sub modificaappuntamento()
        ' The selected id is converted to Integer; for an Integer, comparing with Nothing tests
        ' for 0, so an id of 0 takes the not-found path.
        idmodifica = elenco.OttieniElemento
        If idmodifica = Nothing Then
            Dim messaggio As New GarvaTo.TalteLor(False)
            messaggio.Messaggio("Non è stato possibile recuperare l'appuntamento da modificare")
            messaggio.ShowDialog()
            Exit Sub
        End If
        ' The stored values prefill the form, so fields left untouched are saved as they were.
        Dim appuntamento As CLSAgenda.Appuntamento = (classeagenda.OttieniDettagliAppuntamento(idmodifica.ToString())).Value
        campi = New GarvaTo.Campi
        campi.Aggiungi("Modifica oggetto", "c.oggetto", True, False, appuntamento.Oggetto)
        campi.Aggiungi("Modifica nome appuntamento", "c.nome", True, False, appuntamento.Nome)
        campi.AggiungiData("Modifica data appuntamento", "c.data", True, False, appuntamento.Data)
        campi.AggiungiOrario("Modifica ora inizio appuntamento", "c.inizio", True, False, appuntamento.OraInizio)
        campi.AggiungiOrario("Modifica ora fine appuntamento", "c.fine", True, False, appuntamento.OraFine)
        campi.Aggiungi("Modifica note appuntamento", "c.note", True, False, appuntamento.Note)
        campi.AggiungiNumerico("Modifica minuti di preavviso", "c.preavviso", True, False, appuntamento.Preavviso.ToString())
        AddHandler campi.Fine, AddressOf modificacampi
        ' Kept aside because the form has no frequency field; modificacampi passes it back
        ' unchanged.
        Me.frequenza = appuntamento.Frequenza
        campi.avvia()
    End Sub
    'procedura chiamata al termine della compilazione del form di modifica
    Private Sub modificacampi()
        'in questo caso fare controlli sulla compilazione di tutti i campi'
        Dim risultato As Boolean
        If campi.TuttiObbligatoriRiempiti = True Then
            nome = campi.RecuperaValore("c.nome")
            data = campi.RecuperaValore("c.data")
            oggetto = campi.RecuperaValore("c.oggetto")
            orainizio = campi.RecuperaValore("c.inizio")
            orafine = campi.RecuperaValore("c.fine")
            note = campi.RecuperaValore("c.note")
            preavviso = campi.RecuperaValore("c.preavviso")
            ' frequenza keeps the repetition read in modificaappuntamento.
            campi.Dispose()
            ' The id kept from modificaappuntamento, passed as text, selects which appointment is
            ' replaced.
            risultato = classeagenda.ModificaAppuntamento(idmodifica.ToString, oggetto, nome, orainizio, orafine, note, preavviso, frequenza, data, "")
            If risultato = True Then
                Dim messaggio As New GarvaTo.TalteLor(False)
                messaggio.Messaggio("Modifica eseguita con successo")
                messaggio.ShowDialog()
            Else
                Dim messaggio As New GarvaTo.TalteLor(False)
                messaggio.Messaggio("C'è stato un'errore durante la modifica dell'appuntamento")
                messaggio.ShowDialog()
            End If
        Else
            ' A partly empty edit form is reported as incomplete and the stored appointment is
            ' left as it was.
            Dim messaggio As New GarvaTo.TalteLor(False)
            messaggio.Messaggio("Non sono stati riempiti tutti i campi")
            messaggio.ShowDialog()
        End If
    End Sub
    Private Sub rispostaappuntamento(rispostadom As DialogResult)
        If rispostadom = DialogResult.Yes Then
            nuovoappuntamento()
        End If
    End Sub
    Private Sub eliminaappuntamento()
        Dim domanda As New GarvaTo.WGDomanda
        AddHandler domanda.rispostadomanda, AddressOf risposta
        ' The deletion itself happens in risposta, once the user answers.
        domanda.avvia("Domanda: Eliminare definitivamente questo appuntamento?", False)
    End Sub
    Private Sub risposta(ByVal rispostadom As DialogResult)
        ' The selection is read when the answer arrives and checked before the answer, so a
        ' missing id is reported even on No.
        Dim idtarget As String = elenco.OttieniElemento()
        If idtarget = "" Then
            Dim messaggio As New GarvaTo.TalteLor(False)
            messaggio.Messaggio("Non è stato possibile recuperare l'appuntamento da eliminare")
            messaggio.ShowDialog()
            Exit Sub
        End If
        If rispostadom = DialogResult.Yes Then
            Dim risultato As Boolean = classeagenda.EliminaAppuntamento(idtarget)
            If risultato = True Then
                Dim messaggio As New GarvaTo.TalteLor(False)
                messaggio.Messaggio("Appuntamento eliminato con successo")
                messaggio.ShowDialog()
                Dim aggiornalista As New List(Of CLSAgenda.Appuntamento)
                ' After a delete the same list is cleared and refilled from the agenda, so it
                ' stays open with the remaining appointments.
                elenco.pulisci()
                aggiornalista.AddRange(classeagenda.OttieniAppuntamenti())
                If aggiornalista.Count > 0 Then
                    For Each elem As CLSAgenda.Appuntamento In aggiornalista
                        elenco.AggiungiElemento(elem.Nome, elem.Id.ToString())
                    Next
                Else
                    Dim mess As New GarvaTo.TalteLor(False)
                    mess.Messaggio("Non sono presenti appuntamenti da mostrare")
                    mess.ShowDialog()
                    ' With nothing left to show, the list is closed after the message.
                    elenco.abbandona()
                End If
            Else
                Dim messaggio As New GarvaTo.TalteLor(False)
                messaggio.Messaggio("Errore durante l'eliminazione dell'appuntamento")
                messaggio.ShowDialog()
            End If
        End If
    End Sub
    Private Sub visualizzaappuntamento(ByVal id As String)
        elencoappuntamento = New GarvaTo.WGMenuLista()
        elencoappuntamento.ImpostaTitolo("Consultazione dettagli appuntamento")
        elencoappuntamento.inviononconsentito = True
        elencoappuntamento.multiselezioneconsentita = False
        ' This only checks that a selection exists; the details are looked up with the id passed
        ' in by the event.
        Dim idtarget As Integer = elenco.OttieniElemento()
        If idtarget = Nothing Then
            Dim messaggio As New GarvaTo.TalteLor(False)
            messaggio.Messaggio("Non è stato possibile recuperare l'id dell'appuntamento")
            messaggio.ShowDialog()
            Exit Sub
        End If
        Dim appuntamento As CLSAgenda.Appuntamento = (classeagenda.OttieniDettagliAppuntamento(id)).Value
        ' Every detail row carries the same id; the status row carries empty text.
        Me.elencoappuntamento.AggiungiElemento("Oggetto:" & appuntamento.Oggetto, id)
        Me.elencoappuntamento.AggiungiElemento("Nome: " & appuntamento.Nome, id)
        Me.elencoappuntamento.AggiungiElemento("Data: " & appuntamento.Data, id)
        Me.elencoappuntamento.AggiungiElemento("Ora inizio: " & appuntamento.OraInizio, id)
        Me.elencoappuntamento.AggiungiElemento("Ora fine: " & appuntamento.OraFine, id)
        Me.elencoappuntamento.AggiungiElemento("Preavviso: " & appuntamento.Preavviso, id)
        Me.elencoappuntamento.AggiungiElemento("Stato: " & appuntamento.Stato, "")
        ' Esc calls abbandona on the detail list only, so the appointment list under it stays
        ' open.
        AddHandler elencoappuntamento.escpremuto, AddressOf chiudidettaglio
        elencoappuntamento.avvia(False)
    End Sub
    Private Sub chiudidettaglio()
        Me.elencoappuntamento.abbandona()
    End Sub
    Private Sub chiudielenco()
        Me.elenco.abbandona()
    End Sub
    Private Sub impostaeseguito()
        Dim idtarget As String = Me.elenco.OttieniElemento()
        If idtarget = "" Then
            Dim messaggio As New GarvaTo.TalteLor(False)
            messaggio.Messaggio("Non è stato possibile recuperare l'appuntamento da impostare come eseguito")
            messaggio.ShowDialog()
            Exit Sub
        End If
        ' The list is not refilled here, so its rows look the same after marking.
        Dim risultato As Boolean = classeagenda.SegnaPassato(idtarget)
        If risultato = True Then
            Dim messaggio As New GarvaTo.TalteLor(False)
            messaggio.Messaggio("Appuntamento impostato come eseguito")
            messaggio.ShowDialog()
        Else
            Dim messaggio As New GarvaTo.TalteLor(False)
            messaggio.Messaggio("Non è stato possibile segnare l'appuntamento come eseguito")
            messaggio.ShowDialog()
        End If
    End Sub
    ''' <summary>
    ''' Returns True only for a two-digit day, two-digit month and four-digit year in that order;
    ''' with a Nothing provider the current culture's separator and calendar apply, so a one-digit
    ''' day such as 5 fails. The parsed value is discarded.
    ''' </summary>
    Private Function VerificaData(ByVal data As String) As Boolean
        Dim dataval As DateTime
        Dim formato As String = "dd/MM/yyyy"
        Return DateTime.TryParseExact(data, formato, Nothing, System.Globalization.DateTimeStyles.None, dataval)
    End Function
End Class
