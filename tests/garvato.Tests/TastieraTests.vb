''' <summary>
''' The keyboard hook: real key presses on the X display reach WGCampo and Campi.
''' </summary>
Public Class TastieraTests
    ''' <summary>
    ''' Left Alt opens the field's options; Ricerca asks the word and selects it in the text, the
    ''' next one each time; a multi-line field pastes text of several lines.
    ''' </summary>
    <Fact>
    Public Sub AltSinistroApreLeOpzioniRicercaSelezionaLaParolaEIncollaPiuRighe()
        Dim campo As New WGCampo
        campo.aggiungiopzione("Salva", Sub() Return)
        campo.init("Editor", "tre due tre", True)
        campo.avvia()
        Dim testo = campo.Controls.OfType(Of RichTextBox)().Single()
        For Each inizio In {0, 8}
            Dim parola As Campi = Nothing
            Tastiera.Xdotool("key alt")
            Dim opzioni As ListBox = Nothing
            Assert.True(Attendi(Function()
                                    opzioni = campo.Controls.OfType(Of ListBox)().FirstOrDefault(Function(l) l.Visible)
                                    Return opzioni IsNot Nothing
                                End Function))
            Assert.Equal({"Salva", "Taglia", "Copia", "Incolla", "Seleziona riga corrente", "Seleziona tutto", "Ricerca", "Chiudi campo"},
                         opzioni.Items.Cast(Of String)())
            opzioni.SelectedIndex = opzioni.Items.IndexOf("Ricerca")
            Tastiera.Passi(Sub()
                               parola = Application.OpenForms.OfType(Of Campi)().Last()
                               parola.Controls.OfType(Of TextBox)().Single().Text = "tre"
                               Tastiera.Premi(parola, Keys.Enter)
                           End Sub)
            Tastiera.Premi(campo, Keys.Enter)
            Assert.True(Attendi(Function() testo.SelectedText = "tre" AndAlso testo.SelectionStart = inizio))
            Assert.True(Attendi(Function() parola.IsDisposed))
        Next

        ' Ctrl+V pastes text of several lines once; a refusal message would be closed here.
        Clipboard.SetText("a" & vbLf & "b")
        testo.Text = ""
        Dim chiusi = False
        Tastiera.Passi(Sub()
                           Application.OpenForms.OfType(Of TalteLor)().ToList().ForEach(Sub(messaggio) messaggio.Close())
                           chiusi = True
                       End Sub)
        Tastiera.Premi(campo, Keys.Control Or Keys.V)
        Assert.True(Attendi(Function() chiusi))
        Assert.Equal("a" & vbLf & "b", testo.Text)

        ' Left Alt pressed in another window, here the search's, leaves the field's options closed.
        Tastiera.Xdotool("key alt")
        Assert.True(Attendi(Function() campo.Controls.OfType(Of ListBox)().Any(Function(l) l.Visible)))
        Dim voci = campo.Controls.OfType(Of ListBox)().Single(Function(l) l.Visible)
        voci.SelectedIndex = voci.Items.IndexOf("Ricerca")
        Dim ricerca As Campi = Nothing
        Tastiera.Passi(Sub()
                           ricerca = Application.OpenForms.OfType(Of Campi)().Last()
                           Tastiera.MessaggiDurante(Sub() Tastiera.Xdotool("key alt"))
                           Tastiera.Premi(ricerca, Keys.Escape)
                       End Sub)
        Tastiera.Premi(campo, Keys.Enter)
        Assert.True(Attendi(Function() ricerca IsNot Nothing AndAlso ricerca.IsDisposed AndAlso campo.Visible))
        Attendi(Function() False, 500)
        Assert.Empty(campo.Controls.OfType(Of ListBox)().Where(Function(l) l.Visible))
        campo.chiudi()
    End Sub

    ''' <summary>
    ''' Tab speaks the caption of the current field; Alt is held back with its message.
    ''' </summary>
    <Fact>
    Public Sub TabLeggeIlTitoloDelCampoCorrenteEAltNonHaOpzioni()
        Dim campi As New Campi
        campi.Aggiungi("Nome", "c.nome")
        campi.Aggiungi("Cognome", "c.cognome")
        Dim uscita As New IO.StringWriter
        Dim console = System.Console.Out
        System.Console.SetOut(uscita)
        Dim messaggi As List(Of String) = Nothing
        Dim avvio As New Timer With {.Interval = 200}
        AddHandler avvio.Tick, Sub()
                                   avvio.Stop()
                                   Tastiera.Xdotool("key Tab")
                                   Attendi(Function() uscita.ToString().Contains("Nome"))
                                   messaggi = Tastiera.MessaggiDurante(Sub() Tastiera.Xdotool("key alt"))
                                   Tastiera.Premi(campi, Keys.Escape)
                               End Sub
        avvio.Start()
        Try
            campi.avvia()
        Finally
            System.Console.SetOut(console)
        End Try
        Assert.Contains("Nome", uscita.ToString().Split({Environment.NewLine}, StringSplitOptions.None))
        Assert.Equal({"Non sono presenti opzioni in questo contesto. Premere un tasto per continuare"}, messaggi)
    End Sub

    ''' <summary>
    ''' Enter on the last field ends the form only once every required field is filled and a date
    ''' is valid; shown again, at its first field, the form ends the same way, and once it is gone,
    ''' or disposed by its own Fine handler, Alt is no longer held back.
    ''' </summary>
    <Fact>
    Public Sub InvioSullUltimoCampoControllaICampiEChiude()
        Dim campi As New Campi
        campi.Aggiungi("Nome", "c.nome", True)
        campi.AggiungiData("Data", "c.data")
        Dim fini = 0
        AddHandler campi.Fine, Sub() fini += 1
        Dim rifiuti As New List(Of List(Of String))
        Tastiera.Passi(Sub()
                           Dim caselle = campi.Controls.OfType(Of TextBox)().ToList()
                           Tastiera.Premi(campi, Keys.Up)
                           rifiuti.Add(Tastiera.MessaggiDurante(Sub() Tastiera.Premi(campi, Keys.Enter)))
                           caselle(0).Text = "Anna"
                           caselle(1).Text = "31/02/2026"
                           rifiuti.Add(Tastiera.MessaggiDurante(Sub() Tastiera.Premi(campi, Keys.Enter)))
                           caselle(1).Text = "28/02/2026"
                           Tastiera.Premi(campi, Keys.Enter)
                       End Sub)
        campi.avvia()
        Assert.Equal(1, fini)
        Assert.Equal({"non è stato inserito alcun valore, si prega di riempire il campo. Premere un tasto per continuare"}, rifiuti(0))
        Assert.Equal({"La data inserita non è valida. Si prega di inserire una data nel formato gg/MM/aaaa.. Premere un tasto per continuare"}, rifiuti(1))
        campi.avvia()
        Tastiera.Premi(campi, Keys.Up)
        Tastiera.Premi(campi, Keys.Enter)
        Assert.Equal(2, fini)
        Assert.Equal("28/02/2026", campi.RecuperaValore("c.data"))
        campi.Dispose()
        Assert.Empty(Tastiera.MessaggiDurante(Sub() Tastiera.Xdotool("key alt")))

        ' A Fine handler that disposes the form and then shows a message: Alt on the message is not
        ' held back by the form's hook.
        Dim nome As New Campi
        nome.Aggiungi("Nome del file", "v.nome")
        AddHandler nome.Fine, Sub()
                                  nome.Dispose()
                                  Dim salvato As New TalteLor(False)
                                  salvato.Messaggio("Salvato")
                                  salvato.ShowDialog()
                              End Sub
        Dim messaggi As List(Of String) = Nothing
        Tastiera.Passi(Sub() Tastiera.Premi(nome, Keys.Enter),
                       Sub() messaggi = Tastiera.MessaggiDurante(Sub() Tastiera.Xdotool("key alt")))
        nome.avvia()
        Assert.Equal({"Salvato. Premere un tasto per continuare"}, messaggi)
    End Sub
End Class
