Imports System.IO
Imports garvato

Public Class EditorTests
    ''' <summary>
    ''' Esc with unsaved text asks the question: Annulla keeps the editor open, and so does si when
    ''' the folder dialog is left; si saves through the folder dialog and the name field, then
    ''' closes the editor. The saved file, opened again, says when it can't be saved, and left
    ''' unchanged closes without the question.
    ''' </summary>
    <Fact>
    Public Sub EscConModificheChiedeESalvaNellaCartellaSceltaESenzaModificheChiude()
        Dim nome = "prova-" & Guid.NewGuid().ToString("N")
        Dim scrittura As New editor
        scrittura.avvia()
        Dim campo = Application.OpenForms.OfType(Of WGCampo)().Last()
        Tastiera.DopoFinestra(Of WGCampo)("type ciao")
        Assert.True(Attendi(Function() campo.ottienitesto() = "ciao"))

        Tastiera.Passi(Sub() Rispondi(2))
        Tastiera.Premi(campo, Keys.Escape)
        Assert.True(campo.Visible)

        Tastiera.Passi(Sub() Rispondi(0),
                       Sub() Tastiera.Premi(Application.OpenForms.OfType(Of WGMenuLista)().Last(), Keys.Escape))
        Tastiera.Premi(campo, Keys.Escape)
        Assert.True(Attendi(Function() campo.Visible))

        Dim lista As WGMenuLista = Nothing
        Tastiera.Passi(Sub() Rispondi(0),
                       Sub()
                           lista = Application.OpenForms.OfType(Of WGMenuLista)().Last()
                           Tastiera.Apri(lista, "/")
                       End Sub,
                       Sub()
                           Tastiera.Apri(Application.OpenForms.OfType(Of WGMenuId)().Last(), "Vai alla cartella /")
                           Tastiera.Apri(lista, "tmp")
                       End Sub,
                       Sub() Tastiera.Apri(Application.OpenForms.OfType(Of WGMenuId)().Last(), "Seleziona la cartella/tmp"),
                       Sub()
                           Tastiera.DopoFinestra(Of TalteLor)("key Return")
                           Tastiera.DopoFinestra(Of Campi)("type " & nome, "key Return")
                       End Sub)
        Tastiera.Premi(campo, Keys.Escape)
        Dim salvato = Path.Combine("/tmp", nome & ".txt")
        Assert.True(Attendi(Function() File.Exists(salvato)))
        Assert.Equal("ciao", File.ReadAllText(salvato))
        Assert.True(Attendi(Function() campo.IsDisposed OrElse Not campo.Visible))

        Dim domandata As Boolean? = Nothing
        Dim lettura As New editor
        lettura.avvia(salvato)
        Dim riaperto = Application.OpenForms.OfType(Of WGCampo)().Last()
        File.Delete(salvato)
        Directory.CreateDirectory(salvato)
        ' The name field of the save is disposed once its window loop has ended; its keyboard
        ' hook goes with it and no longer holds Alt back.
        Attendi(Function() False, 500)
        Assert.Empty(Tastiera.MessaggiDurante(Sub() Tastiera.Xdotool("key alt")))
        Assert.True(Attendi(Function() riaperto.Controls.OfType(Of ListBox)().Any(Function(opzioni) opzioni.Visible)))
        Dim avvisi = Tastiera.MessaggiDurante(Sub() Tastiera.Premi(riaperto, Keys.Enter))
        Assert.StartsWith("Si è verificato un'errore durante il salvataggio", Assert.Single(avvisi))
        Directory.Delete(salvato)
        Tastiera.Passi(Sub()
                           domandata = Application.OpenForms.OfType(Of WGMenuId)().Any(Function(menu) menu.Visible)
                           If domandata Then Rispondi(1)
                       End Sub)
        Tastiera.Premi(riaperto, Keys.Escape)
        Assert.True(Attendi(Function() domandata.HasValue))
        Assert.False(domandata.Value)
        Assert.True(Attendi(Function() riaperto.IsDisposed OrElse Not riaperto.Visible))
    End Sub

    ''' <summary>
    ''' Chooses the answer at this place (si, no, Annulla) in the open question.
    ''' </summary>
    Private Sub Rispondi(voce As Integer)
        Dim menu = Application.OpenForms.OfType(Of WGMenuId)().Last()
        Tastiera.Sposta(menu, voce)
        Tastiera.Premi(menu, Keys.Enter)
    End Sub
End Class
