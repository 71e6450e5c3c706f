Public Class DatiPersonaliTests
    Private ReadOnly prova As String = "prova-" & Guid.NewGuid().ToString("N")

    <Fact>
    Public Sub AgendaAggiungeEliminaRinumeraESegnaPassato()
        Dim agenda = CLSAgenda.GetInstance()
        Assert.True(agenda.AggiungiAppuntamento("Visita", prova & "A", "10:00", "11:00", "", 15, CLSAgenda.Frequenza.Nessuna, "20/12/2026"))
        Assert.True(agenda.AggiungiAppuntamento("Cena", prova & "B", "20:00", "22:00", "", 30, CLSAgenda.Frequenza.Nessuna, "21/12/2026"))
        Dim idA = agenda.OttieniAppuntamenti().Single(Function(a) a.Nome = prova & "A").Id
        Dim idB = agenda.OttieniAppuntamenti().Single(Function(a) a.Nome = prova & "B").Id

        Assert.True(agenda.ModificaAppuntamento(idA, "Visita medica", prova & "A", "10:30", "11:30", "", 15, CLSAgenda.Frequenza.Nessuna, "20/12/2026"))
        Assert.Equal("10:30", agenda.OttieniDettagliAppuntamento(idA).Value.OraInizio)
        Assert.True(agenda.EliminaAppuntamento(idA))
        Dim b = agenda.OttieniAppuntamenti().Single(Function(a) a.Nome = prova & "B")
        Assert.Equal(CInt(idB) - 1, CInt(b.Id))
        Assert.False(agenda.EliminaAppuntamento("0"))
        agenda.SegnaPassato(b.Id)
        Assert.Equal("passato", agenda.GetAppuntamentoStato(CInt(b.Id)))
        agenda.EliminaAppuntamento(b.Id)
    End Sub

    <Fact>
    Public Sub NoteAggiungeRinominaModificaEdElimina()
        Dim note As New CLSNote
        Assert.True(note.AggiungiNota(prova, "testo"))
        Dim id = note.RecuperaElencoNote().Single(Function(n) n.Titolo = prova).Id
        Assert.True(note.ModificaTitoloNota(id, prova & " nuovo"))
        Assert.True(note.ModificaTestoNota(id, "altro testo"))
        Assert.Equal("altro testo", note.VisualizzaTestoNota(id))
        Assert.Equal(prova & " nuovo", note.RecuperaElencoNote().Single(Function(n) n.Id = id).Titolo)
        Assert.True(note.EliminaNota(id))
        Assert.DoesNotContain(note.RecuperaElencoNote(), Function(n) n.Id = id)
    End Sub
End Class
