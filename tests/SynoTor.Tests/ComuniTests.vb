Imports System.IO

Public Class ComuniTests
    <Fact>
    Public Sub CsvDiventaXmlCheLaRicercaLegge()
        Dim csv = Path.GetTempFileName()
        Dim xml = csv & ".xml"
        File.WriteAllLines(csv, {
            "Codice Istat;Denominazione altra;Denominazione;Altra;CAP;Sigla;Provincia;Tipo provincia;Codice regione;Regione;Tipo regione;Ripartizione;Capoluogo;Belfiore;Lat;Lon;Superficie",
            "058091;Roma;Roma;;00118;RM;Roma;Città metropolitana;12;Lazio;statuto ordinario;Centro;1;H501;41.89;12.48;1287.36",
            "071046;San Giovanni Rotondo;San Giovanni Rotondo;;71013;FG;Foggia;Provincia;16;Puglia;statuto ordinario;Sud;0;H926;41.70;15.72;261.91",
            "037053;San Giovanni in Persiceto;San Giovanni in Persiceto;;40017;BO;Bologna;Città metropolitana;08;Emilia-Romagna;statuto ordinario;Nord-est;0;G467;44.64;11.18;114.36"})
        Assert.True(New CsvToXmlConverter().ConvertCsvToXml(csv, xml))
        Dim comuni As New CLSComuni(xml)

        Assert.Equal({"San Giovanni Rotondo", "San Giovanni in Persiceto"}, comuni.CercaPerNome("san giovanni").Select(Function(c) c.Nome))
        Assert.Equal("00118", Assert.Single(comuni.CercaPerNome("ROMA")).Cap)
        Assert.Empty(comuni.CercaPerNome("Atlantide"))
        Assert.Equal("Emilia-Romagna", comuni.CercaPerCap("40017").DenominazioneRegione)
        Assert.Null(comuni.CercaPerCap("99999"))
        File.Delete(csv)
        File.Delete(xml)
    End Sub

    ''' <summary>
    ''' A name typed in the search that matches nothing is answered with the message.
    ''' </summary>
    <Fact>
    Public Sub RicercaSenzaRisultatiDiceNessunComuneTrovato()
        Dim dati = Path.Combine(Application.StartupPath, "data", "comuni.xml")
        Dim copiato = Not File.Exists(dati)
        If copiato Then
            Directory.CreateDirectory(Path.GetDirectoryName(dati))
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "comuni.xml"), dati)
        End If
        Dim uscita As New StringWriter
        Dim console = System.Console.Out
        System.Console.SetOut(uscita)
        Tastiera.DopoFinestra(Of garvato.Campi)("type Atlantide", "key Return")
        Tastiera.DopoFinestra(Of garvato.TalteLor)("key Return")
        Try
            Dim ricerca As New MenuComune
        Finally
            System.Console.SetOut(console)
            If copiato Then File.Delete(dati)
        End Try
        Assert.Contains("Nessun comune trovato. Premere un tasto per continuare", uscita.ToString())
    End Sub
End Class
