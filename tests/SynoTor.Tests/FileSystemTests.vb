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
        Dim gestore As New FileManager
        Dim lista = Application.OpenForms.OfType(Of garvato.WGMenuLista)().Last()
        Tastiera.Apri(lista, "/")
        For Each parte In cartella.Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)
            Tastiera.Apri(lista, parte)
        Next
        Assert.Equal({"alfa", "zeta", "a.txt", "b.txt"}, Tastiera.Voci(lista))
        lista.Close()
        Directory.Delete(cartella, True)
    End Sub
End Class
