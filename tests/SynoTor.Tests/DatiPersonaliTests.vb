''' <summary>
''' Exercises the personal-data features: add, edit, delete, renumbering and past/future marking on
''' the agenda obtained through CLSAgenda.GetInstance, note handling through CLSNote, and the agenda
''' and note menus driven by simulated keys. Each test tags its records with the prova prefix, made
''' unique per instance by a GUID, so they can be found with Single among data already present and
''' deleted at the end. Menu tests treat the last open form of a type as the one just shown and
''' close their forms when done. The warning test swaps the console and the synchronization context
''' and restores both in Finally.
''' </summary>
Public Class DatiPersonaliTests
    Private ReadOnly prova As String = "prova-" & Guid.NewGuid().ToString("N")

    <Fact>
    Public Sub AgendaAggiungeEliminaRinumeraESegnaPassato()
        Dim agenda = CLSAgenda.GetInstance()
        Assert.True(agenda.AggiungiAppuntamento("Visita", prova & "A", "10:00", "11:00", "", 15, CLSAgenda.Frequenza.Nessuna, "20/12/2026"))
        Assert.True(agenda.AggiungiAppuntamento("Cena", prova & "B", "20:00", "22:00", "", 30, CLSAgenda.Frequenza.Nessuna, "21/12/2026"))
        ' Ids are strings holding numbers; they are found by name because the agenda may already
        ' hold other appointments.
        Dim idA = agenda.OttieniAppuntamenti().Single(Function(a) a.Nome = prova & "A").Id
        Dim idB = agenda.OttieniAppuntamenti().Single(Function(a) a.Nome = prova & "B").Id

        ' ModificaAppuntamento takes every field again for the given id, here moving the start to
        ' 10:30.
        Assert.True(agenda.ModificaAppuntamento(idA, "Visita medica", prova & "A", "10:30", "11:30", "", 15, CLSAgenda.Frequenza.Nessuna, "20/12/2026"))
        Assert.Equal("10:30", agenda.OttieniDettagliAppuntamento(idA).Value.OraInizio)
        Assert.True(agenda.EliminaAppuntamento(idA))
        Dim b = agenda.OttieniAppuntamenti().Single(Function(a) a.Nome = prova & "B")
        ' Deleting A renumbers later appointments down by one: if B had id 7, it now has 6.
        Assert.Equal(CInt(idB) - 1, CInt(b.Id))
        ' An id matching no appointment is reported as False instead of throwing.
        Assert.False(agenda.EliminaAppuntamento("0"))
        agenda.SegnaPassato(b.Id)
        ' The state is read by integer id, unlike the string ids used elsewhere; SegnaPassato sets
        ' it to "passato".
        Assert.Equal("passato", agenda.GetAppuntamentoStato(CInt(b.Id)))
        agenda.EliminaAppuntamento(b.Id)

        ' An appointment is past once its day's end time is: tomorrow's early one is not yet,
        ' yesterday's late one is.
        agenda.AggiungiAppuntamento("Sveglia", prova & "C", "00:00", "00:01", "", 0, CLSAgenda.Frequenza.Nessuna, Date.Today.AddDays(1).ToString("dd/MM/yyyy"))
        agenda.AggiungiAppuntamento("Festa", prova & "D", "23:00", "23:59", "", 0, CLSAgenda.Frequenza.Nessuna, Date.Today.AddDays(-1).ToString("dd/MM/yyyy"))
        agenda.SegnaPassati(Date.Now.ToString())
        For Each nome In {"C", "D"}
            Dim appuntamento = agenda.OttieniAppuntamenti().Single(Function(a) a.Nome = prova & nome)
            Assert.Equal(If(nome = "C", "futuro", "passato"), appuntamento.Stato)
            agenda.EliminaAppuntamento(appuntamento.Id)
        Next
    End Sub

    ''' <summary>
    ''' Modifying a repeating appointment from the agenda's list keeps its repetition.
    ''' </summary>
    <Fact>
    Public Sub ModificaDalMenuTieneLaRipetizione()
        Dim agenda = CLSAgenda.GetInstance()
        agenda.AggiungiAppuntamento("Corso", prova, "18:00", "19:00", "palestra", 10, CLSAgenda.Frequenza.Settimanale, "22/12/2026")
        Dim menu As New MenuAgenda
        ' avvia shows the agenda menu; the test then works on the last WGMenu and WGMenuLista
        ' opened.
        menu.avvia()
        Tastiera.Apri(Application.OpenForms.OfType(Of garvato.WGMenu)().Last(), "Consultazione appuntamenti")
        Dim lista = Application.OpenForms.OfType(Of garvato.WGMenuLista)().Last()
        ' The cursor goes to the line showing the prova name, so the options that follow apply to
        ' that appointment.
        Tastiera.Sposta(lista, Tastiera.Voci(lista).IndexOf(prova))
        Tastiera.PremiAlt(lista)
        ' The fields are confirmed with Up and Enter, with Return arranged for the TalteLor window
        ' in between; no key touches the frequency.
        Tastiera.Passi(Sub()
                           Dim campi = Application.OpenForms.OfType(Of garvato.Campi)().Last()
                           Tastiera.Premi(campi, Keys.Up)
                           Tastiera.DopoFinestra(Of garvato.TalteLor)("key Return")
                           Tastiera.Premi(campi, Keys.Enter)
                       End Sub)
        Tastiera.Apri(lista, "Modifica appuntamento")
        Dim modificato = agenda.OttieniAppuntamenti().Single(Function(a) a.Nome = prova)
        Assert.Equal(CLSAgenda.Frequenza.Settimanale, modificato.Frequenza)
        agenda.EliminaAppuntamento(modificato.Id)
        lista.Close()
        Application.OpenForms.OfType(Of garvato.WGMenu)().Last().Close()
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

    ''' <summary>
    ''' After a note is deleted from the open list, the list holds each remaining note once.
    ''' </summary>
    <Fact>
    Public Sub ListaNoteDopoEliminazioneTieneLeAltre()
        Dim note As New CLSNote
        note.AggiungiNota(prova & "A", "uno")
        note.AggiungiNota(prova & "B", "due")
        Dim menunote As New MenuNote
        Tastiera.Apri(Application.OpenForms.OfType(Of garvato.WGMenu)().Last(), "Consulta note")
        Dim lista = Application.OpenForms.OfType(Of garvato.WGMenuLista)().Last()
        Tastiera.Sposta(lista, Tastiera.Voci(lista).IndexOf(prova & "A"))
        Tastiera.PremiAlt(lista)
        ' Alt turns the same list into its options, so the list form is reused rather than a new
        ' one opened.
        Assert.Contains("Elimina nota", Tastiera.Voci(lista))
        ' Position 2 of the options is picked with Enter, after Return has been arranged for the
        ' TalteLor window.
        Tastiera.Sposta(lista, 2)
        Tastiera.DopoFinestra(Of garvato.TalteLor)("key Return")
        Tastiera.Premi(lista, Keys.Enter)
        Dim voci = Tastiera.Voci(lista)
        Assert.DoesNotContain(prova & "A", voci)
        Assert.Single(voci, prova & "B")
        ' Comparing the count with the distinct count catches a note listed twice after the list
        ' is rebuilt.
        Assert.Equal(voci.Count, voci.Distinct().Count())
        note.EliminaNota(note.RecuperaElencoNote().Single(Function(n) n.Titolo = prova & "B").Id)
        lista.Close()
        Application.OpenForms.OfType(Of garvato.WGMenu)().Last().Close()
    End Sub

    ''' <summary>
    ''' An appointment of today whose warning time has come is announced by the check that runs
    ''' every 20 seconds.
    ''' </summary>
    <Fact>
    Public Sub PreavvisoAnnunciaLAppuntamentoDiOggi()
        Dim agenda = CLSAgenda.GetInstance()
        ' Minutes from now to 23:59 today, plus one, so the warning time has already passed: at
        ' 22:00 this is 119 + 1 = 120, a warning due from 21:59.
        Dim minuti = CInt((Date.Today.AddHours(23).AddMinutes(59) - Date.Now).TotalMinutes) + 1
        agenda.AggiungiAppuntamento("Visita", prova, "23:59", "23:59", "", minuti, CLSAgenda.Frequenza.Nessuna, Date.Today.ToString("dd/MM/yyyy"))
        Dim uscita As New IO.StringWriter
        Dim console = System.Console.Out
        System.Console.SetOut(uscita)
        ' The checks run for as long as the program does; started outside the test's context, the
        ' test runner does not wait for them to end. The message opens on a thread-pool thread,
        ' which must not keep a forms context that later work on that thread would post to.
        WindowsFormsSynchronizationContext.AutoInstall = False
        ' Only the manager's construction runs with no context; the test's own context is put back
        ' right after.
        Dim contesto = Threading.SynchronizationContext.Current
        Threading.SynchronizationContext.SetSynchronizationContext(Nothing)
        Dim preavvisi As New PreavvisoManager
        Threading.SynchronizationContext.SetSynchronizationContext(contesto)
        Try
            ' SpinUntil polls the captured output for up to 30 seconds, longer than one 20-second
            ' check.
            Assert.True(Threading.SpinWait.SpinUntil(Function() uscita.ToString().Contains("è in scadenza l'appuntamento " & prova), 30000))
        Finally
            System.Console.SetOut(console)
            agenda.EliminaAppuntamento(agenda.OttieniAppuntamenti().Single(Function(a) a.Nome = prova).Id)
            ' ToList copies the open warnings first, since closing forms changes OpenForms; Invoke
            ' closes each one on the thread that owns it.
            For Each avviso In Application.OpenForms.OfType(Of garvato.TalteLor)().ToList()
                avviso.Invoke(New MethodInvoker(AddressOf avviso.Close))
            Next
            ' AutoInstall is set back for the tests that follow.
            WindowsFormsSynchronizationContext.AutoInstall = True
        End Try
    End Sub
End Class
