Public Class QuotidianiTests
    <Fact>
    Public Sub UltimiArticoliDiventanoArticoliInTestoSemplice()
        Dim richieste As New List(Of String)
        Using server As New ServerLocale(
            Function(percorso)
                richieste.Add(percorso)
                Return "[{""id"":7,""title"":{""rendered"":""Sindaco &amp; giunta""},""content"":{""rendered"":""<p>Prima <b>riga</b>.</p><p>Seconda riga &egrave; qui.</p>""}}]"
            End Function)
            Dim articoli = New Quotidiani(server.Indirizzo & "wp-json/wp/v2/").OttieniUltimiArticoli(5)
            Assert.Equal({"/wp-json/wp/v2/posts?per_page=5"}, richieste)
            Dim articolo = Assert.Single(articoli)
            Assert.Equal("7", articolo.Id)
            Assert.Equal("Sindaco & giunta", articolo.Titolo)
            Assert.Equal("Prima riga." & Environment.NewLine & "Seconda riga è qui.", articolo.Testo)
        End Using
    End Sub
End Class
