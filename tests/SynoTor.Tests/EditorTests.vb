Imports System.IO
Imports garvato

Public Class EditorTests
    ''' <summary>
    ''' Esc with unsaved text asks the question: Annulla keeps the editor open, si saves through
    ''' the folder dialog and the name field, then closes the editor.
    ''' </summary>
    <Fact>
    Public Sub EscConModificheChiedeESalvaNellaCartellaScelta()
        Dim nome = "prova-" & Guid.NewGuid().ToString("N")
        Dim scrittura As New editor
        scrittura.avvia()
        Dim campo = Application.OpenForms.OfType(Of WGCampo)().Last()
        Tastiera.Xdotool("type ciao")
        Assert.True(Attendi(Function() campo.ottienitesto() = "ciao"))

        Tastiera.Passi(Sub() Rispondi(2))
        Tastiera.Premi(campo, Keys.Escape)
        Assert.True(campo.Visible)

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
                           Tastiera.Xdotool("type " & nome)
                           Tastiera.Xdotool("key Return")
                       End Sub)
        Tastiera.Premi(campo, Keys.Escape)
        Dim salvato = Path.Combine("/tmp", nome & ".txt")
        Assert.True(Attendi(Function() File.Exists(salvato)))
        Assert.Equal("ciao", File.ReadAllText(salvato))
        Assert.True(Attendi(Function() campo.IsDisposed OrElse Not campo.Visible))
        File.Delete(salvato)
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
