' Lets the user pick one of two news sites and browse its articles through the site's
' wp-json/wp/v2/ REST path. MenuQuotidiani builds the site menu, and each entry creates a
' MenuQuotidiano with a base URL taken from an environment variable when it is set, or from a
' default otherwise. MenuQuotidiano offers a list of the latest articles or a list of categories.
' Picking a category runs articoli with that category id, and picking an article fetches it by id
' and opens its text read-only. The list and field objects are kept in fields so that their close
' handlers can reach them.
Imports garvato
''' <summary>
''' Menu che consente di scegliere quale quotidiano consultare
''' </summary>
Public Class MenuQuotidiani
    Dim menu As WGMenu
    ''' <summary>
    ''' Avvio del menu
    ''' </summary>
    Public Sub New()
        menu = New WGMenu
        menu.aggiungi("Nelquotidiano.news", AddressOf nelquotidiano)
        menu.aggiungi("universalaccess.it", AddressOf universalaccess)
        menu.avvia("Menù quotidiani")

    End Sub
    ''' <summary>
    ''' Avvio del menu per il quotidiano Nelquotidiano.news
    ''' </summary>
    Private Sub nelquotidiano()
        ' If returns the environment value when it is not Nothing, else the default; an override
        ' must end in a slash, because MenuQuotidiano appends the API path directly.
        Dim mq As New MenuQuotidiano(If(Environment.GetEnvironmentVariable("SYNOTOR_NELQUOTIDIANO"), "https://www.nelquotidiano.news/"), "Nelquotidiano.news")
    End Sub
    ''' <summary>
    ''' Avvio del menu per il quotidiano UniversalAccess.it
    ''' </summary>
    Private Sub universalaccess()
        ' Same pattern as nelquotidiano, with its own variable, default and display title.
        Dim mq As New MenuQuotidiano(If(Environment.GetEnvironmentVariable("SYNOTOR_UNIVERSALACCESS"), "https://universalaccess.it/"), "UniversalAccess")
    End Sub
