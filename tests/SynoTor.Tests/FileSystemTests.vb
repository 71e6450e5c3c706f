Imports System.IO

Public Class FileSystemTests
    Private ReadOnly cartella As String = Path.Combine(Path.GetTempPath(), "synotor-" & Guid.NewGuid().ToString("N"))

    <Fact>
    Public Sub CopiaSpostaEdEliminaSulDisco()
        Dim dentro = Path.Combine(cartella, "dentro")
        Directory.CreateDirectory(dentro)
        Dim a = Path.Combine(cartella, "a.txt")
        File.WriteAllText(a, "uno")
        Dim operazioni As New FileSystem

        Assert.True(operazioni.Copy(a, dentro))
        Assert.Equal("uno", File.ReadAllText(Path.Combine(dentro, "a.txt")))
        Assert.True(operazioni.Move(a, Path.Combine(cartella, "b.txt")))
        Assert.False(File.Exists(a))
        Assert.Equal("uno", File.ReadAllText(Path.Combine(cartella, "b.txt")))
        Assert.True(operazioni.Delete(dentro))
        Assert.False(Directory.Exists(dentro))
        Assert.False(operazioni.Copy(a, dentro))
        Directory.Delete(cartella, True)
    End Sub

    <Fact>
    Public Sub GestioneFileElencaCartellePrimaDeiFileInOrdine()
        For Each nome In {"zeta", "alfa"}
            Directory.CreateDirectory(Path.Combine(cartella, nome))
        Next
        For Each nome In {"b.txt", "a.txt"}
            File.WriteAllText(Path.Combine(cartella, nome), nome)
        Next
        Dim lista = ApriCartella()
        Assert.Equal({"alfa", "zeta", "a.txt", "b.txt"}, Tastiera.Voci(lista))
        lista.Close()
        Directory.Delete(cartella, True)
    End Sub

    ''' <summary>
    ''' Copia and Taglia on the entry under the cursor, then Incolla in another folder: the copy
    ''' leaves the file where it was, the cut moves it.
    ''' </summary>
    <Fact>
    Public Sub CopiaETagliaSiIncollanoInUnAltraCartella()
        Directory.CreateDirectory(Path.Combine(cartella, "arrivo"))
        For Each nome In {"c.txt", "t.txt"}
            File.WriteAllText(Path.Combine(cartella, nome), nome)
        Next
        Dim lista = ApriCartella()
        For Each azione In {"Copia", "Taglia"}
            Dim nome = If(azione = "Copia", "c.txt", "t.txt")
            Tastiera.Sposta(lista, Tastiera.Voci(lista).IndexOf(nome))
            Opzione(lista, azione)
            Tastiera.Apri(lista, "arrivo")
            Opzione(lista, "Incolla")
            ' The next paste waits for this one's end, when its progress window is gone.
            Assert.True(Attendi(Function() Tastiera.Voci(lista).Contains(nome) AndAlso Not Application.OpenForms.OfType(Of garvato.WGProcessoInCorso)().Any()))
            Tastiera.Premi(lista, Keys.Escape)
        Next
        Assert.Equal({"arrivo", "c.txt"}, Tastiera.Voci(lista))
        Assert.Equal("t.txt", File.ReadAllText(Path.Combine(cartella, "arrivo", "t.txt")))
        lista.Close()
        Directory.Delete(cartella, True)
    End Sub

    ''' <summary>
    ''' Back at the drive list and in again, the options are still there: Rinomina keeps the
    ''' extension, Crea nuova cartella makes the folder, Elimina deletes it after the question, and
    ''' a later Elimina deletes only what it is given.
    ''' </summary>
    <Fact>
    Public Sub RinominaCreaCartellaEdEliminaDopoIlRitornoAlleRisorse()
        Directory.CreateDirectory(cartella)
        File.WriteAllText(Path.Combine(cartella, "vecchio.txt"), "")
        Dim lista = ApriCartella(True)
        Tastiera.Sposta(lista, 0)
        Opzione(lista, "Rinomina")
        Scrivi("nuovo")
        Assert.True(Attendi(Function() Tastiera.Voci(lista).SequenceEqual({"nuovo.txt"})))
        Opzione(lista, "Crea nuova cartella")
        Scrivi("nuova")
        Assert.True(Attendi(Function() Tastiera.Voci(lista).SequenceEqual({"nuova", "nuovo.txt"})))
        Tastiera.Sposta(lista, 0)
        Tastiera.Passi(Sub() Tastiera.Apri(Application.OpenForms.OfType(Of garvato.WGMenuId)().Last(), "si"))
        Opzione(lista, "Elimina")
        Assert.True(Attendi(Function() Not Directory.Exists(Path.Combine(cartella, "nuova"))))
        Assert.True(Attendi(Function() Tastiera.Voci(lista).SequenceEqual({"nuovo.txt"})))
        Opzione(lista, "Crea nuova cartella")
        Scrivi("nuova")
        Assert.True(Attendi(Function() Tastiera.Voci(lista).SequenceEqual({"nuova", "nuovo.txt"})))
        Tastiera.Sposta(lista, 1)
        Tastiera.Passi(Sub() Tastiera.Apri(Application.OpenForms.OfType(Of garvato.WGMenuId)().Last(), "si"))
        Opzione(lista, "Elimina")
        Assert.True(Attendi(Function() Tastiera.Voci(lista).SequenceEqual({"nuova"})))
        Assert.True(Directory.Exists(Path.Combine(cartella, "nuova")))
        lista.Close()
        Directory.Delete(cartella, True)
    End Sub

    ''' <summary>
    ''' Starts Gestione file and opens the test folder from the drive list, after going once into
    ''' "/" and back when indietro is set.
    ''' </summary>
    Private Function ApriCartella(Optional indietro As Boolean = False) As garvato.WGMenuLista
        Dim gestore As New FileManager
        Dim lista = Application.OpenForms.OfType(Of garvato.WGMenuLista)().Last()
        If indietro Then
            Tastiera.Apri(lista, "/")
            Tastiera.Premi(lista, Keys.Escape)
        End If
        Tastiera.Apri(lista, "/")
        For Each parte In cartella.Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)
            Tastiera.Apri(lista, parte)
        Next
        Return lista
    End Function

    Private Sub Opzione(lista As garvato.WGMenuLista, voce As String)
        Tastiera.PremiAlt(lista)
        Assert.Contains(voce, Tastiera.Voci(lista))
        Tastiera.Apri(lista, voce)
    End Sub

    ''' <summary>
    ''' Types the text in the field just opened and closes it with Enter.
    ''' </summary>
    Private Sub Scrivi(testo As String)
        Dim campo As garvato.WGCampo = Nothing
        Assert.True(Attendi(Function()
                                campo = Application.OpenForms.OfType(Of garvato.WGCampo)().LastOrDefault(Function(aperto) aperto.ContainsFocus)
                                Return campo IsNot Nothing
                            End Function))
        Tastiera.Xdotool("type " & testo)
        Assert.True(Attendi(Function() campo.ottienitesto() = testo))
        Tastiera.Premi(campo, Keys.Enter)
    End Sub
End Class
