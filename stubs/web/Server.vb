' Stand-in for the web servers SynoTor calls, not those servers: it.wikipedia.org's MediaWiki API,
' the two newspapers' WordPress REST API and the download server. It listens on 127.0.0.1 and
' answers only the requests the program makes, from the files in dati/, searching and filtering
' them for real. Start: mono web.exe [port]; then point the SYNOTOR_* settings at it.
Imports System.Net
Imports System.Collections.Specialized
Imports Newtonsoft.Json.Linq

Public Module Server
    Private ReadOnly dati As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "dati")

    Public Sub Main(argomenti As String())
        Dim ascolto = Avvia(If(argomenti.Length > 0, CInt(argomenti(0)), 8765))
        Console.WriteLine("In ascolto su " & ascolto.Prefixes.First())
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' Starts answering on the port in a background thread; Stop on the result ends it.
    ''' </summary>
    Public Function Avvia(porta As Integer) As HttpListener
        Dim ascolto As New HttpListener
        ascolto.Prefixes.Add($"http://127.0.0.1:{porta}/")
        ascolto.Start()
        Dim lavoro As New Threading.Thread(
            Sub()
                Try
                    Do
                        Dim contesto = ascolto.GetContext()
                        Try
                            Rispondi(contesto.Request, contesto.Response)
                        Catch ex As Exception
                            contesto.Response.StatusCode = 500
                        End Try
                        contesto.Response.Close()
                    Loop
                Catch ex As HttpListenerException
                Catch ex As ObjectDisposedException
                End Try
            End Sub) With {.IsBackground = True}
        lavoro.Start()
        Return ascolto
    End Function

    Private Sub Rispondi(richiesta As HttpListenerRequest, risposta As HttpListenerResponse)
        Dim parti = richiesta.Url.AbsolutePath.Trim("/"c).Split("/"c)
        Dim query = richiesta.QueryString
        If richiesta.Url.AbsolutePath = "/w/api.php" Then
            Scrivi(risposta, Wikipedia(query))
        ElseIf parti.Length >= 5 AndAlso parti(1) = "wp-json" AndAlso IO.File.Exists(IO.Path.Combine(dati, parti(0) & ".json")) Then
            Scrivi(risposta, WordPress(JObject.Parse(IO.File.ReadAllText(IO.Path.Combine(dati, parti(0) & ".json"))), parti.Skip(4).ToArray(), query))
        ElseIf parti.Length = 2 AndAlso parti(0) = "aggiornamenti" AndAlso IO.File.Exists(IO.Path.Combine(dati, "aggiornamenti", parti(1))) Then
            Dim percorso = IO.Path.Combine(dati, "aggiornamenti", parti(1))
            risposta.AddHeader("Last-Modified", IO.File.GetLastWriteTimeUtc(percorso).ToString("R"))
            risposta.ContentLength64 = New IO.FileInfo(percorso).Length
            If richiesta.HttpMethod <> "HEAD" Then
                Dim contenuto = IO.File.ReadAllBytes(percorso)
                risposta.OutputStream.Write(contenuto, 0, contenuto.Length)
            End If
        Else
            risposta.StatusCode = 404
        End If
    End Sub

    Private Sub Scrivi(risposta As HttpListenerResponse, json As JToken)
        ' Unknown requests, an unknown Wikipedia page included, get HTTP 404 with a
        ' WordPress-style body here; the MediaWiki API reports its errors with status 200 and an
        ' error object.
        If json Is Nothing Then
            risposta.StatusCode = 404
            json = New JObject From {{"code", "rest_no_route"}}
        End If
        Dim testo = Text.Encoding.UTF8.GetBytes(json.ToString(Newtonsoft.Json.Formatting.None))
        risposta.ContentType = "application/json; charset=utf-8"
        risposta.OutputStream.Write(testo, 0, testo.Length)
    End Sub

    ''' <summary>
    ''' The MediaWiki calls: search, page title by id, sections, one section's HTML or the whole page's.
    ''' </summary>
    Private Function Wikipedia(query As NameValueCollection) As JToken
        Dim pagine = JArray.Parse(IO.File.ReadAllText(IO.Path.Combine(dati, "wikipedia.json")))
        Dim perTitolo = Function(titolo As String) pagine.FirstOrDefault(Function(p) CStr(p("title")) = titolo)
        If query("list") = "search" Then
            Dim termine = If(query("srsearch"), "")
            Dim trovate = pagine.Where(Function(p) termine <> "" AndAlso (CStr(p("title")) & " " & String.Join(" ", p("sections").Select(Function(s) CStr(s("html"))))).IndexOf(termine, StringComparison.OrdinalIgnoreCase) >= 0)
            ' Hits carry only title and pageid, unlike MediaWiki, whose search results also hold
            ' ns, size and snippet.
            Return New JObject From {{"query", New JObject From {{"search", New JArray(trovate.Select(Function(p) New JObject From {{"title", p("title")}, {"pageid", p("pageid")}}))}}}}
        ElseIf query("pageids") IsNot Nothing Then
            Dim pagina = pagine.FirstOrDefault(Function(p) CStr(p("pageid")) = query("pageids"))
            Dim elenco As New JObject
            If pagina IsNot Nothing Then elenco(query("pageids")) = New JObject From {{"pageid", pagina("pageid")}, {"title", pagina("title")}}
            Return New JObject From {{"query", New JObject From {{"pages", elenco}}}}
        ElseIf query("action") = "parse" AndAlso perTitolo(query("page")) IsNot Nothing Then
            Dim sezioni = CType(perTitolo(query("page"))("sections"), JArray)
            If query("prop") = "sections" Then
                Return New JObject From {{"parse", New JObject From {{"title", query("page")},
                    {"sections", New JArray(sezioni.Select(Function(s, i) New JObject From {{"line", s("line")}, {"index", (i + 1).ToString()}}))}}}}
            End If
            Dim indice = CInt(query("section")) - 1
            Dim intera = query("section") Is Nothing
            If Not intera AndAlso (indice < 0 OrElse indice >= sezioni.Count) Then Return Nothing
            Dim html = If(intera, String.Concat(sezioni.Select(Function(s) CStr(s("html")))), CStr(sezioni(indice)("html")))
            Return New JObject From {{"parse", New JObject From {{"title", query("page")}, {"text", New JObject From {{"*", html}}}}}}
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' The WordPress calls: categories, posts (newest first, by category, per_page), one post.
    ''' </summary>
    Private Function WordPress(sito As JObject, risorsa As String(), query As NameValueCollection) As JToken
        ' All categories come back regardless of per_page, unlike WordPress, which serves ten per
        ' page by default.
        If risorsa(0) = "categories" Then Return sito("categories")
        If risorsa(0) <> "posts" Then Return Nothing
        Dim articoli = sito("posts").OrderByDescending(Function(a) CDate(a("date")))
        ' An unknown id ends as 404 with rest_no_route, where WordPress answers
        ' rest_post_invalid_id.
        If risorsa.Length > 1 Then Return articoli.FirstOrDefault(Function(a) CStr(a("id")) = risorsa(1))
        If query("categories") IsNot Nothing Then
            Dim scelte = query("categories").Split(","c)
            articoli = articoli.Where(Function(a) a("categories").Any(Function(c) scelte.Contains(CStr(c)))).OrderByDescending(Function(a) CDate(a("date")))
        End If
        ' Any per_page is honoured, while WordPress rejects values above 100 with status 400.
        Return New JArray(articoli.Take(If(query("per_page") Is Nothing, 10, CInt(query("per_page")))))
    End Function
End Module
