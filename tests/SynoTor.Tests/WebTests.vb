''' <summary>
''' Wikipedia and the newspapers against the web stand-in on 127.0.0.1.
''' </summary>
Public Class WebTests
    Implements IDisposable

    Private ReadOnly porta As Integer = New Random().Next(20000, 60000)
    Private ReadOnly server As Net.HttpListener = web.Server.Avvia(porta)

    <Fact>
    Public Sub WikipediaCercaSezioniETesto()
        Environment.SetEnvironmentVariable("SYNOTOR_WIKIPEDIA", $"http://127.0.0.1:{porta}/w/api.php")
        Dim api As New WikipediaAPI
        Dim trovate As New List(Of String)
        Dim nonTrovate = 0
        AddHandler api.RicercaTerminata, Sub(s, pagine) trovate.AddRange(pagine.Select(Function(p) p.Title))
        AddHandler api.nontrovato, Sub() nonTrovate += 1
        api.SearchTerm("Roma")
        Assert.Equal({"Colosseo", "Fontana di Trevi"}, trovate)
        api.SearchTerm("Atlantide")
        Assert.Equal(1, nonTrovate)
        Assert.Equal({"Storia", "Architettura"}, api.GetPageSections("1001").Select(Function(s) s.Title))
        Assert.Equal("L'anfiteatro è una struttura ellittica in travertino, tufo e laterizio.", api.GetSectionText("1001", "2"))
    End Sub

    <Fact>
    Public Sub QuotidianoCategorieArticoliEArticolo()
        Dim quotidiano As New Quotidiani($"http://127.0.0.1:{porta}/nelquotidiano/wp-json/wp/v2/")
        Assert.Equal({"Cronaca", "Sport"}, quotidiano.OttieniCategorie().Select(Function(c) c.Nome))
        Assert.Equal({"13", "12"}, quotidiano.OttieniUltimiArticoli(2).Select(Function(a) a.Id))
        Assert.Equal({"13", "11"}, quotidiano.OttieniArticoliPerCategoria("1").Select(Function(a) a.Id))
        Dim articolo = quotidiano.OttieniArticoloPerId("11")
        Assert.Equal("Nuovo servizio di autobus " & ChrW(8220) & "notturno" & ChrW(8221), articolo.Titolo)
        Assert.Equal("Da lunedì parte il servizio di autobus notturno." & Environment.NewLine & "Le corse saranno ogni 30 minuti.", articolo.Testo)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Close()
    End Sub
End Class
