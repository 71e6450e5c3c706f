Imports System.IO

Public Class ComuniTests
    <Fact>
    Public Sub CsvDiventaXmlCheLaRicercaLegge()
        ' GetTempFileName creates an empty uniquely named file that WriteAllLines then overwrites;
        ' the XML path adds an extension to that name, keeping the two files paired.
        Dim csv = Path.GetTempFileName()
        Dim xml = csv & ".xml"
        ' Seventeen semicolon-separated columns, with the postal code fifth and the region tenth,
        ' the values the assertions read back.
        File.WriteAllLines(csv, {
            "Codice Istat;Denominazione altra;Denominazione;Altra;CAP;Sigla;Provincia;Tipo provincia;Codice regione;Regione;Tipo regione;Ripartizione;Capoluogo;Belfiore;Lat;Lon;Superficie",
            "058091;Roma;Roma;;00118;RM;Roma;Città metropolitana;12;Lazio;statuto ordinario;Centro;1;H501;41.89;12.48;1287.36",
            "071046;San Giovanni Rotondo;San Giovanni Rotondo;;71013;FG;Foggia;Provincia;16;Puglia;statuto ordinario;Sud;0;H926;41.70;15.72;261.91",
            "037053;San Giovanni in Persiceto;San Giovanni in Persiceto;;40017;BO;Bologna;Città metropolitana;08;Emilia-Romagna;statuto ordinario;Nord-est;0;G467;44.64;11.18;114.36"})
        Assert.True(New CsvToXmlConverter().ConvertCsvToXml(csv, xml))
        Dim comuni As New CLSComuni(xml)

        ' Name search ignores case: lowercase "san giovanni" finds both San Giovanni towns,
        ' Rotondo first, and leaves out Roma.
        Assert.Equal({"San Giovanni Rotondo", "San Giovanni in Persiceto"}, comuni.CercaPerNome("san giovanni").Select(Function(c) c.Nome))
        Assert.Equal("00118", Assert.Single(comuni.CercaPerNome("ROMA")).Cap)
        ' No match gives an empty sequence rather than Nothing, while an unknown postal code below
        ' gives Nothing.
        Assert.Empty(comuni.CercaPerNome("Atlantide"))
        Assert.Equal("Emilia-Romagna", comuni.CercaPerCap("40017").DenominazioneRegione)
        Assert.Null(comuni.CercaPerCap("99999"))
        File.Delete(csv)
        File.Delete(xml)
    End Sub

    ''' <summary>
    ''' A name typed in the search that matches nothing is answered with the message; of two
    ''' municipalities with one postal code, the one chosen is shown; with no data file and no
    ''' download, the error is told.
    ''' </summary>
    <Fact>
    Public Sub RicercaSenzaRisultatiDiceNessunComuneTrovatoEMostraQuelloScelto()
        ' The search reads the data beside the running program, here the test host.
        Dim dati = Path.Combine(Application.StartupPath, "data", "comuni.xml")
        ' CreateDirectory does nothing when the folder exists, and Copy with True overwrites any
        ' earlier comuni.xml, so each run starts from the copy in the test's base directory.
        Directory.CreateDirectory(Path.GetDirectoryName(dati))
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "comuni.xml"), dati, True)
        Dim uscita As New StringWriter
        Dim console = System.Console.Out
        ' Output is captured so the no-result message can be checked after the search ends.
        System.Console.SetOut(uscita)
        ' Keys are arranged before construction because the assertion right after the constructor
        ' shows that building MenuComune runs the whole search: a name matching nothing, then
        ' Return on the TalteLor window.
        Tastiera.DopoFinestra(Of garvato.Campi)("type Atlantide", "key Return")
        Tastiera.DopoFinestra(Of garvato.TalteLor)("key Return")
        Try
            Dim ricerca As New MenuComune
        Finally
            System.Console.SetOut(console)
        End Try
        Assert.Contains("Nessun comune trovato. Premere un tasto per continuare", uscita.ToString())

        Dim csv = Path.GetTempFileName()
        File.WriteAllLines(csv, {
            "Codice Istat;Denominazione altra;Denominazione;Altra;CAP;Sigla;Provincia;Tipo provincia;Codice regione;Regione;Tipo regione;Ripartizione;Capoluogo;Belfiore;Lat;Lon;Superficie",
            "001001;Borgo Alto;Borgo Alto;;10010;TO;Torino;Città metropolitana;01;Piemonte;statuto ordinario;Nord-ovest;0;A001;45.1;7.1;10",
            "001002;Borgo Basso;Borgo Basso;;10010;TO;Torino;Città metropolitana;01;Piemonte;statuto ordinario;Nord-ovest;0;A002;45.2;7.2;12"})
        ' Converting straight onto the startup copy makes the search data two towns sharing postal
        ' code 10010.
        Assert.True(New CsvToXmlConverter().ConvertCsvToXml(csv, dati))
        Tastiera.DopoFinestra(Of garvato.Campi)("type Borgo", "key Return")
        Dim cerca As New MenuComune
        Dim elenco = Application.OpenForms.OfType(Of garvato.WGMenuLista)().Last()
        ' Choosing the second entry, not the first one with the same code, must open details for
        ' Borgo Basso.
        Tastiera.Apri(elenco, "Borgo Basso")
        Dim dettagli = Application.OpenForms.OfType(Of garvato.WGMenuLista)().Last()
        Assert.Contains("Nome: Borgo Basso", Tastiera.Voci(dettagli))
        dettagli.Close()
        elenco.Close()

        ' With the data file gone, the search has to fetch it; one error message and no file
        ' written are expected.
        File.Delete(dati)
        Dim avvisi = Tastiera.MessaggiDurante(Sub()
                                                  Dim scaricare As New MenuComune
                                                  ' Messages are collected until a TalteLor window is
                                                  ' visible, which is when the error has been shown.
                                                  Attendi(Function() Application.OpenForms.OfType(Of garvato.TalteLor)().Any(Function(f) f.Visible))
                                              End Sub)
        Assert.StartsWith("Si è verificato un'errore", Assert.Single(avvisi))
        Assert.False(File.Exists(dati))
        File.Delete(csv)
    End Sub
End Class
