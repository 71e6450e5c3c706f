Imports System.Net
Imports System.IO
Imports Newtonsoft.Json.Linq
Imports garvato
Imports HtmlAgilityPack
Imports System.Text.RegularExpressions
Imports System.Text
''' <summary>
''' Calls the Italian Wikipedia API with WebClient, which blocks until each download finishes. Most
''' methods show errors in a dialog and return an empty result instead of throwing.
''' </summary>
Friend Class WikipediaAPI

    Private ReadOnly apiUrl As String = If(Environment.GetEnvironmentVariable("SYNOTOR_WIKIPEDIA"), "https://it.wikipedia.org/w/api.php")
    ''' <summary>
    ''' Cerca i termini forniti in wikipedia e ritorna una List(of Wikipedia)
    ''' </summary>
    ''' <param name="term"></param>
    ''' <returns></returns>
    Public Event nontrovato As EventHandler
    ''' <summary>
    ''' Raised only with a non-empty list. An empty search or any error raises nontrovato instead,
    ''' with Nothing as its argument.
    ''' </summary>
    Public Event RicercaTerminata As EventHandler(Of List(Of Wikipedia))

    ''' <summary>
    ''' Results reach the caller only through the two events. A Nothing term is searched as an empty
    ''' string.
    ''' </summary>
    Public Function SearchTerm(term As String)
        Try
            Dim res As New List(Of Wikipedia)

            ' Codifica l'URL
            Dim url = $"{apiUrl}?action=query&list=search&srsearch={Uri.EscapeDataString(If(term, ""))}&format=json"

            Using client As New WebClient()
                Dim response = client.DownloadString(url)

                ' Deserializza la risposta JSON
                Dim jsonResult = JObject.Parse(response)
                ' A missing "query" key makes the indexer return null, so the next access throws.
                ' The catch then raises nontrovato.
                Dim searchResults = jsonResult("query")("search")
                For Each item In searchResults
                    Dim title As String = item("title").ToString()
                    ' The page id is kept as text because GetPageName uses it as the key of the
                    ' "pages" object, and the other methods paste it into URLs unchanged.
                    Dim pageId As String = item("pageid").ToString()

                    Dim wiki As New Wikipedia()
                    wiki.Title = title
                    wiki.Id = pageId
                    res.Add(wiki)
                Next

            End Using

            If res.Count > 0 Then
                RaiseEvent RicercaTerminata(Me, res)
            Else
                Dim msg As New TalteLor(False)
                msg.Messaggio("Nessun risultato trovato")
                RaiseEvent nontrovato(Me, Nothing)
            End If

        Catch ex As Exception
            Dim msg As New TalteLor(False)
            msg.Messaggio("Si è verificato un'errore: " + ex.StackTrace + ex.Message)
            msg.ShowDialog()
            RaiseEvent nontrovato(Me, Nothing)
        End Try

    End Function
    ''' <summary>
    ''' The "pages" object is keyed by the id as text, so pageId "123" is looked up as pages("123").
    ''' Returns an empty string when the page is missing or the request fails.
    ''' </summary>
    Private Function GetPageName(pageId As String) As String
        Try
            Dim url As String = $"{apiUrl}?action=query&pageids={pageId}&format=json"
            Using client As New WebClient()
                Dim response = client.DownloadString(url)
                Dim jsonResult = JObject.Parse(response)
                Dim pages = jsonResult("query")("pages")
                If pages IsNot Nothing AndAlso pages(pageId) IsNot Nothing Then
                    Return pages(pageId)("title").ToString()
                Else
                    Return String.Empty
                End If
            End Using
        Catch ex As Exception
            Dim messaggi As New TalteLor(False)
            messaggi.Messaggio("Si è verificato un'errore: " & ex.StackTrace & ex.Message)
            messaggi.ShowDialog()
            Return ""
        End Try
    End Function
    Public Function GetPageContent(pageId As String) As String
        Try
            Dim pageName As String = GetPageName(pageId)
            ' VB string comparison treats Nothing as equal to "", so this branch covers both an
            ' empty and a missing title.
            If pageName = "" Then
                Dim msg As New TalteLor(False)
                msg.Messaggio("Non è stato possibile trovare il nome della pagina specificata")
                msg.ShowDialog()
                Return ""
            ElseIf String.IsNullOrEmpty(pageName) Then
                Return "Pagina non trovata."
            End If
            ' The title is escaped because it can contain spaces, accented letters or ampersands. The
            ' page is asked as parsed HTML in JSON, the form CleanAndConvertHtml reads.
            Dim url As String = $"{apiUrl}?action=parse&page={Uri.EscapeDataString(pageName)}&prop=text&format=json"
            Using client As New WebClient()
                Dim response = client.DownloadString(url)
                If String.IsNullOrEmpty(response) Then
                    Return "Il contenuto della pagina è vuoto."
                Else
                    Return CleanAndConvertHtml(response)
                End If
            End Using
        Catch ex As Exception
            Dim messaggi As New TalteLor(False)
            messaggi.Messaggio("Si è verificato un'errore: " & ex.StackTrace & ex.Message)
            messaggi.ShowDialog()
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Takes the raw response text, not parsed JSON, and pulls out the first "*" string value with
    ''' a regex. The match ends at the first quote followed by a closing brace, so it relies on "*"
    ''' being the last field in its object. When nothing matches, it returns an error sentence
    ''' instead of throwing.
    ''' </summary>
    Public Function CleanAndConvertHtml(response As String) As String

        ' Espressione regolare migliorata per catturare il contenuto HTML della risposta
        Dim match As Match = Regex.Match(response, """\*"":\s*""(.*?)""\s*}")


        If match.Success Then
            Dim htmlContent As String = match.Groups(1).Value

            ' Decodifica specifici codici Unicode
            htmlContent = Regex.Unescape(htmlContent)

            ' Rimozione sequenze indesiderate
            htmlContent = Regex.Replace(htmlContent, "\\n", " ") ' Rimuovi newline letterali
            htmlContent = Regex.Replace(htmlContent, "\\[.*?\\]", String.Empty) ' Rimuovi sequenze tipo [...]
            htmlContent = Regex.Replace(htmlContent, "parse:title:[^,]*,pageid:[^,]*,text:\*:", String.Empty) ' Rimuovi riferimenti a parse, title, pageid, text, *

            ' Rimuovi ripetizioni di testo indesiderate
            htmlContent = Regex.Replace(htmlContent, "\n+", " ") ' Sostituisci newline multiple con un singolo spazio

            ' Rimozione caratteri di escape HTML
            htmlContent = Regex.Replace(htmlContent, "&#91;", String.Empty)
            htmlContent = Regex.Replace(htmlContent, "&#93;", String.Empty)
            htmlContent = Regex.Replace(htmlContent, "&amp;", "&")
            htmlContent = Regex.Replace(htmlContent, "&lt;", "<")
            htmlContent = Regex.Replace(htmlContent, "&gt;", ">")
            htmlContent = Regex.Replace(htmlContent, "&quot;", """")
            htmlContent = Regex.Replace(htmlContent, "&apos;", "'")
            htmlContent = Regex.Replace(htmlContent, "&nbsp;", " ")
            htmlContent = Regex.Replace(htmlContent, "&copy;", "©")
            htmlContent = Regex.Replace(htmlContent, "&reg;", "®")
            htmlContent = Regex.Replace(htmlContent, "&euro;", "€")
            htmlContent = Regex.Replace(htmlContent, "&pound;", "£")
            htmlContent = Regex.Replace(htmlContent, "&yen;", "¥")

            ' Aggiunta di interruzioni di riga per paragrafi
            htmlContent = Regex.Replace(htmlContent, "<br\s*/?>", Environment.NewLine)
            htmlContent = Regex.Replace(htmlContent, "</p>", Environment.NewLine)
            htmlContent = Regex.Replace(htmlContent, "<p>", Environment.NewLine)

            ' Rimuovi riferimenti agli apici
            htmlContent = Regex.Replace(htmlContent, "<sup\b[^>]*>(.*?)<\/sup>", String.Empty)

            ' Rimuovi riferimenti non necessari
            htmlContent = Regex.Replace(htmlContent, "\[\[File:.*?\]\]", String.Empty)

            ' Converte il testo in UTF-8 e sostituisce le lettere accentate rimaste codificate
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(htmlContent)
            Dim decodedContent As String = Encoding.UTF8.GetString(bytes)
            decodedContent = Regex.Replace(decodedContent, "\\u00e0", "à")
            decodedContent = Regex.Replace(decodedContent, "\\u00e8", "è")
            decodedContent = Regex.Replace(decodedContent, "\\u00e9", "é")
            decodedContent = Regex.Replace(decodedContent, "\\u00ec", "ì")
            decodedContent = Regex.Replace(decodedContent, "\\u00f2", "ò")
            decodedContent = Regex.Replace(decodedContent, "\\u00f9", "ù")
            decodedContent = Regex.Replace(decodedContent, "\\u00c0", "À")
            decodedContent = Regex.Replace(decodedContent, "\\u00c8", "È")
            decodedContent = Regex.Replace(decodedContent, "\\u00c9", "É")
            decodedContent = Regex.Replace(decodedContent, "\\u00cc", "Ì")
            decodedContent = Regex.Replace(decodedContent, "\\u00d2", "Ò")
            decodedContent = Regex.Replace(decodedContent, "\\u00d9", "Ù")

            ' Converti l'HTML in testo semplice
            Dim plainText As String = ConvertHtmlToPlainText(decodedContent)

            ' Elimina riferimenti indesiderati
            Dim cleanText As String = plainText.Replace("[modifica | modifica wikitesto]", vbCrLf)

            Dim cleanTextAfterPeriod = AddNewLineAfterPeriod(cleanText)

            Return FormatText(cleanTextAfterPeriod)
        Else
            Return "Errore: contenuto HTML non trovato nella risposta."
        End If
    End Function
    ''' <summary>
    ''' Every period gets a line break, including those in decimals and abbreviations, so "3.5"
    ''' becomes "3." and "5" on separate lines.
    ''' </summary>
    Public Function AddNewLineAfterPeriod(ByVal text As String) As String
        Dim result As New StringBuilder()
        For Each c As Char In text
            result.Append(c)
            If c = "."c Then
                result.Append(Environment.NewLine)
            End If
        Next
        Return result.ToString()
    End Function
    Private Function FormatText(input As String) As String
        ' Aggiunge una nuova riga dopo ogni punto e due punti
        input = Regex.Replace(input, "([.:])", "$1" & Environment.NewLine)
        ' Every run of spaces and tabs becomes one space, so the line breaks stay, and the ends are
        ' trimmed.
        input = Regex.Replace(input, "[^\S\r\n]+", " ").Trim()

        ' Rimuove gli spazi tra una nuova riga vuota e l'altra
        input = Regex.Replace(input, "(\r?\n\s*){2,}", Environment.NewLine & Environment.NewLine)

        Return input
    End Function

    ''' <summary>
    ''' Returns Nothing on error or when the title can't be found. Each section carries its "line"
    ''' heading and its "index", which GetSectionText expects as sectionId.
    ''' </summary>
    Public Function GetPageSections(pageId As String) As List(Of WikipediaSection)
        Try
            ' Ottieni il nome della pagina usando il suo ID
            Dim pageName As String = GetPageName(pageId)

            If pageName = "" Then
                Dim msg As New TalteLor(False)
                msg.Messaggio("Non è stato possibile recuperare il nome della pagina specificata")
                msg.ShowDialog()
                Return Nothing
            ElseIf String.IsNullOrEmpty(pageName) Then
                Return New List(Of WikipediaSection)()
            End If

            Dim results As New List(Of WikipediaSection)()

            ' Costruiamo l'URL per richiedere le sezioni della pagina
            Dim url As String = $"{apiUrl}?action=parse&page={Uri.EscapeDataString(pageName)}&prop=sections&format=json"

            ' Invia una richiesta GET
            Using client As New WebClient()
                Dim response = client.DownloadString(url)

                ' Deserializza la risposta JSON
                Dim jsonResult = JObject.Parse(response)
                Dim sections = jsonResult("parse")("sections")
                ' Itera attraverso le sezioni
                For Each section In sections
                    Dim title As String = section("line").ToString()
                    ' "index" is the section number as text and is passed unchanged as the section
                    ' parameter of the parse request.
                    Dim sectionId As String = section("index").ToString()
                    results.Add(New WikipediaSection() With {.Title = title, .Id = sectionId})
                Next


            End Using

            Return results
        Catch ex As Exception
            ' Gestisci l'eccezione in modo appropriato
            Dim messaggi As New TalteLor(False)
            messaggi.Messaggio("Si è verificato un'errore: " & ex.StackTrace & ex.Message)
            messaggi.ShowDialog()
            Return Nothing
        End Try
    End Function
    Public Function GetSectionText(pageId As String, sectionId As String) As String
        Try
            ' Ottieni il nome della pagina usando il suo ID
            Dim pageName As String = GetPageName(pageId)
            If pageName = "" Then
                Dim msg As New TalteLor(False)
                msg.Messaggio("Non è stato possibile recuperare il nome della pagina specificata")
                msg.ShowDialog()
                Return ""
            ElseIf String.IsNullOrEmpty(pageName) Then
                Return "Pagina non trovata."
            End If


            ' Costruisci l'URL per richiedere il testo della sezione specificata

            Dim url = $"{apiUrl}?action=parse&page={Uri.EscapeDataString(pageName)}&section={sectionId}&prop=text&format=json&disabletoc=1"

            ' Invia una richiesta GET
            Using client As New WebClient()
                Dim response = client.DownloadString(url)
                Return CleanAndConvertHtml(response)

            End Using
        Catch ex As Exception
            ' Gestisci l'eccezione in modo appropriato
            Dim messaggi As New TalteLor(False)
            messaggi.Messaggio("Si è verificato un'errore: " & ex.StackTrace & ex.Message)
            messaggi.ShowDialog()
            Return ""
        End Try
    End Function
    Private Function ConvertHtmlToPlainText(html As String) As String
        Dim htmlDoc As New HtmlAgilityPack.HtmlDocument()
        htmlDoc.LoadHtml(html)
        Return htmlDoc.DocumentNode.InnerText
    End Function
    ''' <summary>
    ''' This method has no Try, so network and JSON errors reach the caller. The title is used only
    ''' to check that the page exists, while the request itself goes by pageid.
    ''' </summary>
    Public Function GetPageHtml(pageId As String) As String
        ' Ottieni il nome della pagina usando il suo ID
        Dim pageName As String = GetPageName(pageId)

        If String.IsNullOrEmpty(pageName) Then
            Return "Pagina non trovata."
        End If

        ' Costruiamo l'URL per richiedere il contenuto HTML della pagina
        Dim url As String = $"{apiUrl}?action=parse&pageid={pageId}&prop=text&format=json"

        ' Invia una richiesta GET per ottenere l'HTML
        Using client As New WebClient()
            Dim response = client.DownloadString(url)

            ' Deserializza la risposta JSON
            Dim jsonResult = JObject.Parse(response)

            ' In this JSON format the parsed HTML sits under the "*" key of "text".
            Return jsonResult("parse")("text")("*").ToString()

        End Using

    End Function
    ''' <summary>
    ''' Returns the same result as ConvertHtmlToPlainText, but is available to callers outside the
    ''' class.
    ''' </summary>
    Public Function GetPlainTextFromHtml(html As String) As String
        ' Rimuove i tag HTML e restituisce solo il testo semplice
        Dim htmlDoc As New HtmlAgilityPack.HtmlDocument()
        htmlDoc.LoadHtml(html)


        Return htmlDoc.DocumentNode.InnerText
    End Function
End Class
