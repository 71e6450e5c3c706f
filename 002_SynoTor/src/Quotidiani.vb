Imports System.Net
Imports Newtonsoft.Json.Linq
''' <summary>
''' Client of a newspaper's WordPress REST API. The address passed to New is the API base and must
''' end with "/" (for example "https://sito/wp-json/wp/v2/"). Errors are shown in a message and give
''' an empty result.
''' </summary>
Public Class Quotidiani

    Private ReadOnly indirizzo As String

    Public Sub New(urlapi As String)
        indirizzo = urlapi
    End Sub

    Public Function OttieniCategorie() As List(Of Categoria)
        Dim risultato As New List(Of Categoria)
        For Each c In Scarica("categories?per_page=100")
            risultato.Add(New Categoria With {.Id = c("id").ToString(), .Nome = DecodificaHtml(c("name").ToString())})
        Next
        Return risultato
    End Function

    ''' <summary>
    ''' The newest articles first; WordPress serves at most 100 in one answer.
    ''' </summary>
    Public Function OttieniUltimiArticoli(numero As Integer) As List(Of Articolo)
        Return Scarica("posts?per_page=" & numero).Select(AddressOf CreaArticolo).ToList()
    End Function

    Public Function OttieniArticoliPerCategoria(idcategoria As String) As List(Of Articolo)
        Return Scarica("posts?per_page=100&categories=" & Uri.EscapeDataString(idcategoria)).Select(AddressOf CreaArticolo).ToList()
    End Function

    ''' <summary>
    ''' Returns an empty Articolo when the article can't be read.
    ''' </summary>
    Public Function OttieniArticoloPerId(id As String) As Articolo
        Dim articoli = Scarica("posts/" & Uri.EscapeDataString(id))
        If articoli.Count = 0 Then Return New Articolo
        Return CreaArticolo(articoli(0))
    End Function

    ''' <summary>
    ''' Downloads one API answer: a JSON array gives its objects, a single object gives itself.
    ''' </summary>
    Private Function Scarica(percorso As String) As List(Of JObject)
        Try
            Using client As New WebClient()
                client.Encoding = Text.Encoding.UTF8
                Dim risposta As JToken = JToken.Parse(client.DownloadString(indirizzo & percorso))
                If risposta.Type = JTokenType.Array Then Return risposta.Children(Of JObject)().ToList()
                Return New List(Of JObject) From {CType(risposta, JObject)}
            End Using
        Catch ex As Exception
            Dim messaggi As New TalteLor(False)
            messaggi.Messaggio("Si è verificato un'errore: " & ex.StackTrace & ex.Message)
            messaggi.ShowDialog()
            Return New List(Of JObject)
        End Try
    End Function

    Private Function CreaArticolo(post As JObject) As Articolo
        Return New Articolo With {
            .Id = post("id").ToString(),
            .Titolo = DecodificaHtml(post("title")("rendered").ToString()),
            .Testo = DecodificaHtml(post("content")("rendered").ToString())}
    End Function

    ''' <summary>
    ''' HTML to plain text: each paragraph, heading, list item or line break ends a line.
    ''' </summary>
    Private Shared Function DecodificaHtml(html As String) As String
        Dim documento As New HtmlAgilityPack.HtmlDocument()
        documento.LoadHtml(Text.RegularExpressions.Regex.Replace(html, "(<br\s*/?>|</(p|h\d|li|div)>)", "$1" & vbLf, Text.RegularExpressions.RegexOptions.IgnoreCase))
        Dim righe = HtmlAgilityPack.HtmlEntity.DeEntitize(documento.DocumentNode.InnerText).Split({vbLf}, StringSplitOptions.None)
        Return String.Join(Environment.NewLine, righe.Select(Function(r) r.Trim()).Where(Function(r) r <> "")).Trim()
    End Function
End Class

Public Class Categoria
    Public Property Id As String
    Public Property Nome As String
End Class

Public Class Articolo
    Public Property Id As String
    Public Property Titolo As String
    Public Property Testo As String = ""
End Class
