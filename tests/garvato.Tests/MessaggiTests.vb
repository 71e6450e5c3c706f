Imports System.IO

''' <summary>
''' Messages, questions, the progress window and the log.
''' </summary>
Public Class MessaggiTests
    ''' <summary>
    ''' Alt then Enter copies the message, Alt then Esc closes the options: each time the message
    ''' stays and Up or Down read it again; another key closes it.
    ''' </summary>
    <Fact>
    Public Sub AltEInvioCopianoIlMessaggio()
        Dim messaggio As New TalteLor(False)
        messaggio.Messaggio("Testo da copiare")
        Tastiera.DopoFinestra(Of TalteLor)("key alt", "sleep 0.5", "key Return", "sleep 0.5", "key Up", "key alt", "sleep 0.5", "key Escape", "sleep 0.5", "key Down", "key space")
        Dim uscita As New StringWriter
        Dim console = System.Console.Out
        System.Console.SetOut(uscita)
        Try
            messaggio.ShowDialog()
        Finally
            System.Console.SetOut(console)
        End Try
        Assert.Equal("Testo da copiare. Premere un tasto per continuare", Clipboard.GetText())
        Assert.Equal(3, uscita.ToString().Split({Environment.NewLine}, StringSplitOptions.None).Count(Function(riga) riga = Clipboard.GetText()))
    End Sub

    <Fact>
    Public Sub DomandaRispondeSiNoEAnnulla()
        Dim risposte As New List(Of DialogResult)
        Dim coperti As New List(Of Boolean)
        For indice = 0 To 2
            Dim voce = indice
            Dim domanda As New WGDomanda
            AddHandler domanda.rispostadomanda, Sub(r) risposte.Add(r)
            Dim scelta As New Timer With {.Interval = 100}
            AddHandler scelta.Tick, Sub()
                                        scelta.Stop()
                                        Dim menu = Application.OpenForms.OfType(Of WGMenuId)().Last()
                                        coperti.Add(menu.Controls.OfType(Of Label)().Single().Bounds.IntersectsWith(menu.Controls.OfType(Of ListBox)().Single().Bounds))
                                        Tastiera.Sposta(menu, voce)
                                        Tastiera.Premi(menu, Keys.Enter)
                                    End Sub
            scelta.Start()
            domanda.avvia("Salvare?", True)
        Next
        Assert.Equal({DialogResult.Yes, DialogResult.No, DialogResult.Cancel}, risposte.ToArray())
        ' The question stands above the answers, not under them.
        Assert.Equal({False, False, False}, coperti)
    End Sub

    <Fact>
    Public Sub ProcessoInCorsoSiChiudeDaUnAltroThread()
        Dim processo As New WGProcessoInCorso
        Dim lavoro As New Threading.Thread(Sub()
                                               Do Until processo.Visible
                                                   Threading.Thread.Sleep(50)
                                               Loop
                                               Threading.Thread.Sleep(200)
                                               processo.Fine()
                                           End Sub)
        lavoro.Start()
        processo.Avvia("Copia in corso", True)
        Assert.True(Attendi(Function() processo.IsDisposed))
        ' Called again once the window is gone, Fine returns.
        Dim ancora As New Threading.Thread(AddressOf processo.Fine) With {.IsBackground = True}
        ancora.Start()
        Assert.True(Attendi(Function() Not ancora.IsAlive, 3000))

        ' Fine called before Avvia, as by a delete that ends before its window shows (Gestione
        ' file shows it from a question's answer): the window goes, and no reminder runs on it.
        Dim presto As New WGProcessoInCorso
        Dim domanda As New WGDomanda
        AddHandler domanda.rispostadomanda, Sub()
                                                Dim prima As New Threading.Thread(AddressOf presto.Fine) With {.IsBackground = True}
                                                prima.Start()
                                                Threading.Thread.Sleep(300)
                                                presto.Avvia("Eliminazione in corso", True)
                                            End Sub
        Tastiera.Passi(Sub() Tastiera.Premi(Application.OpenForms.OfType(Of WGMenuId)().Last(), Keys.Enter))
        domanda.avvia("Eliminare?")
        Assert.True(Attendi(Function() presto.IsDisposed))
        Assert.Empty(Tastiera.MessaggiDurante(Sub() Attendi(Function() False, 10500)))
    End Sub

    <Fact>
    Public Sub LoggerScriveOggiESpostaIlFileDiIeri()
        Dim cartella = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "synotor", "log")
        Directory.CreateDirectory(cartella)
        Dim ieri = Date.Now.AddDays(-1).ToString("yyyy-MM-dd") & ".txt"
        Dim data = Date.Now.AddDays(-1)
        Dim settimana = $"{data.Year}-W{Globalization.CultureInfo.InvariantCulture.Calendar.GetWeekOfYear(data, Globalization.CalendarWeekRule.FirstDay, DayOfWeek.Monday)}"
        Dim spostato = Path.Combine(cartella, "log precedenti", settimana, ieri)
        If File.Exists(spostato) Then File.Delete(spostato)
        File.WriteAllText(Path.Combine(cartella, ieri), "ieri")
        Dim registro As New Logger
        Dim oggi = Path.Combine(cartella, Date.Now.ToString("yyyy-MM-dd") & ".txt")
        Dim voci = Function() If(File.Exists(oggi), File.ReadAllLines(oggi).Count(Function(riga) riga.EndsWith(": voce di prova")), 0)
        Dim prima = voci()
        registro.ScriviLog("voce di prova")
        ' The same message again within five seconds is not written twice.
        registro.ScriviLog("voce di prova")
        Assert.Equal(prima + 1, voci())
        Assert.False(File.Exists(Path.Combine(cartella, ieri)))
        Assert.Equal("ieri", File.ReadAllText(spostato))
        ' Yesterday's log written again after it was moved goes after the part moved before.
        File.WriteAllText(Path.Combine(cartella, ieri), " e dopo")
        Dim altro As New Logger
        Assert.Equal("ieri e dopo", File.ReadAllText(spostato))
        Assert.Contains("voce di prova", File.ReadAllText(oggi))
        File.Delete(spostato)
    End Sub
End Class
