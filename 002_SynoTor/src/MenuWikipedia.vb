''' <summary>
''' Provides a console-style Wikipedia search: after a connection check it asks for a term, sends it
''' to WikipediaAPI, and then shows the results, a chosen page's section index and a section's text,
''' each in its own list or field. The results arrive through the RicercaTerminata event and the
''' empty case through nontrovato, so the flow continues in event handlers rather than after
''' SearchTerm returns. idpagina carries the chosen page Id from the result list to the section
''' handler, which needs both the page Id and the section Id.
''' </summary>
Public Class MenuWikipedia
    Dim camporicerca, campotesto As garvato.WGCampo
    Dim risultati, indicepagina As garvato.WGMenuLista
    ''' <summary>
    ''' WithEvents lets ricercanonfinita subscribe with a Handles clause, while RicercaTerminata is
    ''' attached by hand in finecampo.
    ''' </summary>
    WithEvents wikipediainterop As WikipediaAPI
    Private idpagina As String
    Public Sub New()
        ' instanzio il parser
        wikipediainterop = New WikipediaAPI


        Dim connessione As New connessione
        ' Without a connection only a message appears and no search field opens.
        If connessione.VerificaConnessione Then
            ' mostro le opzioni per il menu di wikipedia
            camporicerca = New garvato.WGCampo
            camporicerca.init("Termine da cercare su wikipedia", "", False, False, False)
            AddHandler camporicerca.chiusura, AddressOf finecampo
            camporicerca.aggiungiopzione("Torna indietro", AddressOf chiudi)
            camporicerca.avvia()
        Else
            Dim mexconnessione As New garvato.TalteLor()
            mexconnessione.Messaggio("La connessione ad internet non risulta disponibile, non è possibile quindi accedere al servizio di wikipedia")
            mexconnessione.ShowDialog()
        End If
    End Sub

    Private Sub chiudi()
        camporicerca.chiudi()
    End Sub

    Private Sub finecampo()
        Dim pagina As String = camporicerca.ottienitesto
        ' An empty term closes the field without searching.
        If pagina = "" Then
            camporicerca.chiudi()
            Return
        Else
            ' Procedo con la ricerca
            AddHandler wikipediainterop.RicercaTerminata, AddressOf ricercafinita
            ' The handler is attached before SearchTerm runs, so the result event already has a
            ' subscriber when it fires.
            wikipediainterop.SearchTerm(pagina)
            camporicerca.chiudi()
        End If
    End Sub

    Private Sub ricercafinita(sender As Object, e As List(Of Wikipedia))
        ' procedo con la generazione dei risultati
        risultati = New garvato.WGMenuLista
        risultati.multiselezioneconsentita = False
        risultati.ImpostaTitolo("Risultati ricerca wikipedia")
        For Each l In e
            ' Each result's Id becomes the item key, which reaches selezionato as id.
            risultati.AggiungiElemento(l.Title, l.Id)
        Next
        AddHandler risultati.ElementoSelezionato, AddressOf selezionato
        AddHandler risultati.escpremuto, AddressOf chiudirisultati
        risultati.avvia()
    End Sub

    Private Sub ricercanonfinita(sender As Object, e As EventArgs) Handles wikipediainterop.nontrovato
        Dim mex As New garvato.TalteLor()
        mex.Messaggio("Nessun risultato trovato")
        mex.ShowDialog()
    End Sub

    Private Sub selezionato(id As String)
        idpagina = id
        ' Gestisco l'apertura della pagina selezionata
        ' Come prima cosa devo mostrare tutti gli indici della pagina 
        Dim tmp As New List(Of WikipediaSection)
        ' Copying the sections into a local list lets an empty result be detected by its count.
        tmp.AddRange(wikipediainterop.GetPageSections(id))
        If tmp.Count = 0 Then
            ' non ci sono indici, viene segnalato con un messaggio
            Dim mex As New garvato.TalteLor()
            mex.Messaggio("Nessun'indice per la pagina trovato")
            mex.ShowDialog()
        Else
            ' Mostro un menu con tutti gli indici
            indicepagina = New garvato.WGMenuLista
            indicepagina.ImpostaTitolo("Menù indice della pagina")
            indicepagina.multiselezioneconsentita = False
            AddHandler indicepagina.ElementoSelezionato, AddressOf elementoselezionatopagina
            AddHandler indicepagina.escpremuto, AddressOf chiudiindicepagina
            For Each z In tmp
                indicepagina.AggiungiElemento(z.Title, z.Id)
            Next
            indicepagina.avvia()
        End If
    End Sub

    Private Sub elementoselezionatopagina(id As String)
        ' Combines the page Id saved in selezionato with the section Id selected in this list.
        Dim testo As String = wikipediainterop.GetSectionText(idpagina, id)
        If testo = "" Then
            Dim mexparte As New garvato.TalteLor()
            mexparte.Messaggio("Non è stato recuperato alcun testo per la parte selezionata")
            mexparte.ShowDialog()
        Else
            campotesto = New garvato.WGCampo
            AddHandler campotesto.chiusura, AddressOf chiudicampotesto
            campotesto.init("Consultazione testo wikipedia", testo, True, True, False)
            campotesto.aggiungiopzione("Apri nell'editor di testo", AddressOf aprieditor)
            campotesto.avvia()
        End If
    End Sub
    Private Sub chiudicampotesto()
        campotesto.chiudi()
    End Sub
    Private Sub chiudirisultati()
        risultati.abbandona()
    End Sub
    Private Sub chiudiindicepagina()
        indicepagina.abbandona()
    End Sub
    Private Sub aprieditor()
        ' Sends the field's current text, not the text first loaded, to the editor, and closes the
        ' field only when there was text to open.
        Dim testo As String = campotesto.ottienitesto
        If testo = "" Then
            Dim mex As New garvato.TalteLor()
            mex.Messaggio("Non è stato possibile recuperare il testo dal campo")
            mex.ShowDialog()
        Else
            Dim editor As New editor
            editor.avvia("", testo)
            campotesto.chiudi()
        End If


    End Sub
End Class
