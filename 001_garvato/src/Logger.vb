Imports System.IO
Imports System.Globalization


Public Class Logger
    Private ReadOnly logDirectory As String
    Private ReadOnly logFilePath As String

    Dim risultatoverifica As Boolean

    Public Sub New()
        logDirectory = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "synotor\log")
        logFilePath = Path.Combine(logDirectory, $"{DateTime.Now:yyyy-MM-dd}.txt")
        risultatoverifica = VerificaPermessiScrittura()

        If risultatoverifica = True Then
            GestisciLog()
        End If


    End Sub

    Private Function VerificaPermessiScrittura() As Boolean

        Try
            If Not Directory.Exists(logDirectory) Then
                Directory.CreateDirectory(logDirectory)
            End If

            ' The check writes and deletes a file of its own, so today's log is kept.
            Dim fileVerifica As String = Path.Combine(logDirectory, "verifica.tmp")
            Using writer As New StreamWriter(fileVerifica, True)
                writer.WriteLine("Test di permessi di scrittura - " & DateTime.Now)
            End Using

            File.Delete(fileVerifica)

            Return True

        Catch ex As UnauthorizedAccessException
            If Debugger.IsAttached Then : Throw : End If
            Dim msg As New TalteLor(False)
            msg.Messaggio("Si è verificato un'errore: " & ex.Message & ex.StackTrace)
            msg.Show()
            Application.DoEvents()
            Application.Exit()

            Return False


        Catch ex As Exception
            If Debugger.IsAttached Then : Throw : End If
            Dim msg As New TalteLor(False)
            msg.Messaggio("Si è verificato un'errore: " & ex.Message & ex.StackTrace)
            msg.Show()
            Application.DoEvents()
            Application.Exit()


        End Try

    End Function

    Public Sub ScriviLog(ByVal messaggio As String)

        Try

            If risultatoverifica = True Then


                If Not MessaggioEsiste(messaggio) Then
                    Using writer As New StreamWriter(logFilePath, True)
                        writer.WriteLine($"{DateTime.Now}: {messaggio}")
                    End Using
                End If

            End If

        Catch ex As Exception
            If Debugger.IsAttached Then : Throw : End If
            Dim msg As New TalteLor(False)
            msg.Messaggio("Si è verificato un'errore: " & ex.Message & ex.StackTrace)
            msg.Show()
            Application.DoEvents()
            Application.Exit()

        End Try


    End Sub

    Private Function MessaggioEsiste(ByVal messaggio As String) As Boolean
        If File.Exists(logFilePath) Then
            Dim lines As String() = File.ReadAllLines(logFilePath)

            For Each line As String In lines
                ' The timestamp has colons of its own; the message follows the first ": ".
                Dim parts As String() = line.Split(New String() {": "}, 2, StringSplitOptions.None)

                If parts.Length > 1 AndAlso parts(1).Trim() = messaggio Then
                    Dim timestamp As DateTime = DateTime.Parse(parts(0).Trim())

                    If (DateTime.Now - timestamp).TotalSeconds <= 5 Then
                        Return True ' Il messaggio è stato rilevato entro 5 secondi
                    End If
                End If
            Next
        End If

        Return False
    End Function

    Private Sub GestisciLog()

        Dim dataYesterday = Date.Now.AddDays(-1)

        Dim yesterdayDateStr As String = dataYesterday.ToString("yyyy-MM-dd")
        Dim precedentlog As String = Path.Combine(logDirectory, $"{yesterdayDateStr}.txt")

        If File.Exists(precedentlog) Then


            Dim previouslogdir = Path.Combine(logDirectory, "log precedenti", $"{dataYesterday.Year}-W{CultureInfo.InvariantCulture.Calendar.GetWeekOfYear(dataYesterday, CalendarWeekRule.FirstDay, DayOfWeek.Monday)}")

            ' Crea la directory della settimana se non esiste già
            If Not Directory.Exists(previouslogdir) Then
                Directory.CreateDirectory(previouslogdir)
            End If

            ' Sposta il file precedente nella directory della settimana corrispondente. A log of
            ' yesterday written again after it was moved, by a program left running past
            ' midnight, is added to the one moved before.
            Dim archiviato As String = Path.Combine(previouslogdir, $"{yesterdayDateStr}.txt")
            If File.Exists(archiviato) Then
                File.AppendAllText(archiviato, File.ReadAllText(precedentlog))
                File.Delete(precedentlog)
            Else
                File.Move(precedentlog, archiviato)
            End If

        End If

        ' Otteniamo la lista dei file di log nella directory principale
        Dim logFiles As String() = Directory.GetFiles(logDirectory, "*.txt")

        For Each logFile As String In logFiles
            ' Leggi la data dal nome del file
            Dim logFileDate As DateTime = DateTime.Parse(Path.GetFileNameWithoutExtension(logFile))

            ' Se il file di log ha più di 30 giorni, eliminalo
            If (DateTime.Now - logFileDate).TotalDays > 30 Then
                File.Delete(logFile)
            End If
        Next

    End Sub
End Class