End Class
''' <summary>
''' Classe che gestisce l'accesso ad un quotidiano
''' </summary>
Public Class MenuQuotidiano
    Private WithEvents listaarticoli As WGMenuLista
    Private quotidiano As Quotidiani
    Private WithEvents campolettura As WGCampo
    Private WithEvents listacategorie As WGMenuLista
    Private WithEvents menu As WGMenu
    Private titolo As String
    ''' <summary>
    ''' Costruttore della classe MenuQuotidiano
    ''' </summary>
    ''' <param name="urlquotidiano">Url sito dove recuperare il quotidiano</param>
    ''' <param name="titoloquotidiano">Titolo associato al quotidiano</param>
    Public Sub New(urlquotidiano As String, titoloquotidiano As String)
        titolo = titoloquotidiano
        ' Plain concatenation: a base ending in "/" gives base followed by wp-json/wp/v2/, while a
        ' base without the slash would run the two parts together.
        quotidiano = New Quotidiani(urlquotidiano & "wp-json/wp/v2/")
        menu = New WGMenu
        menu.aggiungi("Elenco Articoli " & titolo, AddressOf elencoarticoli)
        menu.aggiungi("Elenco categorie " & titolo, AddressOf categorie)
        menu.avvia("Menu quotidiano " & titolo)
    End Sub
    ''' <summary>
    ''' Visualizzazione elenco articoli senza filtro
    ''' </summary>
    Private Sub elencoarticoli()
        ' Uses the empty default id, which takes the unfiltered branch of articoli.
        articoli()
    End Sub
    ''' <summary>
    ''' Visualizzazione elenco delle categorie
    ''' </summary>
    Private Sub categorie()
        listacategorie = New WGMenuLista
        listacategorie.multiselezioneconsentita = False
        listacategorie.ImpostaTitolo("Elenco categorie " & titolo)
        AddHandler listacategorie.ElementoSelezionato, AddressOf selezionacategoria
        AddHandler listacategorie.escpremuto, AddressOf chiudicategorie
        Dim lista_categorie As New List(Of Categoria)
        lista_categorie.AddRange(quotidiano.OttieniCategorie)
        ' With no categories the list is dropped by setting the field to Nothing and is never
        ' started.
        If lista_categorie.Count = 0 Then
            Dim messaggio As New TalteLor(False)
            messaggio.Messaggio("Non ci sono categorie da mostrare")
            messaggio.ShowDialog()
            listacategorie = Nothing
        Else
            For Each c As Categoria In lista_categorie
                ' The name is shown and the id is stored, so ottienielementi later returns
                ' category ids.
                listacategorie.AggiungiElemento(c.Nome, c.Id)
            Next
            listacategorie.avvia(False)
        End If

    End Sub
    ''' <summary>
    ''' Visualizzazione degli articoli relativi a una categoria
    ''' </summary>
    Private Sub selezionacategoria()
        Dim lista As New List(Of String)
        ' Each returned category id opens its own article list through articoli.
        lista.AddRange(listacategorie.ottienielementi)
        If lista IsNot Nothing Then
            For Each v As String In lista
                articoli(v)

            Next
        Else
            Dim messaggio As New TalteLor(False)
            messaggio.Messaggio("Non è stato possibile recuperare gli articoli")
            messaggio.ShowDialog()
        End If
    End Sub
    Private Sub chiudicategorie()
        listacategorie.abbandona()
    End Sub

    ''' <summary>
    ''' Visualizzazione degli articoli
    ''' </summary>
    Private Sub articoli(Optional idcategoria As String = "")
        ' A new list replaces the field on every call, so seleziona and chiudilista act on the
        ' article list opened most recently.
        listaarticoli = New WGMenuLista
        AddHandler listaarticoli.ElementoSelezionato, AddressOf seleziona
        AddHandler listaarticoli.escpremuto, AddressOf chiudilista

        Dim lista_articoli As New List(Of Articolo)
        ' An empty id means no category filter, so the latest articles are fetched.
        If idcategoria = "" Then
            ' The latest articles are requested with the argument 100.
            lista_articoli.AddRange(quotidiano.OttieniUltimiArticoli(100))
            If lista_articoli.Count = 0 Then
                Dim messaggio As New TalteLor(False)
                messaggio.Messaggio("Non sono presenti articoli da mostrare")
                messaggio.ShowDialog()
                listaarticoli = Nothing
            Else
                listaarticoli.ImpostaTitolo("Elenco articoli " & titolo)
                listaarticoli.multiselezioneconsentita = False
                For Each a As Articolo In lista_articoli
                    listaarticoli.AggiungiElemento(a.Titolo, a.Id)
                Next
                listaarticoli.avvia(False)
            End If
        Else
            ' The category id is passed on as the string taken from the category list.
            lista_articoli.AddRange(quotidiano.OttieniArticoliPerCategoria(idcategoria))
            If lista_articoli.Count = 0 Then
                Dim messaggio As New TalteLor(False)
                messaggio.Messaggio("Non sono presenti articoli per la categoria selezionata")
                messaggio.ShowDialog()
                listaarticoli = Nothing
            Else
                listaarticoli.ImpostaTitolo("Elenco articoli " & titolo)
                listaarticoli.multiselezioneconsentita = False
                For Each a As Articolo In lista_articoli
                    listaarticoli.AggiungiElemento(a.Titolo, a.Id)
                Next
                listaarticoli.avvia(False)
            End If
        End If

    End Sub
    ''' <summary>
    ''' Visualizzazione dell'articolo selezionato
    ''' </summary>
    Private Sub seleziona()
        Dim lista As New List(Of String)
        lista.AddRange(listaarticoli.ottienielementi)
        Dim articoloselezionato As New Articolo
        For Each s As String In lista
            ' Each selected id fetches its article and the variable keeps the last one; with
            ' single selection that is the chosen article.
            articoloselezionato = quotidiano.OttieniArticoloPerId(s)
        Next
        campolettura = New WGCampo
        ' An empty text shows an error, and the read-only field is not opened.
        If articoloselezionato.Testo = "" Then
            Dim messaggio As New TalteLor(False)
            messaggio.Messaggio("Non è stato possibile recuperare il testo dell'articolo")
            messaggio.ShowDialog()
        Else
            ' True as the second flag matches the view-only use of the same flag in the notes
            ' menu.
            campolettura.init(articoloselezionato.Titolo, articoloselezionato.Testo, True, True, False)
            ' The handler is attached after init and closes this field once the user is done
            ' reading.
            AddHandler campolettura.chiusura, AddressOf chiudicampo
            campolettura.avvia()
        End If

    End Sub
    Private Sub chiudicampo()
        campolettura.chiudi()
    End Sub
    Private Sub chiudilista()
        ' Esc leaves the article list; a category list underneath is closed separately, by
        ' chiudicategorie.
        listaarticoli.abbandona()
    End Sub
End Class
