Imports System.Net
''' <summary>
''' Answers each request on 127.0.0.1 with the text that rispondi gives for its path and query.
''' </summary>
Friend Class ServerLocale
    Implements IDisposable

    Private ReadOnly ascolto As New HttpListener
    Public ReadOnly Indirizzo As String

    Public Sub New(rispondi As Func(Of String, String))
        Dim porta = New Random().Next(20000, 60000)
        Indirizzo = $"http://127.0.0.1:{porta}/"
        ascolto.Prefixes.Add(Indirizzo)
        ascolto.Start()
        Dim lavoro As New Threading.Thread(
            Sub()
                Try
                    Do
                        Dim contesto = ascolto.GetContext()
                        Dim testo = Text.Encoding.UTF8.GetBytes(rispondi(contesto.Request.Url.PathAndQuery))
                        contesto.Response.ContentType = "application/json; charset=utf-8"
                        contesto.Response.OutputStream.Write(testo, 0, testo.Length)
                        contesto.Response.Close()
                    Loop
                Catch ex As HttpListenerException
                Catch ex As ObjectDisposedException
                End Try
            End Sub) With {.IsBackground = True}
        lavoro.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ascolto.Close()
    End Sub
End Class
