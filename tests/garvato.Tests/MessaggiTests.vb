Imports System.IO

''' <summary>
''' Messages, questions, the progress window and the log.
''' </summary>
Public Class MessaggiTests
    <Fact>
    Public Sub AltEInvioCopianoIlMessaggio()
        Dim messaggio As New TalteLor(False)
        messaggio.Messaggio("Testo da copiare")
        Tastiera.DopoFinestra(Of TalteLor)("key alt", "sleep 0.5", "key Return")
        messaggio.ShowDialog()
        Assert.Equal("Testo da copiare. Premere un tasto per continuare", Clipboard.GetText())
    End Sub

    <Fact>
    Public Sub DomandaRispondeSiNoEAnnulla()
        Dim risposte As New List(Of DialogResult)
        For indice = 0 To 2
            Dim voce = indice
            Dim domanda As New WGDomanda
            AddHandler domanda.rispostadomanda, Sub(r) risposte.Add(r)
            Dim scelta As New Timer With {.Interval = 100}
            AddHandler scelta.Tick, Sub()
                                        scelta.Stop()
                                        Dim menu = Application.OpenForms.OfType(Of WGMenuId)().Last()
                                        Tastiera.Sposta(menu, voce)
                                        Tastiera.Premi(menu, Keys.Enter)
                                    End Sub
            scelta.Start()
            domanda.avvia("Salvare?", True)
        Next
        Assert.Equal({DialogResult.Yes, DialogResult.No, DialogResult.Cancel}, risposte.ToArray())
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
    End Sub

    <Fact>
    Public Sub LoggerScriveOggiESpostaIlFileDiIeri()
        Dim cartella = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "synotor", "log")
        Directory.CreateDirectory(cartella)
        Dim ieri = Date.Now.AddDays(-1).ToString("yyyy-MM-dd") & ".txt"
        File.WriteAllText(Path.Combine(cartella, ieri), "ieri")
        Dim registro As New Logger
        registro.ScriviLog("voce di prova")
        Dim settimana = $"{Date.Now.Year}-W{Globalization.CultureInfo.InvariantCulture.Calendar.GetWeekOfYear(Date.Now, Globalization.CalendarWeekRule.FirstDay, DayOfWeek.Monday)}"
        Dim spostato = Path.Combine(cartella, "log precedenti", settimana, ieri)
        Assert.False(File.Exists(Path.Combine(cartella, ieri)))
        Assert.Equal("ieri", File.ReadAllText(spostato))
        Dim altro As New Logger
        Assert.Contains("voce di prova", File.ReadAllText(Path.Combine(cartella, Date.Now.ToString("yyyy-MM-dd") & ".txt")))
        File.Delete(spostato)
    End Sub
End Class
