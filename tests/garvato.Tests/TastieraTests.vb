''' <summary>
''' The keyboard hook: real key presses on the X display reach WGCampo and Campi.
''' </summary>
Public Class TastieraTests
    <Fact>
    Public Sub AltSinistroApreLeOpzioniDelCampo()
        Dim campo As New WGCampo
        campo.aggiungiopzione("Salva", Sub() Return)
        campo.init("Editor", "testo", True)
        campo.avvia()
        Tastiera.Xdotool("key alt")
        Dim opzioni As ListBox = Nothing
        Assert.True(Attendi(Function()
                                opzioni = campo.Controls.OfType(Of ListBox)().FirstOrDefault(Function(l) l.Visible)
                                Return opzioni IsNot Nothing
                            End Function))
        Assert.Equal({"Salva", "Taglia", "Copia", "Incolla", "Seleziona riga corrente", "Seleziona tutto", "Ricerca", "Chiudi campo"},
                     opzioni.Items.Cast(Of String)())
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
