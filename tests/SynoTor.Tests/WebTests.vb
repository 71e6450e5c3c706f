''' <summary>
''' Wikipedia and the newspapers against the web stand-in on 127.0.0.1.
''' </summary>
Public Class WebTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own port between 20000 and
    ''' 59999 and its own listener.
    ''' </summary>
    Private ReadOnly porta As Integer = New Random().Next(20000, 60000)
    Private ReadOnly server As Net.HttpListener = web.Server.Avvia(porta)

    <Fact>
    Public Sub WikipediaCercaSezioniETesto()
        ' Aims the Wikipedia client at the local listener before WikipediaAPI is created and used.
        Environment.SetEnvironmentVariable("SYNOTOR_WIKIPEDIA", $"http://127.0.0.1:{porta}/w/api.php")
        Dim api As New WikipediaAPI
        Dim trovate As New List(Of String)
        Dim nonTrovate = 0
        ' The lists are checked right after each SearchTerm call, so the test needs
        ' RicercaTerminata and nontrovato raised before SearchTerm returns.
        AddHandler api.RicercaTerminata, Sub(s, pagine) trovate.AddRange(pagine.Select(Function(p) p.Title))
        AddHandler api.nontrovato, Sub() nonTrovate += 1
        api.SearchTerm("Roma")
        Assert.Equal({"Colosseo", "Fontana di Trevi"}, trovate)
        api.SearchTerm("Atlantide")
        Assert.Equal(1, nonTrovate)
        Assert.Equal({"Storia", "Architettura"}, api.GetPageSections("1001").Select(Function(s) s.Title))
        Assert.Equal("L'anfiteatro è una struttura ellittica in travertino, tufo e laterizio.", api.GetSectionText("1001", "2"))
        ' Sentences and paragraphs keep their line breaks, and the whole page is read as well.
        Dim paragrafo = "Il Colosseo, chiamato anche Anfiteatro Flavio, fu costruito a Roma nel I secolo." & Environment.NewLine & Environment.NewLine & "Fu inaugurato nell'anno 80 dall'imperatore Tito."
        Assert.Equal(paragrafo, api.GetSectionText("1001", "1"))
        ' GetPageContent joins the sections: it starts with section 1's text, line breaks kept,
        ' and ends with section 2's last word.
        Dim pagina = api.GetPageContent("1001")
        Assert.StartsWith(paragrafo, pagina)
        Assert.EndsWith("laterizio.", pagina)
    End Sub

    ''' <summary>
    ''' With the connection there and the installation up to date, the start shows the main menu
    ''' once, and Esc ends it.
    ''' </summary>
    <Fact>
    Public Sub AvvioAggiornatoMostraIlMenuUnaVolta()
        Dim offerta = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "dati", "aggiornamenti", "garvato.dll")
        IO.File.Copy(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "garvato.dll"), offerta, True)
        ' A fixed past write time keeps the offered copy from looking newer than the installed
        ' library, as the up-to-date start needs.
        IO.File.SetLastWriteTime(offerta, New Date(2020, 1, 1))
        Environment.SetEnvironmentVariable("SYNOTOR_PING", "127.0.0.1")
        Environment.SetEnvironmentVariable("SYNOTOR_AGGIORNAMENTI", $"http://127.0.0.1:{porta}/aggiornamenti/")
        Dim uscita As New IO.StringWriter
        Dim console = System.Console.Out
        System.Console.SetOut(uscita)
        ' As in the reminder test, the checks the start begins are kept out of the test's context.
        WindowsFormsSynchronizationContext.AutoInstall = False
        ' The current context is saved for the Finally block and cleared, so the start's work sees
        ' none.
        Dim contesto = Threading.SynchronizationContext.Current
        Threading.SynchronizationContext.SetSynchronizationContext(Nothing)
        ' A worker thread presses Esc once a WGMenu has the focus; the test expects the
        ' constructor below to return after that Esc closes the menu.
        Tastiera.DopoFinestra(Of garvato.WGMenu)("key Escape")
        Try
            Dim avvio As New iniziale.menuiniziale
        Finally
            ' Restoring everything in Finally keeps a failing start from leaving later tests with
            ' redirected output, no context or a stray offer file.
            Threading.SynchronizationContext.SetSynchronizationContext(contesto)
            WindowsFormsSynchronizationContext.AutoInstall = True
            System.Console.SetOut(console)
            IO.File.Delete(offerta)
        End Try
        ' Counts whole lines equal to the caption, so a second showing of the menu would print it
        ' again and make the count 2.
        Assert.Equal(1, uscita.ToString().Split({Environment.NewLine}, StringSplitOptions.None).Count(Function(riga) riga = "Menù iniziale"))
    End Sub

    <Fact>
    Public Sub QuotidianoCategorieArticoliEArticolo()
        Dim quotidiano As New Quotidiani($"http://127.0.0.1:{porta}/nelquotidiano/wp-json/wp/v2/")
        Assert.Equal({"Cronaca", "Sport"}, quotidiano.OttieniCategorie().Select(Function(c) c.Nome))
        Assert.Equal({"13", "12"}, quotidiano.OttieniUltimiArticoli(2).Select(Function(a) a.Id))
        ' Category "1" holds 13 and 11, again newest first, so article 12 is outside it.
        Assert.Equal({"13", "11"}, quotidiano.OttieniArticoliPerCategoria("1").Select(Function(a) a.Id))
        Dim articolo = quotidiano.OttieniArticoloPerId("11")
        ' ChrW(8220) and ChrW(8221) are the typographic opening and closing double quotes, kept as
        ' characters in the title.
        Assert.Equal("Nuovo servizio di autobus " & ChrW(8220) & "notturno" & ChrW(8221), articolo.Titolo)
        Assert.Equal("Da lunedì parte il servizio di autobus notturno." & Environment.NewLine & "Le corse saranno ogni 30 minuti.", articolo.Testo)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Close()
    End Sub
End Class
