''' <summary>
''' The keyboard hook: real key presses on the X display reach WGCampo and Campi.
''' </summary>
Public Class TastieraTests
    ''' <summary>
    ''' Left Alt opens the field's options; Ricerca asks the word and selects it in the text; a
    ''' multi-line field pastes text of several lines.
    ''' </summary>
    <Fact>
    Public Sub AltSinistroApreLeOpzioniRicercaSelezionaLaParolaEIncollaPiuRighe()
        Dim campo As New WGCampo
        campo.aggiungiopzione("Salva", Sub() Return)
        campo.init("Editor", "uno due tre", True)
        campo.avvia()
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
                           Dim parola = Application.OpenForms.OfType(Of Campi)().Last()
                           parola.Controls.OfType(Of TextBox)().Single().Text = "tre"
                           Tastiera.Premi(parola, Keys.Enter)
                       End Sub)
        Tastiera.Premi(campo, Keys.Enter)
        Dim testo = campo.Controls.OfType(Of RichTextBox)().Single()
        Assert.True(Attendi(Function() testo.SelectedText = "tre"))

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
        campo.chiudi()
    End Sub

    <Fact>
    Public Sub TabLeggeIlTitoloDelCampoCorrente()
        Dim campi As New Campi
        campi.Aggiungi("Nome", "c.nome")
        campi.Aggiungi("Cognome", "c.cognome")
        Dim uscita As New IO.StringWriter
        Dim console = System.Console.Out
        System.Console.SetOut(uscita)
        Dim avvio As New Timer With {.Interval = 200}
        AddHandler avvio.Tick, Sub()
                                   avvio.Stop()
                                   Tastiera.Xdotool("key Tab")
                                   Attendi(Function() uscita.ToString().Contains("Nome"))
                                   Tastiera.Premi(campi, Keys.Escape)
                               End Sub
        avvio.Start()
        Try
            campi.avvia()
        Finally
            System.Console.SetOut(console)
        End Try
        Assert.Contains("Nome", uscita.ToString().Split({Environment.NewLine}, StringSplitOptions.None))
    End Sub
End Class
