' Watches the agenda in the background and shows modal warnings for appointments dated today. The
' constructor takes the shared CLSAgenda instance and starts a BackgroundWorker whose only job is
' to keep a 20-second System.Timers.Timer running until cancellation is requested. On each tick
' the future appointments are checked: inside the advance-notice window the seconds left are
' shown, and between start and end the appointment is reported as due. Both checks share
' appuntamentiNotificati, so an appointment already in that list is not announced again by either
' one.
Imports System.ComponentModel
Imports System.Timers

Public Class PreavvisoManager
    ''' <summary>
    ''' Cancellation is enabled; DoWork checks CancellationPending once a second and stops the timer
    ''' when cancellation is requested.
    ''' </summary>
    Private WithEvents worker As BackgroundWorker
    Private agenda As CLSAgenda

    Dim timer As Timer
    Private appuntamentiNotificati As New List(Of CLSAgenda.Appuntamento)

    Public Sub New()
        agenda = CLSAgenda.GetInstance()
        worker = New BackgroundWorker()
        worker.WorkerSupportsCancellation = True
        AddHandler worker.DoWork, AddressOf Worker_DoWork
        worker.RunWorkerAsync()
    End Sub

    Private Sub Worker_DoWork(sender As Object, e As DoWorkEventArgs)
        ' 20000 ms means a check every 20 seconds; Elapsed runs ControllaPreavvisi on a
        ' thread-pool thread, not inside the worker's loop.
        timer = New Timer(20000)
        AddHandler timer.Elapsed, AddressOf ControllaPreavvisi
        timer.Start()
        While Not worker.CancellationPending
            System.Threading.Thread.Sleep(1000)
        End While
        timer.Stop()
    End Sub

    Private Sub ControllaPreavvisi(sender As Object, e As ElapsedEventArgs)
        Dim appuntamenti As List(Of CLSAgenda.Appuntamento) = agenda.OttieniAppuntamentiFuturi()
        Dim dataCorrente As DateTime = DateTime.Now
        For Each appuntamento As CLSAgenda.Appuntamento In appuntamenti
            ' Only the date part is kept, so the time of day does not affect the today test.
            Dim dataAppuntamento As Date = DateTime.Parse(appuntamento.Data).Date

            ' Verifica se la data dell'appuntamento corrisponde alla data corrente
            If DateTime.Compare(dataAppuntamento, dataCorrente.Date) = 0 Then
                ' Parsing a string that holds only a time gives today's date at that time, so
                ' these values compare directly with Now.
                Dim ora_inizio As DateTime = DateTime.Parse(appuntamento.OraInizio)
                Dim ora_fine As DateTime = DateTime.Parse(appuntamento.OraFine)
                Dim intervalloPreavviso As TimeSpan = System.TimeSpan.FromMinutes(appuntamento.Preavviso)

                ' A zero notice skips the appointment entirely, including the due check below.
                If intervalloPreavviso = TimeSpan.Zero Then
                    Continue For ' Nessun preavviso richiesto
                End If

                ' Example: a start of 10:00 with Preavviso 15 opens the window at 9:45; a tick at
                ' 9:50 reports 600 seconds left, and a tick at 10:05 with an end of 11:00 reports
                ' the appointment as due.
                Dim dataInizioPreavviso As DateTime = ora_inizio - intervalloPreavviso

                If DateTime.Compare(dataCorrente, dataInizioPreavviso) < 0 Then
                    ' L'appuntamento è ancora lontano
                ElseIf DateTime.Compare(dataCorrente, dataInizioPreavviso) >= 0 AndAlso DateTime.Compare(dataCorrente, ora_inizio) < 0 Then
                    ' Siamo all'interno del periodo di preavviso
                    If Not appuntamentiNotificati.Contains(appuntamento) Then

                        InviaNotifica(appuntamento, (ora_inizio - dataCorrente).TotalSeconds)
                    End If
                ElseIf DateTime.Compare(dataCorrente, ora_inizio) >= 0 AndAlso DateTime.Compare(dataCorrente, ora_fine) < 0 Then
                    ' Dovrebbe cominciare
                    ' Siamo all'interno dell'intervallo
                    If Not appuntamentiNotificati.Contains(appuntamento) Then
                        SegnalaAppuntamentoScaduto(appuntamento)
                    End If
                End If
            End If
        Next
    End Sub


    Private Sub InviaNotifica(appuntamento As CLSAgenda.Appuntamento, secondiRimanenti As Double)
        If Not appuntamentiNotificati.Contains(appuntamento) Then
            ' Stopping the timer keeps new ticks from firing while the modal dialog waits, and the
            ' appointment is recorded before the timer restarts.
            timer.Stop()
            Dim mex As New garvato.TalteLor
            mex.Messaggio("Attenzione: è in scadenza l'appuntamento " + appuntamento.Nome + ". La scadenza è fissata tra " & System.Math.Floor(secondiRimanenti) & " secondi")
            mex.ShowDialog()
            appuntamentiNotificati.Add(appuntamento)
            timer.Start()
        End If

    End Sub

    Private Sub SegnalaAppuntamentoScaduto(appuntamento As CLSAgenda.Appuntamento)
        If Not appuntamentiNotificati.Contains(appuntamento) Then
            ' Same pattern as InviaNotifica: the timer is paused during the dialog, and adding the
            ' appointment to the list prevents a repeat message.
            timer.Stop()
            Dim mex As New garvato.TalteLor
            mex.Messaggio("L'appuntamento " + appuntamento.Nome + " è scaduto")
            mex.ShowDialog()
            appuntamentiNotificati.Add(appuntamento)
            timer.Start()
        End If

    End Sub


End Class
