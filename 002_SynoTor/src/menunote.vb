' Runs the notes menu: the constructor builds a two-entry menu, and each entry starts a chain of
' event-driven steps instead of a single call. Creating a note goes from a title form (Campi,
' ending in Fine) to a text field (WGCampo, ending in chiusura) and then to CLSNote.AggiungiNota.
' Consulting notes fills a WGMenuLista with note titles keyed by note id. Its rename, edit-text
' and delete options each read the selected id into the shared idnota field before calling
' CLSNote. Because titolo, testo and idnota carry values from one handler to the next, each step
' depends on the one before it having set them.
Imports garvato
Public Class MenuNote
    ''' <summary>
    ''' oggetto che consente l'aggiunta e la modifica delle note
    ''' </summary>
    Private WithEvents elencocampi As Campi
    ''' <summary>
    ''' Title read in titoloinserito and held until testoinserito passes it to AggiungiNota together
    ''' with the text.
    ''' </summary>
    Private titolo As String
    Private testo As String
    ''' <summary>
    ''' Selected note id, kept as the string returned by the list; each list handler sets it, and
    ''' the completion handlers modificatitolonota and modificatestonota read it later, so they act
    ''' on whatever id was stored last.
    ''' </summary>
    Private idnota As String
    Private WithEvents testocampo As WGCampo
    Dim WithEvents menu As WGMenu
    Dim note As CLSNote
    Dim WithEvents listanote As WGMenuLista

    Public Sub New()
        note = New CLSNote
        menu = New WGMenu
        menu.aggiungi("Nuova nota", AddressOf nuovanota)
        menu.aggiungi("Consulta note", AddressOf consultanote)
        menu.avvia("Menu note")
    End Sub
    Private Sub nuovanota()
        elencocampi = New Campi
        ' The key c.titolonota is the one used to read the value back, both here in titoloinserito
        ' and in modificatitolonota.
        elencocampi.Aggiungi("Inserisci il titolo da dare alla nota", "c.titolonota", True, False, "")
        ' The title is read only in the Fine handler, once the form reports completion, not right
        ' after avvia.
        AddHandler elencocampi.Fine, AddressOf titoloinserito
        elencocampi.avvia()
    End Sub
    Private Sub titoloinserito()
        titolo = elencocampi.RecuperaValore("c.titolonota")
        ' The value is read before Dispose, so it is taken from the form before the form is
        ' released.
        elencocampi.Dispose()
        testocampo = New WGCampo
        ' Starts with empty text; the second flag is False here and True in notaselezionata, where
        ' the field is only for viewing.
        testocampo.init("Scrivi il testo della nota", "", True, False, False)
        AddHandler testocampo.chiusura, AddressOf testoinserito
        testocampo.avvia()
    End Sub
    Private Sub testoinserito()
        testo = testocampo.ottienitesto()
        ' Only the body is checked: an empty text cancels creation, while an empty title is not
        ' tested here.
        If testo = "" Then
            Dim messaggio As New TalteLor(False)
            messaggio.Messaggio("Il testo inserito risulta vuoto, pertanto la creazione della nota  è stata annullata")
            messaggio.ShowDialog()
        Else
            Dim risultato As Boolean
            ' AggiungiNota reports success as a Boolean; on False the user is sent to the log
            ' files and nothing is retried.
            risultato = note.AggiungiNota(titolo, testo)
            If risultato = True Then
                Dim messaggio As New TalteLor(False)
                messaggio.Messaggio("Nota inserita con successo")
                messaggio.ShowDialog()
            Else
                Dim messaggio As New TalteLor(False)
                messaggio.Messaggio("La nota non è stata aggiunta, verificare i file di log nella cartella SynoTor nella cartella documenti")
                messaggio.ShowDialog()

            End If
        End If
        ' Reached on every path, after the message box, so the field closes whether the note was
        ' saved, rejected or cancelled.
        testocampo.chiudi()

    End Sub

    Private Sub consultanote()
        listanote = New WGMenuLista
        ' Single selection, so OttieniElemento gives one id for the option handlers below.
        listanote.multiselezioneconsentita = False
        listanote.ImpostaTitolo("Elenco note inserite")
        AddHandler listanote.ElementoSelezionato, AddressOf notaselezionata
        AddHandler listanote.escpremuto, AddressOf chiudinote
        ' Each option handler works on the currently highlighted element and reads its id with
        ' OttieniElemento.
        listanote.aggiungiopzione("Modifica titolo nota", AddressOf modificatitolo)
        listanote.aggiungiopzione("Modifica testo nota", AddressOf modificatesto)
        listanote.aggiungiopzione("Elimina nota", AddressOf eliminanota)
        Dim lista As New List(Of Nota)
        ' With no notes the list window is never started and only a message is shown.
        lista.AddRange(note.RecuperaElencoNote())
        If lista.Count > 0 Then
            For Each n As Nota In lista
                ' The title is what is shown; the Id is the value that OttieniElemento later
                ' returns as a string.
                listanote.AggiungiElemento(n.Titolo, n.Id)
            Next
            listanote.avvia(False)
        Else
            Dim messaggio As New TalteLor(False)
            messaggio.Messaggio("Non sono presenti note da mostrare")
            messaggio.ShowDialog()
        End If
    End Sub
    Private Sub modificatitolo()
        idnota = listanote.OttieniElemento()
        ' An empty string means no id came back, so only a message is shown and no form opens.
        If idnota = "" Then
            Dim messaggio As New TalteLor(False)
            messaggio.Messaggio("Nessun'id nota recuperato")
            messaggio.ShowDialog()
        Else
            elencocampi = New Campi
            elencocampi.Aggiungi("Scrivi il nuovo titolo da dare alla nota", "c.titolonota", True, False, "")
            AddHandler elencocampi.Fine, AddressOf modificatitolonota
            elencocampi.avvia()

        End If
    End Sub
    Private Sub modificatitolonota()
        Dim titolonota As String
        titolonota = elencocampi.RecuperaValore("c.titolonota")
        elencocampi.Dispose()
        'Passato l'id della nota ad un intero, eseguito in visual basic col metodo Int
        Dim risultato As Boolean
        ' Int turns the string id into a whole number and CInt narrows it to Integer, so "12"
        ' arrives as 12.
        risultato = note.ModificaTitoloNota(CInt(Int(idnota)), titolonota)
        If risultato = True Then
            Dim messaggio As New TalteLor(False)
            messaggio.Messaggio("Nota aggiornata con successo")
            messaggio.ShowDialog()
            Dim lista As New List(Of Nota)
            ' After a successful rename the open list is cleared and rebuilt from storage, so the
            ' new title is shown in place.
            listanote.pulisci()
            lista.AddRange(note.RecuperaElencoNote())
            If lista.Count > 0 Then
                For Each n As Nota In lista
                    listanote.AggiungiElemento(n.Titolo, n.Id)
                Next
            Else
                Dim messaggio2 As New TalteLor(False)
                messaggio2.Messaggio("Non sono presenti note da mostrare")
                messaggio2.ShowDialog()
                ' If storage is now empty, the list window is left instead of staying open with
                ' nothing in it.
                listanote.abbandona()
            End If
        Else
            Dim messaggio As New TalteLor(False)
            messaggio.Messaggio("Il titolo non è stato modificato, verificare i log nella cartella SynoTor in documenti")
            messaggio.ShowDialog()
        End If

    End Sub
    Private Sub modificatesto()
        idnota = listanote.OttieniElemento()
        If idnota = "" Then
            Dim messaggio As New TalteLor(False)
            messaggio.Messaggio("Nessun'id nota recuperato")
            messaggio.ShowDialog()
        Else
            testocampo = New WGCampo
            AddHandler testocampo.chiusura, AddressOf modificatestonota
            Dim vecchio_testo As String
            ' The stored text is loaded first, so the field opens already filled and the user
            ' edits it rather than retyping it.
            vecchio_testo = note.VisualizzaTestoNota(CInt(Int(idnota)))
            testocampo.init("Modifica testo nota", vecchio_testo, True, False, False)
            testocampo.avvia()
            'recupero e aggiornamento del testo della nota selezionata
        End If
    End Sub
    Private Sub modificatestonota()
        testo = testocampo.ottienitesto()
        ' An empty result cancels the edit, so a note is never saved with an empty body.
        If testo = "" Then
            Dim messaggio As New TalteLor(False)
            messaggio.Messaggio("Il testo inserito risulta vuoto, pertanto la modifica della nota è stata annullata")
            messaggio.ShowDialog()
            testocampo.chiudi()
        Else
            ' The field is closed before saving, as it is on the cancel branch, so it is gone
            ' before any message appears.
            testocampo.chiudi()
            Dim risultato As Boolean
            risultato = note.ModificaTestoNota(CInt(Int(idnota)), testo)
            If risultato = True Then
                Dim messaggio As New TalteLor(False)
                messaggio.Messaggio("Nota aggiornata con successo")
                messaggio.ShowDialog()
            Else
                Dim messaggio As New TalteLor(False)
                messaggio.Messaggio("Non è stato possibile aggiornare il testo della nota, verificare i log nella cartella SynoTor in documenti")
                messaggio.ShowDialog()

            End If
        End If

    End Sub
    Private Sub eliminanota()
        idnota = listanote.OttieniElemento()
        If idnota = "" Then
            Dim messaggio As New TalteLor(False)
            messaggio.Messaggio("Nessun'id nota recuperato")
            messaggio.ShowDialog()
        Else
            Dim risultato As Boolean
            ' Deletion uses the id right away, with no confirmation step before
            ' CLSNote.EliminaNota.
            risultato = note.EliminaNota(CInt(Int(idnota)))
            'recuperato l'idnota, si esegue la conversione 
            If risultato = True Then
                Dim messaggio As New TalteLor(False)
                messaggio.Messaggio("Nota eliminata con successo")
                messaggio.ShowDialog()
                Dim lista As New List(Of Nota)
                ' Same rebuild as after a rename; when the last note has been deleted the list is
                ' abandoned.
                listanote.pulisci()
                lista.AddRange(note.RecuperaElencoNote())
                If lista.Count > 0 Then
                    For Each n As Nota In lista
                        listanote.AggiungiElemento(n.Titolo, n.Id)
                    Next
                Else
                    Dim messaggio2 As New TalteLor(False)
                    messaggio2.Messaggio("Non sono presenti note da mostrare")
                    messaggio2.ShowDialog()
                    listanote.abbandona()
                End If
            Else
                Dim messaggio As New TalteLor(False)
                messaggio.Messaggio("Non è stato possibile eliminare la nota, verificare i log nella cartella SynoTor in documenti")
                messaggio.ShowDialog()
            End If
        End If

    End Sub
    Private Sub notaselezionata()
        idnota = listanote.OttieniElemento()
        If idnota = "" Then
            Dim messaggio As New TalteLor(False)
            messaggio.Messaggio("Nessun'id nota recuperato")
            messaggio.ShowDialog()
        Else
            Dim campo As New WGCampo
            'richiamo del metodo che visualizza il testo salvato della nota selezionata, con conversione dell'id in interi
            Dim nota_selezionata As String
            ' An empty return is treated as a failed read, and the user is pointed to the logs.
            nota_selezionata = note.VisualizzaTestoNota(CInt(Int(idnota)))
            If nota_selezionata = "" Then
                Dim messaggio As New TalteLor(False)
                messaggio.Messaggio("Non è stato possibile recuperare il testo della nota selezionata, verificare i log nella cartella SynoTor in documenti per maggiori dettagli")
                messaggio.ShowDialog()
            Else
                campo.init("Consulta testo nota", note.VisualizzaTestoNota(CInt(Int(idnota))), True, True, False)
                'visualizzazione nel controllo testo della vista, con indicazione La sola visualizzazione
                campo.avvia()
            End If
        End If
    End Sub

    Private Sub chiudinote()
        ' Esc leaves the notes list; the MenuNote object and its stored fields stay as they are.
        listanote.abbandona()
    End Sub
End Class
