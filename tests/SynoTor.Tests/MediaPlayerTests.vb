Imports System.IO
Imports garvato

Public Class MediaPlayerTests
    ''' <summary>
    ''' The media chosen in the dialog, a folder's and a file, go to the player; closing the player
    ''' opens the dialog again at the folder it was in.
    ''' </summary>
    <Fact>
    Public Sub IMediaSceltiVannoAlPlayerEChiudendoloSiTornaAllaCartella()
        Dim nome = "media-" & Guid.NewGuid().ToString("N")
        Dim cartella = Path.Combine("/tmp", nome)
        Directory.CreateDirectory(Path.Combine(cartella, "sotto"))
        For Each file In {"a.mp3", "b.txt", "d.wma", Path.Combine("sotto", "c.mp3")}
            IO.File.WriteAllText(Path.Combine(cartella, file), "")
        Next
        Dim lista As WGMenuLista = Nothing
        Dim inviati As List(Of String) = Nothing
        Dim riaperta As List(Of String) = Nothing
        Dim menu = Function() Application.OpenForms.OfType(Of WGMenuId)().Last()
        Tastiera.Passi(Sub()
                           lista = Application.OpenForms.OfType(Of WGMenuLista)().Last()
                           Tastiera.Apri(lista, "/")
                       End Sub,
                       Sub()
                           Tastiera.Apri(menu(), "Vai alla cartella /")
                           Tastiera.Apri(lista, "tmp")
                       End Sub,
                       Sub()
                           Tastiera.Apri(menu(), "Vai alla cartella /tmp")
                           Tastiera.Apri(lista, nome)
                       End Sub,
                       Sub()
                           Tastiera.Apri(menu(), "Vai alla cartella " & cartella)
                           Tastiera.Sposta(lista, Tastiera.Voci(lista).IndexOf("sotto"))
                           Tastiera.PremiAlt(lista)
                           Tastiera.Apri(lista, "Seleziona voce corrente")
                           Tastiera.Apri(lista, "a.mp3")
                       End Sub,
                       Sub()
                           Dim player = Application.OpenForms.OfType(Of WGMediaPlayer.WGPlayerForm)().Last()
                           inviati = Tastiera.Voci(player)
                           player.Close()
                       End Sub,
                       Sub()
                           Dim nuova = Application.OpenForms.OfType(Of WGMenuLista)().Last(Function(f) f.Visible)
                           riaperta = Tastiera.Voci(nuova)
                           Tastiera.Premi(nuova, Keys.Escape)
                       End Sub,
                       Sub() ChiudiSeRimasta(lista))
        Dim lettore As New MediaPlayer
        Assert.Equal({Path.Combine(cartella, "sotto", "c.mp3"), Path.Combine(cartella, "a.mp3")}, inviati)
        Assert.Equal({"sotto", "a.mp3", "d.wma"}, riaperta)
        Assert.False(rimasta)
        Directory.Delete(cartella, True)
    End Sub

    Private rimasta As Boolean

    ''' <summary>
    ''' The first dialog, closed by the player's end while the player was above it, must have
    ''' gone once the reopened one is left; if it is still open after a while, it is closed here
    ''' and marked as left over.
    ''' </summary>
    Private Sub ChiudiSeRimasta(lista As WGMenuLista)
        Dim attesa As New Timer With {.Interval = 5000}
        AddHandler attesa.Tick, Sub()
                                    attesa.Dispose()
                                    If lista.IsDisposed OrElse Not lista.Visible Then Return
                                    rimasta = True
                                    lista.Close()
                                End Sub
        attesa.Start()
    End Sub
End Class
