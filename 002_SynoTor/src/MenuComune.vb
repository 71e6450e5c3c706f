' Looks up Italian municipalities by name in a local XML file and shows the details of the chosen
' one. Creating the object starts avvia, which prepares the data folder, downloads the file when
' absent and then opens a one-field search form. ricercacomune searches the typed name and either
' shows a pick list or, for a single match, the details straight away. The list and detail menus
' are kept in fields so their Esc handlers can close them.
Imports System.Net

Public Class MenuComune
    Private databasecom As CLSComuni
    Private menulista As GarvaTo.WGMenuLista
    Private campi As GarvaTo.Campi
    Private elencocomuni As GarvaTo.WGMenuLista
    Sub New()
        ' The returned Task is not awaited, so the constructor can return while a download is
        ' still running; the search form opens only after that step.
        avvia()
    End Sub
    Private Sub visualizza(ByVal codice As String)
        ' A Nothing result still opens the detail list, empty, after the not-found message.
        Dim com As Comune = databasecom.VisualizzaDettaglio(codice)
        menulista = New GarvaTo.WGMenuLista()
        menulista.ImpostaTitolo("Dettagli Comune")
        menulista.multiselezioneconsentita = False
        menulista.inviononconsentito = True
        If com IsNot Nothing Then
            menulista.AggiungiElemento("Nome: " & com.DenominazioneIta, "")
            menulista.AggiungiElemento("Codice fiscale: " & com.CodiceIstat, "")
            menulista.AggiungiElemento("CAP: " & com.Cap, "")
            menulista.AggiungiElemento("Provincia: " & com.SiglaProvincia, "")
            menulista.AggiungiElemento("Regione: " & com.DenominazioneRegione, "")
            menulista.AggiungiElemento("Capoluogo" & com.FlagCapoluogo, "")
            menulista.AggiungiElemento("Superficie: " & com.SuperficieKmq & " km²", "")
        Else
            Dim mess As New GarvaTo.TalteLor(False)
            mess.Messaggio("Comune non trovato")
            mess.ShowDialog()
        End If
        AddHandler menulista.escpremuto, AddressOf chiudilista
        menulista.avvia(False)
    End Sub
    Private Sub chiudilista()
        menulista.abbandona()
    End Sub
    Private Sub chiudilistacomuni()
        elencocomuni.abbandona()
    End Sub
    Private Async Function avvia() As Task
        ' The data folder sits beside the executable and is created on first run.
        Dim data As String = IO.Path.Combine(Application.StartupPath, "data")
        If Not IO.Directory.Exists(data) Then
            IO.Directory.CreateDirectory(data)
        End If
        Dim file As String = IO.Path.Combine(data, "comuni.xml")
        ' CLSComuni gets the path before the file is sure to exist; it is queried only after the
        ' download step.
        databasecom = New CLSComuni(file)
        ' The file is downloaded only when missing. An existing copy is used as it is. A failed
        ' download is told, as nothing awaits this task to see it, and the empty file it leaves is
        ' removed, so the next search downloads again.
        If Not IO.File.Exists(file) Then
            Try
                Using web As New WebClient()
                    Await web.DownloadFileTaskAsync(New Uri("https://downloads.example/data/comuni.xml"), file)
                End Using
            Catch ex As WebException
                IO.File.Delete(file)
                Dim mess As New GarvaTo.TalteLor(False)
                mess.Messaggio("Si è verificato un'errore: " & ex.Message)
                mess.ShowDialog()
                Return
            End Try
        End If
        campi = New GarvaTo.Campi()
        campi.Aggiungi("Inserisci nome del comune", "c.comune", True, False, "")
        AddHandler campi.Fine, AddressOf ricercacomune
        campi.avvia()
    End Function
    ''' <summary>
    ''' The typed name is read before Dispose. Each result row shows Nome and carries the ISTAT code,
    ''' which is later passed to visualizza.
    ''' </summary>
    Private Async Sub ricercacomune()
        Try
            ' The typed name is copied out before Dispose, as the form is not read again.
            Dim nome As String = campi.RecuperaValore("c.comune")
            campi.Dispose()
            Dim elenco As List(Of ComuneElenco) = databasecom.CercaPerNome(nome)
            If elenco.Count > 0 Then
                ' One match skips the pick list; with two or more, the ISTAT code of the chosen
                ' row goes to visualizza.
                If elenco.Count > 1 Then
                    elencocomuni = New GarvaTo.WGMenuLista
                    elencocomuni.ImpostaTitolo("Elenco Comuni")
                    elencocomuni.multiselezioneconsentita = False
                    For Each elemento In elenco
                        elencocomuni.AggiungiElemento(elemento.Nome, elemento.CodiceIstat)
                    Next
                    AddHandler elencocomuni.escpremuto, AddressOf chiudilistacomuni
                    AddHandler elencocomuni.ElementoSelezionato, AddressOf visualizzaDettaglio
                    elencocomuni.avvia(False)
                Else
                    Dim codice As String = elenco.Item(0).CodiceIstat
                    visualizza(codice)
                End If
            Else
                Dim mess As New GarvaTo.TalteLor(False)
                mess.Messaggio("Nessun comune trovato")
                mess.ShowDialog()
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    Private Async Sub visualizzaDettaglio()
        ' The code is read from the list's current selection rather than from the event.
        Dim codice As String = elencocomuni.OttieniElemento()
        visualizza(codice)
    End Sub
End Class
