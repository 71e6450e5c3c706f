''' <summary>
''' Drives the garvato menus, the entry list, the list window and the file dialog as a user would,
''' through the Tastiera helpers. Premi sends a key through the same pre-processing as a real press,
''' and Sposta and Apri move the focused list's cursor. Xdotool holds real keys where the code reads
''' the live modifier state. Passi queues steps that run inside a modal loop, so a blocking Avvia or
''' ShowDialog can be driven from within, and MessaggiDurante closes and collects every message
''' window that opens meanwhile.
''' </summary>
Public Class MenuTests
    <Fact>
    Public Sub WGMenuEseguePuntoSottoCursoreEChiudeConEsc()
        Dim eseguite As New List(Of String)
        Dim menu As New WGMenu
        menu.aggiungi("Editor", Sub() eseguite.Add("Editor"))
        menu.aggiungi("Web", Sub() eseguite.Add("Web"))
        menu.avvia("Menù di prova")
        ' Index 1 is the second entry added, so Enter must run only the Web action.
        Tastiera.Sposta(menu, 1)
        Tastiera.Premi(menu, Keys.Enter)
        Assert.Equal({"Web"}, eseguite)
        Tastiera.Premi(menu, Keys.Escape)
        Assert.True(menu.IsDisposed OrElse Not menu.Visible)
    End Sub

    ''' <summary>
    ''' Shift with an arrow is refused with its message, Shift with another key is not; Down in a
    ''' menu with no entries does nothing.
    ''' </summary>
    <Fact>
    Public Sub WGMenuRifiutaSoloLaMultiselezioneEResisteSenzaVoci()
        Dim menu As New WGMenu
        menu.aggiungi("Editor", Sub() Return)
        menu.aggiungi("Web", Sub() Return)
        menu.avvia("Menù di prova")
        Assert.Empty(ConShift(menu, Keys.Tab))
        Assert.Equal({"In questo menù non è consentita la multiselezione. Premere un tasto per continuare"}, ConShift(menu, Keys.Down))
        menu.Close()
        Dim vuoto As New WGMenu
        vuoto.avvia("Menù vuoto")
        ' Attendi with a condition that never holds just pumps messages for 1.5 seconds, long
        ' enough for DopoFinestra's Down to arrive; MessaggiDurante then waits half a second more
        ' for any message.
        Assert.Empty(Tastiera.MessaggiDurante(Sub()
                                                  Tastiera.DopoFinestra(Of WGMenu)("key Down")
                                                  Attendi(Function() False, 1500)
                                              End Sub))
        vuoto.Close()
    End Sub

    ''' <summary>
    ''' Presses the key with the real Shift held and returns the messages it opened.
    ''' </summary>
    Private Function ConShift(menu As WGMenu, tasto As Keys) As List(Of String)
        Return Tastiera.MessaggiDurante(Sub()
                                            ' The real Shift is held on the X display because
                                            ' Control.ModifierKeys follows the live keyboard, not
                                            ' the key message Premi sends; the wait makes sure
                                            ' Shift is seen before the key goes through.
                                            Tastiera.Xdotool("keydown shift")
                                            Attendi(Function() Control.ModifierKeys.HasFlag(Keys.Shift))
                                            Tastiera.Premi(menu, Keys.Shift Or tasto)
                                            Tastiera.Xdotool("keyup shift")
                                            Attendi(Function() Not Control.ModifierKeys.HasFlag(Keys.Shift))
                                        End Sub)
    End Function

    ''' <summary>
    ''' The entry list answers a call from another thread with its real state, and a cleared
    ''' selection is no error.
    ''' </summary>
    <Fact>
    Public Sub MenuRispondeDaUnAltroThreadEAccettaNessunaSelezione()
        Dim voci As New garvato.Menu
        voci.aggiungi("uno", Nothing)
        voci.aggiungi("due", Nothing)
        ' Reading Handle creates the window handle on this thread, so the calls from the worker
        ' thread have a window to reach.
        Dim finestra = voci.Handle
        voci.selezionavoce(1)
        ' Starts at -2 so the assertion can only pass if the worker wrote the index.
        Dim indice = -2
        Dim fuoco = False
        Dim lavoro As New Threading.Thread(Sub()
                                               indice = voci.elementovoceselezionato()
                                               fuoco = voci.FocusVoci()
                                           End Sub)
        lavoro.Start()
        ' Attendi keeps the form thread pumping messages while it waits, unlike Join, so a call
        ' the list passes back to its own thread can complete.
        Assert.True(Attendi(Function() Not lavoro.IsAlive))
        Assert.Equal(1, indice)
        Assert.True(fuoco)
        Assert.Empty(Tastiera.MessaggiDurante(Sub() voci.selezionavoce(-1)))
        voci.Dispose()
    End Sub

    <Fact>
    Public Sub WGMenuListaInviaIdEdEscPremuto()
        Dim ricevuti As New List(Of String)
        Dim lista As New WGMenuLista
        lista.ImpostaTitolo("Elenco di prova")
        lista.AggiungiElemento("primo", "id1")
        lista.AggiungiElemento("secondo", "id2")
        ' ElementoSelezionato carries the id given with the entry, not its text.
        AddHandler lista.ElementoSelezionato, Sub(id) ricevuti.Add(id)
        AddHandler lista.escpremuto, Sub() ricevuti.Add("esc")
        lista.avvia()
        Tastiera.Sposta(lista, 1)
        Tastiera.Premi(lista, Keys.Enter)
        Tastiera.Premi(lista, Keys.Escape)
        Assert.Equal({"id2", "esc"}, ricevuti)
        ' Left while a dialog is active above it, the list still closes.
        Dim messaggio As New TalteLor(False)
        messaggio.Messaggio("sopra")
        ' Passi runs this inside the message's modal loop, so abandona is called while the message
        ' is the active window; closing the message then lets ShowDialog return.
        Tastiera.Passi(Sub()
                           lista.abbandona()
                           messaggio.Close()
                       End Sub)
        messaggio.ShowDialog()
        Assert.True(lista.IsDisposed)
    End Sub

    ''' <summary>
    ''' The file dialog lists folders and the allowed files only; Esc walks back to the folder it
    ''' came from, with the cursor on the folder that was opened, and then closes.
    ''' </summary>
    <Fact>
    Public Sub WGFileDialogFiltraETornaIndietro()
        ' A fresh folder named by a GUID keeps runs from seeing each other's files.
        Dim cartella = IO.Path.Combine(IO.Path.GetTempPath(), "dialogo-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(IO.Path.Combine(cartella, "dentro"))
        For Each nome In {"a.mp3", "b.txt", IO.Path.Combine("dentro", "c.mp3")}
            IO.File.WriteAllText(IO.Path.Combine(cartella, nome), "")
        Next
        Dim dialogo As New WGFileDialog
        dialogo.AggiungiEstensione(".mp3")
        Dim scelti As New List(Of String)
        AddHandler dialogo.selezioneterminata, Sub(elementi) scelti.AddRange(elementi)
        Dim voci As New List(Of String)
        Dim lista As WGMenuLista = Nothing
        ' The first step runs inside dialogo.Avvia; opening dentro shows a WGMenuId, and the
        ' second step runs in it.
        Tastiera.Passi(Sub()
                           lista = Application.OpenForms.OfType(Of WGMenuLista)().Last()
                           voci.AddRange(Tastiera.Voci(lista))
                           Tastiera.Apri(lista, "dentro")
                       End Sub,
                       Sub()
                           Tastiera.Apri(Application.OpenForms.OfType(Of WGMenuId)().Last(), "Vai alla cartella " & IO.Path.Combine(cartella, "dentro"))
                           voci.AddRange(Tastiera.Voci(lista))
                           Tastiera.Apri(lista, "c.mp3")
                           ' The first Esc walks back up from dentro with the cursor landing on
                           ' dentro itself, and the second closes the dialog.
                           Tastiera.Premi(lista, Keys.Escape)
                           voci.Add(CType(lista.ActiveControl, ListBox).SelectedItem.ToString())
                           Tastiera.Premi(lista, Keys.Escape)
                       End Sub)
        dialogo.Avvia(cartella)
        ' b.txt is absent from the first folder's listing, and the last entry is where the cursor
        ' stood after walking back.
        Assert.Equal({"dentro", "a.mp3", "c.mp3", "dentro"}, voci)
        Assert.Equal({IO.Path.Combine(cartella, "dentro", "c.mp3")}, scelti)
        Assert.False(lista.Visible)
        IO.Directory.Delete(cartella, True)

        ' Back at the drive list and into a drive again, multi-selection is on as the first time.
        Dim risorse As New WGFileDialog With {.MultiselezioneConsentita = True}
        Dim multipla As New List(Of Boolean)
        Dim menu = Function() Application.OpenForms.OfType(Of WGMenuId)().Last()
        Tastiera.Passi(Sub()
                           lista = Application.OpenForms.OfType(Of WGMenuLista)().Last()
                           Tastiera.Apri(lista, "/")
                       End Sub,
                       Sub()
                           Tastiera.Apri(menu(), "Vai alla cartella /")
                           ' The flag is read right after entering the drive, before Esc returns
                           ' to the drive list.
                           multipla.Add(lista.multiselezioneconsentita)
                           Tastiera.Premi(lista, Keys.Escape)
                           Tastiera.Apri(lista, "/")
                       End Sub,
                       Sub()
                           Tastiera.Apri(menu(), "Vai alla cartella /")
                           multipla.Add(lista.multiselezioneconsentita)
                           Tastiera.Premi(lista, Keys.Escape)
                           Tastiera.Premi(lista, Keys.Escape)
                       End Sub)
        risorse.Avvia()
        ' Both readings are true: going back to the drive list does not reset multiselection.
        Assert.Equal({True, True}, multipla)
    End Sub
End Class
