''' <summary>
''' Gates a password-protected store of named records and drives the text menus that add, list,
''' view, rename, edit and delete them. The constructor asks CLSDati whether a password exists and
''' opens a login prompt or a set-password prompt. Both success paths open the same main menu and
''' keep the accepted password in the password field, which every later CLSDati call receives. Each
''' form reuses the shared campi field: a builder adds fields under string keys and attaches a Fine
''' handler, and that handler reads the same keys back, builds a Dato of Valore entries and disposes
''' campi.
''' </summary>
Public Class MenuRiservato
    Dim singolodato As Dato
    ''' <summary>
    ''' Filled by modificavalori with one entry per value, in form order, and read by
    ''' modificavaloricampi to restore each value's label; set to Nothing after saving.
    ''' </summary>
    Dim nomi As List(Of modificadato)
    ''' <summary>
    ''' password holds the area password once login or setup succeeds; nome carries the record name
    ''' across the value-editing form, whose fields cover only the values.
    ''' </summary>
    Dim nome, password As String
    ''' <summary>
    ''' indice carries the record Id from modificanome to inserimentonomenuovo and is also
    ''' overwritten as the field counter in modificavalori; iddatovalori keeps the Id for value
    ''' editing.
    ''' </summary>
    Dim indice, iddatovalori As Integer
    Dim menulista As garvato.WGMenuLista
    ''' <summary>
    ''' Created once in the constructor; every load, add, edit, delete and listing call goes through
    ''' it together with the stored password.
    ''' </summary>
    Dim datiriservati As CLSDati
    Dim menu As garvato.WGMenu
    ''' <summary>
    ''' Shared form object: each builder replaces it before adding fields, and the handler attached
    ''' to that form reads its keys and then disposes it.
    ''' </summary>
    Dim campi As garvato.Campi
    Dim campo As garvato.WGCampo
    Dim menulistavisualizza As garvato.WGMenuLista
    Public Sub New()
        datiriservati = New CLSDati()
        ' This local Boolean shadows the password field, which stays empty until one of the
        ' prompts succeeds.
        Dim password As Boolean = datiriservati.PasswordImpostata
        If password Then
            campi = New garvato.Campi()
            ' The key c.passworddati must match the one campifinepassword reads back, just as
            ' c.passwordcampi must match impostapasswordcampi.
            campi.AggiungiPassword("Scrivi la password per entrare nell'area riservata", "c.passworddati", True, False)
            AddHandler campi.Fine, AddressOf campifinepassword
            campi.avvia()
        Else
            campi = New garvato.Campi
            campi.AggiungiPassword("Scrivi la nuova password per l'area riservata", "c.passwordcampi", True, False)
            AddHandler campi.Fine, AddressOf impostapasswordcampi
            campi.avvia()
        End If
    End Sub

    Private Sub campifinepassword()
        Dim pwd As String = campi.RecuperaValore("c.passworddati")
        ' An empty entry only shows a message; no menu opens and the password field stays empty.
        If pwd = "" Then
            Dim mex As New garvato.TalteLor
            mex.Messaggio("Password non inserita")
            mex.ShowDialog()
        Else
            ' The password is kept in the field and used to load the data only after CLSDati
            ' accepts it.
            Dim verifica As Boolean = datiriservati.VerificaPasswordCorretta(pwd)
            If verifica Then
                password = pwd
                datiriservati.CaricaDati(password)
                menu = New garvato.WGMenu
                menu.aggiungi("Inserisci nuovo dato", AddressOf nuovodato)
                menu.aggiungi("Consulta dati", AddressOf consultadati)
                menu.avvia("menu dati riservati")
            Else
                Dim mex As New garvato.TalteLor
                mex.Messaggio("La password non risulta corretta")
                mex.ShowDialog()

            End If
        End If
        ' Disposal runs on every branch, whether the login succeeded or not.
        campi.Dispose()
    End Sub
    ''' <summary>
    ''' Each entry opens a builder whose Fine handler saves one kind of record.
    ''' </summary>
    Private Sub nuovodato()
        Dim menu As New garvato.WGMenu
        menu.aggiungi("Inserimento dati carta di pagamento", AddressOf cartapagamento)
        menu.aggiungi("Inserimento dati accesso sito web", AddressOf datisito)
        menu.aggiungi("Inserisci dati carta di identità", AddressOf cartaidentita)
        menu.avvia("Menù cosa inserire")
    End Sub
    Private Sub cartapagamento()
        campi = New garvato.Campi
        ' All three builders store the record name under c.nomedato; every other key must match
        ' the string read in the paired insert handler.
        campi.Aggiungi("Inserisci il nome che vuoi dare al nuovo dato", "c.nomedato", True, False)
        campi.AggiungiNumerico("Inserisci numero carta", "c.numerocarta", True, False)
        campi.AggiungiData("Inserisci data di scadenza", "c.datascadenza", True, False)
        campi.AggiungiNumerico("Inserisci CVC", "c.cvc", True, False)
        AddHandler campi.Fine, AddressOf inserimentocarta
        campi.avvia()

    End Sub
    Private Sub datisito()
        campi = New garvato.Campi
        campi.Aggiungi("Inserisci il nome che vuoi dare al nuovo dato", "c.nomedato", True, False)
        campi.Aggiungi("Inserisci l'url del sito internet", "c.url", True, False)
        campi.Aggiungi("Inserisci il nome utente di accesso", "c.username", True, False)
        campi.Aggiungi("Inserisci la parola chiave di accesso", "c.password", True, False)
        AddHandler campi.Fine, AddressOf inserimentodatisito
        campi.avvia()

    End Sub
    Private Sub cartaidentita()
        campi = New garvato.Campi
        campi.Aggiungi("Inserisci il nome che vuoi dare al nuovo dato", "c.nomedato", True, False)
        campi.Aggiungi("Inserisci il numero di serie della carta di identità", "c.numerocartaidentita", True, False)
        campi.AggiungiData("Inserisci la data di scadenza", "c.datascadenza", True, False)
        campi.AggiungiNumerico("Inserisci pin carta", "c.pin", True, False)
        campi.AggiungiNumerico("Inserisci Puc Carta", "c.puc", True, False)
        AddHandler campi.Fine, AddressOf inseriscicartaidentita
        campi.avvia()
    End Sub

    Private Sub inseriscicartaidentita()
        ' Builds the record's values in the same order as the form fields; each label is what
        ' later screens show next to its value.
        Dim dato As New Dato()
        Dim valore As New Valore()
        dato.Nome = campi.RecuperaValore("c.nomedato")
        valore.Nome = "Numero carta"
        valore.t = campi.RecuperaValore("c.numerocartaidentita")
        dato.Valori.Add(valore)
        valore = Nothing
        valore = New Valore
        valore.Nome = "Data scadenza"
        valore.t = campi.RecuperaValore("c.datascadenza")
        dato.Valori.Add(valore)
        valore = Nothing
        valore = New Valore
        valore.Nome = "Pin carta"
        valore.t = campi.RecuperaValore("c.pin")
        dato.Valori.Add(valore)
        valore = Nothing
        valore = New Valore()
        valore.Nome = "Puc Carta"
        valore.t = campi.RecuperaValore("c.puc")
        dato.Valori.Add(valore)
        ' The result only selects the message; the form is disposed either way.
        Dim fine As Boolean = datiriservati.AggiungiDato(dato, password)
        If fine Then
            Dim mex As New garvato.TalteLor
            mex.Messaggio("Dato inserito con successo")
            mex.ShowDialog()
        Else
            Dim mex As New garvato.TalteLor
            mex.Messaggio("Si è verificato un'errore durante l'inserimento del dato")
            mex.ShowDialog()
        End If
        campi.Dispose()
    End Sub
    Private Sub inserimentodatisito()
        Dim dato As New Dato()
        Dim valore As New Valore()
        dato.Nome = campi.RecuperaValore("c.nomedato")
        valore.Nome = "Url del sito"
        valore.t = campi.RecuperaValore("c.url")
        dato.Valori.Add(valore)
        valore = Nothing
        valore = New Valore
        valore.Nome = "Nome utente"
        valore.t = campi.RecuperaValore("c.username")
        dato.Valori.Add(valore)
        valore = Nothing
        valore = New Valore
        valore.Nome = "Parola chiave"
        valore.t = campi.RecuperaValore("c.password")
        dato.Valori.Add(valore)
        Dim fine As Boolean = datiriservati.AggiungiDato(dato, password)
        If fine Then
            Dim mex As New garvato.TalteLor()
            mex.Messaggio("Il dato è stato inserito con successo")
            mex.ShowDialog()
        Else
            Dim mex As New garvato.TalteLor()
            mex.Messaggio("Si è verificato un'errore durante l'inserimento del dato")
            mex.ShowDialog()
        End If
        campi.Dispose()
    End Sub
    Private Sub inserimentocarta()
        Dim dato As New Dato
        dato.Nome = campi.RecuperaValore("c.nomedato")
        Dim valore As New Valore()
        valore.Nome = "Numero carta"
        valore.t = campi.RecuperaValore("c.numerocarta")
        dato.Valori.Add(valore)
        valore = Nothing
        valore = New Valore()
        valore.Nome = "Data di scadenza"
        valore.t = campi.RecuperaValore("c.datascadenza")
        dato.Valori.Add(valore)
        valore = Nothing
        valore = New Valore()
        valore.Nome = "Numero cvc"
        valore.t = campi.RecuperaValore("c.cvc")
        dato.Valori.Add(valore)
        Dim fine As Boolean = datiriservati.AggiungiDato(dato, password)
        If fine Then
            Dim mex As New garvato.TalteLor
            mex.Messaggio("Dato inserito Con successo")
            mex.ShowDialog()
        Else
            Dim mex As New garvato.TalteLor()
            mex.Messaggio("Si è verificato un'errore durante l'inserimento del dato")
            mex.ShowDialog()
        End If
        campi.Dispose()
    End Sub
    Private Sub consultadati()
        menulista = New garvato.WGMenuLista
        menulista.ImpostaTitolo("Menu consultazione dati personali")
        menulista.multiselezioneconsentita = False
        ' Each record's Id becomes the item key, which elimina, modificanome, modificavalori and
        ' visualizzadato read back through OttieniElemento and Int.
        Dim tmp As New List(Of elencodato)
        tmp.AddRange(datiriservati.ElencoDati(password))
        ' With no records no list is built, so the options and handlers are attached only when
        ' there is something to select.
        If tmp.Count > 0 Then
            For Each e In tmp
                menulista.AggiungiElemento(e.Nome, e.Id.ToString)
            Next
            menulista.aggiungiopzione("Modifica valori dato", AddressOf modificavalori)
            menulista.aggiungiopzione("Modifica nome dato", AddressOf modificanome)
            menulista.aggiungiopzione("Elimina dato", AddressOf elimina)
            AddHandler menulista.escpremuto, AddressOf chiudilista
            AddHandler menulista.ElementoSelezionato, AddressOf visualizzadato
            menulista.avvia()
        Else
            Dim mex As New garvato.TalteLor()
            mex.Messaggio("Non son presenti dati riservati da mostrare")
            mex.ShowDialog()
        End If

    End Sub
    ''' <summary>
    ''' After a successful delete the current list is abandoned and consultadati rebuilds it, so the
    ''' removed Id disappears; on failure the list stays open unchanged.
    ''' </summary>
    Private Sub elimina()
        Dim indice As Integer = Int(menulista.OttieniElemento)
        Dim fine As Boolean = datiriservati.EliminaDato(indice, password)
        If fine Then
            Dim mex As New garvato.TalteLor
            mex.Messaggio("Eliminazione avvenuta con successo")
            mex.ShowDialog()
            menulista.abbandona()
            consultadati()
        Else
            Dim mex As New garvato.TalteLor()
            mex.Messaggio("c'è stato un'errore durante l'eliminazione del dato")
            mex.ShowDialog()
        End If
    End Sub
    ''' <summary>
    ''' Loads the record first so the field starts with its current name and inserimentonomenuovo
    ''' can save the whole record with only the name changed.
    ''' </summary>
    Private Sub modificanome()
        Dim indice As Integer = Int(menulista.OttieniElemento)
        Me.indice = indice
        campi = New garvato.Campi()
        singolodato = New Dato()
        singolodato = datiriservati.VisualizzaDato(indice, password)
        campi.Aggiungi("Scrivi il nuovo nome che vuoi dare al dato", "c.nomenuovo", True, False, singolodato.Nome)
        AddHandler campi.Fine, AddressOf inserimentonomenuovo
        campi.avvia()
    End Sub
    Private Sub inserimentonomenuovo()
        singolodato.Nome = campi.RecuperaValore("c.nomenuovo")
        ' Saves under the Id kept in indice and writes back the full record, so its values stay
        ' unchanged.
        Dim fine As Boolean = datiriservati.ModificaDato(indice, singolodato, password)
        If fine Then
            Dim mex As New garvato.TalteLor()
            mex.Messaggio("Modifica del nome avvenuta con successo")
            mex.ShowDialog()
        Else
            Dim mex As New garvato.TalteLor
            mex.Messaggio("C'è stato un'errore durante la modifica del nome del dato")
            mex.ShowDialog()
        End If
        campi.Dispose()
        singolodato = Nothing
        ' The list is rebuilt only on success, so that it shows the new name.
        If fine Then
            menulista.abbandona()
            consultadati()
        End If
    End Sub
    ''' <summary>
    ''' Opens an edit form with one field per value under the keys 1, 2, 3 and so on, choosing each
    ''' field's kind from the value's current text.
    ''' </summary>
    Private Sub modificavalori()
        Dim indicedato As Integer = Int(menulista.OttieniElemento)
        ' The data Id goes in iddatovalori because indice is reused below as the field counter.
        iddatovalori = indicedato
        Dim dato As New Dato
        dato = datiriservati.VisualizzaDato(indicedato, password)
        campi = New garvato.Campi
        nome = dato.Nome
        '----------------------------ORA BASTA CAMBIARE I CAMPI PER CAMBIARE I VALORI DEL DATO
        indice = 1
        nomi = New List(Of modificadato)
        For Each e In dato.Valori
            ' The digit test runs first, so a value like 1234 gets a numeric field even if it
            ' could parse as a date; only text with a non-digit reaches the date test, and the
            ' rest get plain fields.
            If StringaNumerica(e.t) Then
                campi.AggiungiNumerico(e.Nome, indice.ToString, True, False, e.t)
            Else
                If DataValida(e.t) Then
                    campi.AggiungiData(e.Nome, indice.ToString, True, False, e.t)
                Else
                    campi.Aggiungi(e.Nome, indice.ToString, True, False, e.t)
                End If
            End If
            ' Labels are recorded in the same order as the keys, so list entry 0 belongs to key 1.
            Dim m As New modificadato
            m.nome = e.Nome
            m.campo = indice
            nomi.Add(m)
            m = Nothing
            indice = indice + 1
        Next
        AddHandler campi.Fine, AddressOf modificavaloricampi
        campi.avvia()
    End Sub
    ''' <summary>
    ''' Rebuilds the record from scratch: the name from the nome field, then for each i from 0 the
    ''' label nomi(i) with the text under key i+1. With three values it reads keys 1, 2 and 3, so
    ''' the values keep their order and labels and only their text changes.
    ''' </summary>
    Private Sub modificavaloricampi()
        Dim dato As New Dato
        dato.Nome = nome
        Dim i As Integer = 0
        While i < nomi.Count
            Dim v As New Valore()
            v.Nome = nomi(i).nome
            v.t = campi.RecuperaValore((i + 1).ToString)
            dato.Valori.Add(v)
            i = i + 1
            v = Nothing
        End While
        Dim risultato As Boolean = datiriservati.ModificaDato(iddatovalori, dato, password)
        If risultato Then
            Dim mex As New garvato.TalteLor
            mex.Messaggio("Modifica avvenuta con successo")
            mex.ShowDialog()
        Else
            Dim mex As New garvato.TalteLor
            mex.Messaggio("C'è stato un'errore durante la modifica del dato")
            mex.ShowDialog()
        End If
        campi.Dispose()
        nomi = Nothing
    End Sub

    ''' <summary>
    ''' Returns True only if every character is a digit; 12a fails at the a, and an empty string has
    ''' no characters, so it returns True.
    ''' </summary>
    Private Function StringaNumerica(input As String) As Boolean
        For Each c In input
            If Not Char.IsDigit(c) Then Return False
        Next
        Return True
    End Function
    ''' <summary>
    ''' Date.TryParse follows the current culture's format rules; the parsed value is discarded and
    ''' only success matters.
    ''' </summary>
    Private Function DataValida(input As String) As Boolean
        Dim valore As Date
        Return (Date.TryParse(input, valore))
    End Function
    ''' <summary>
    ''' Stores the entered text in the password field before checking it, then passes it to
    ''' ImpostaPassword; on success the same main menu as after login opens.
    ''' </summary>
    Private Sub impostapasswordcampi()
        password = campi.RecuperaValore("c.passwordcampi")
        If password = "" Then
            ' The form is disposed on both branches before any message or menu appears.
            campi.Dispose()
            Dim mex As New garvato.TalteLor
            mex.Messaggio("Password non inserita")
            mex.ShowDialog()
        Else
            campi.Dispose()
            Dim impostato As Boolean = datiriservati.ImpostaPassword(password)
            If impostato Then
                menu = New garvato.WGMenu
                menu.aggiungi("Inserisci nuovo dato", AddressOf nuovodato)
                menu.aggiungi("Consulta dati", AddressOf consultadati)
                menu.avvia("menu dati riservati")
            Else
                Dim mex As New garvato.TalteLor
                mex.Messaggio("Si è verificato un'errore durante l'impostazione della password per l'area riservata")
                mex.ShowDialog()
            End If
        End If

    End Sub
    Private Sub chiudilista()
        menulista.abbandona()
    End Sub

    ''' <summary>
    ''' Shows a read-only list with each value's label and text joined by a space; Escape closes it
    ''' through chiudivisualizzazione.
    ''' </summary>
    Private Sub visualizzadato()
        Dim dato As New Dato
        dato = datiriservati.VisualizzaDato(Int(menulista.OttieniElemento), password)
        menulistavisualizza = New garvato.WGMenuLista
        menulistavisualizza.ImpostaTitolo("Menù consultazione " + dato.Nome)
        menulistavisualizza.multiselezioneconsentita = False
        Dim tmp As New List(Of Valore)
        tmp.AddRange(dato.Valori)
        For Each e In tmp
            menulistavisualizza.AggiungiElemento(e.Nome + " " + e.t)
        Next
        AddHandler menulistavisualizza.escpremuto, AddressOf chiudivisualizzazione
        menulistavisualizza.avvia()
    End Sub
    Private Sub chiudivisualizzazione()
        menulistavisualizza.abbandona()
    End Sub
    'classe di supporto
    Private Class modificadato
        ''' <summary>
        ''' Pairs a value label with the number of its form key.
        ''' </summary>
        Public nome As String
        Public campo As Integer
    End Class
End Class
