Public Class MenuTests
    <Fact>
    Public Sub WGMenuEseguePuntoSottoCursoreEChiudeConEsc()
        Dim eseguite As New List(Of String)
        Dim menu As New WGMenu
        menu.aggiungi("Editor", Sub() eseguite.Add("Editor"))
        menu.aggiungi("Web", Sub() eseguite.Add("Web"))
        menu.avvia("Menù di prova")
        Tastiera.Sposta(menu, 1)
        Tastiera.Premi(menu, Keys.Enter)
        Assert.Equal({"Web"}, eseguite)
        Tastiera.Premi(menu, Keys.Escape)
        Assert.True(menu.IsDisposed OrElse Not menu.Visible)
    End Sub

    <Fact>
    Public Sub WGMenuListaInviaIdEdEscPremuto()
        Dim ricevuti As New List(Of String)
        Dim lista As New WGMenuLista
        lista.ImpostaTitolo("Elenco di prova")
        lista.AggiungiElemento("primo", "id1")
        lista.AggiungiElemento("secondo", "id2")
        AddHandler lista.ElementoSelezionato, Sub(id) ricevuti.Add(id)
        AddHandler lista.escpremuto, Sub() ricevuti.Add("esc")
        lista.avvia()
        Tastiera.Sposta(lista, 1)
        Tastiera.Premi(lista, Keys.Enter)
        Tastiera.Premi(lista, Keys.Escape)
        Assert.Equal({"id2", "esc"}, ricevuti)
        lista.abbandona()
    End Sub
End Class
