Imports System.Net
Imports System.IO
Imports System.Diagnostics
Public Class sintesivocale
    Private WriteLog As New Logger
    ''' <summary>
    ''' Shared single instance handed out by GetInstance; the private constructor means callers must
    ''' go through GetInstance to get one.
    ''' </summary>
    Private Shared instance As sintesivocale
    Dim speak As Output
    ''' <summary>
    ''' Takes the Output instance, then makes sure nvdaControllerClient.dll sits in the
    ''' application's base directory, downloading it there when absent; any download exception is
    ''' caught and the constructor goes on.
    ''' </summary>
    Private Sub New()
        speak = Output.GetInstance
        Dim nomedll As String = "nvdaControllerClient.dll"
        Dim percorsodll As String = System.AppDomain.CurrentDomain.BaseDirectory
        Dim combinapercorso As String = Path.Combine(percorsodll, nomedll)
        Dim url As String = "https://www.speechcontrols.example/files/" + nomedll
        ' The download runs only when the file is missing, so an existing copy is never replaced.
        If File.Exists(combinapercorso) = False Then
            Try
            Using webClient As New WebClient()
                webClient.DownloadFile(url, combinapercorso)
            End Using
            Catch ex As Exception

            End Try

        End If
    End Sub
    Public Shared Function GetInstance() As sintesivocale
        ' The instance is created on first call; once it exists, every later call returns that
        ' same object, so the constructor's file check runs again only if an earlier construction
        ' threw.
        If instance Is Nothing Then
            instance = New sintesivocale
        End If
        Return instance
    End Function
    Public Sub stoppavoce()

        Try
            speak.StopSpeaking()
        Catch ex As Exception
            ' With a debugger attached the exception is rethrown unchanged; otherwise it is logged
            ' with its stack trace, shown in a TalteLor message, and the application exits.
            If System.Diagnostics.Debugger.IsAttached Then
                Throw
            End If
            WriteLog.ScriviLog(ex.Message + ex.StackTrace)
            Dim messaggio As New TalteLor(False)
            messaggio.Messaggio("Si è verificato un'errore: " & ex.Message & ex.StackTrace)
            messaggio.Show()
            ' DoEvents lets the just-shown message be processed before Application.Exit ends the
            ' application.
            Application.DoEvents()
            Application.Exit()

        End Try

    End Sub
    Public Sub LeggiTesto(ByVal testo As String)
        Try

            speak.Speak(testo)
        Catch ex As Exception
            If System.Diagnostics.Debugger.IsAttached Then
                Throw
            End If
            WriteLog.ScriviLog(ex.Message + ex.StackTrace)
            Dim messaggio As New TalteLor(False)
            ' Unlike stoppavoce, the shown message leaves out the stack trace, though the log
            ' still records it.
            messaggio.Messaggio("Si è verificato un'errore: " & ex.Message)
            messaggio.Show()
            Application.DoEvents()
            Application.Exit()

        End Try

    End Sub
    Public Sub leggiparola(ByVal testo As String)
        Try

            speak.Speak(testo)
        Catch ex As Exception
            If System.Diagnostics.Debugger.IsAttached Then
                Throw
            End If
            WriteLog.ScriviLog(ex.Message + ex.StackTrace)
            Dim messaggio As New TalteLor(False)
            messaggio.Messaggio("Si è verificato un'errore: " & ex.Message)
            messaggio.Show()
            Application.DoEvents()
            Application.Exit()
        End Try
    End Sub
    Public Sub LeggiCarattere(ByVal carattere As String)
        Try
            speak.Speak(carattere)
        Catch ex As Exception
            If System.Diagnostics.Debugger.IsAttached Then
                Throw
            End If
            WriteLog.ScriviLog(ex.Message + ex.StackTrace)
            Dim messaggio As New TalteLor(False)
            messaggio.Messaggio("Si è verificato un'errore: " & ex.Message)
            messaggio.Show()
            Application.DoEvents()
            Application.Exit()
        End Try
    End Sub
    ''' <summary>
    ''' Any exception from IsNvdaRunning yields False here instead of the exit path the other
    ''' methods take.
    ''' </summary>
    Public Function nvdarunning() As Boolean
        Dim attivo As Boolean
        Try
            attivo = speak.IsNvdaRunning()
        Catch ex As Exception
            attivo = False
        End Try
        Return attivo
    End Function

End Class
