Imports System.Net
Imports garvato
Imports SynoTor.editor

Module iniziale
    <STAThread>
    Public Sub main()
        ' Missing libraries are fetched into the executable's folder before anything else uses
        ' them. A file already present is not downloaded again here; an existing garvato.dll is
        ' instead compared with the server copy by the menuiniziale constructor.
        Dim controlDllPath As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "garvato.dll")
        Dim urldllcontrol As String = "https://downloads.example/app/garvato.dll"
        Dim mediadllPath As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "WGMediaPlayer.dll")
        Dim urlmediacontrol As String = "https://downloads.example/app/WGMediaPlayer.dll"

        ' Network failures are swallowed so startup continues offline. Other exceptions, such as
        ' an unwritable folder, are not caught here.
        Try
            If Not IO.File.Exists(controlDllPath) Then
                Using client As New WebClient()
                    client.DownloadFile(urldllcontrol, controlDllPath)
                End Using
            End If

            If Not IO.File.Exists(mediadllPath) Then
                Using client As New WebClient()
                    client.DownloadFile(urlmediacontrol, mediadllPath)
                End Using
            End If
        Catch ex As WebException
        End Try

        Dim chore As New WGChore()
        ' The shortcut is named after the executable without its extension, so renaming the exe
        ' leads to a new shortcut on the next start. An existing shortcut is left untouched.
        Dim nomeProgramma As String = IO.Path.GetFileNameWithoutExtension(Application.ExecutablePath)
        Dim nomeCollegamento As String = nomeProgramma & ".lnk"
        Dim cartellaDesktop As String = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
        Dim percorsoCollegamento As String = IO.Path.Combine(cartellaDesktop, nomeCollegamento)
        If Not IO.File.Exists(percorsoCollegamento) Then
            ' Uses the Windows Script Host COM object to describe the .lnk. Save is what writes it
            ' to disk.
            Dim wsh As New IWshRuntimeLibrary.WshShell
            Dim collegamento As IWshRuntimeLibrary.IWshShortcut = CType(wsh.CreateShortcut(percorsoCollegamento), IWshRuntimeLibrary.IWshShortcut)
            collegamento.TargetPath = Application.ExecutablePath
            collegamento.WorkingDirectory = Application.StartupPath
            collegamento.Description = "Collegamento a " & nomeProgramma
            collegamento.Save()
        End If
        ' The constructor ends by calling avvia, which blocks in Application.Run, so main returns
        ' only after the menu's message loop ends.
        Dim initial As New menuiniziale
    End Sub
    ''' <summary>
    ''' Checks for updates when constructed, then builds the top-level WGMenu and routes each entry
    ''' to a handler that opens one feature.
    ''' </summary>
    Public Class menuiniziale
        Private WithEvents domanda As garvato.WGDomanda

        Private WithEvents preavvisi As PreavvisoManager

        Dim menu As WGMenu


        ''' <summary>
        ''' The update check runs only when connessione reports a connection. In both branches
        ''' avvia() is called last, with its default argument.
        ''' </summary>
        Sub New()
            preavvisi = New PreavvisoManager()
            Dim conn As New connessione
            If conn.VerificaConnessione = True Then
                Dim appPath As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "garvato.dll")
                ' When SYNOTOR_AGGIORNAMENTI is set, it replaces the download base URL. If(...)
                ' falls back to the default only when the variable is unset, and the file name is
                ' appended directly, so the value needs a trailing slash.
                Dim dllurl As String = If(Environment.GetEnvironmentVariable("SYNOTOR_AGGIORNAMENTI"), "https://downloads.example/app/") & "garvato.dll"
                Dim updaterPath As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "WGUpdater.exe")
                Dim updaterurl As String = If(Environment.GetEnvironmentVariable("SYNOTOR_AGGIORNAMENTI"), "https://downloads.example/app/") & "WGUpdater.exe"
                ' Any WebException stops the remaining checks but not startup. This includes the
                ' one thrown below for 404 or 500 responses.
                Try
                    Dim request As HttpWebRequest = WebRequest.Create(dllurl)
                    ' A HEAD request returns only headers, which is enough to read Last-Modified
                    ' without downloading the file.
                    request.Method = "HEAD"

                    Using response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
                        If response.StatusCode = HttpStatusCode.InternalServerError OrElse response.StatusCode = HttpStatusCode.NotFound Then
                            Throw New WebException("Errore sul server, riprovare più tardi.")
                        End If

                        ' An update is offered only when the server's Last-Modified is later than
                        ' the local file's last write time.
                        Dim dataserver As DateTime = response.LastModified
                        Dim datalocale As DateTime = IO.File.GetLastWriteTime(appPath)

                        If dataserver > datalocale Then
                            ' The user's answer is handled in risposta through the rispostadomanda
                            ' event, not here.
                            domanda = New WGDomanda
                            domanda.avvia("è disponibile un nuovo aggiornamento di SynoTor, vuoi scaricarlo e" &
                                      " installarlo adesso?", False)
                        End If
                    End Using

                    request = WebRequest.Create(updaterurl)
                    request.Method = "HEAD"
                    Using response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
                        If response.StatusCode = HttpStatusCode.InternalServerError OrElse response.StatusCode = HttpStatusCode.NotFound Then
                            Throw New WebException("Errore sul server, riprovare più tardi.")
                        End If

                        Dim dataserver As DateTime = response.LastModified
                        Dim datalocale As DateTime = IO.File.GetLastWriteTime(updaterPath)

                        ' The updater is replaced without asking whenever the server copy is
                        ' newer. If WGUpdater.exe is missing, GetLastWriteTime returns a sentinel
                        ' earlier than any real time, so the file is downloaded.
                        If dataserver > datalocale Then
                            Using client As New WebClient()
                                client.DownloadFile(updaterurl, updaterPath)
                            End Using
                        End If
                    End Using
                Catch ex As WebException
                End Try
                avvia()
            Else
                avvia()
            End If

        End Sub

        ''' <summary>
        ''' With True, only menu.avvia is called. With the default False, Application.Run(menu) also
        ''' starts a message loop and blocks until the menu form closes.
        ''' </summary>
        Public Sub avvia(Optional ByVal finestraapparsa As Boolean = False)

            ' The menu object is created once and reused, so the entries below are added to that
            ' same instance on every call.
            If menu Is Nothing Then
                menu = New WGMenu()
            End If
            menu.aggiungi("Editor", AddressOf testi)
            menu.aggiungi("Gestione file", AddressOf gestionefile)
            menu.aggiungi("Dati personali", AddressOf organizer)
            menu.aggiungi("Web", AddressOf web)
            menu.aggiungi("Consulta data e ora attuali", AddressOf orario)
            menu.aggiungi("Ricerca informazioni comune", AddressOf dbcomuni)
            menu.aggiungi("Media player", AddressOf mediaplayer)
            If finestraapparsa = True Then
                menu.avvia("Menù iniziale")
            Else
                ' If the menu is already disposed when Application.Run is reached, the
                ' ObjectDisposedException is swallowed and avvia returns quietly.
                Try

                    menu.avvia("Menù iniziale")
                    Application.Run(menu)
                Catch ex As ObjectDisposedException
                End Try

            End If

        End Sub
        ''' <summary>
        ''' Constructing the feature object is the whole action here; no method is called on it
        ''' afterwards.
        ''' </summary>
        Private Sub mediaplayer()
            Dim _player As New MediaPlayer
        End Sub
        Private Sub dbcomuni()
            Dim _menucomuni As New MenuComune()
        End Sub
        ''' <summary>
        ''' Opens a nested WGMenu whose entries dispatch to agenda, note and riservato in this
        ''' class.
        ''' </summary>
        Private Sub organizer()
            Dim menudatipersonali As New garvato.WGMenu
            menudatipersonali.aggiungi("Agenda", AddressOf agenda)
            menudatipersonali.aggiungi("note", AddressOf note)
            menudatipersonali.aggiungi("Dati riservati", AddressOf riservato)
            menudatipersonali.avvia("Menù dati personali")

        End Sub
        Private Sub riservato()
            Dim _riservato As New MenuRiservato
        End Sub
        Private Sub note()
            Dim _note As New MenuNote
        End Sub
        Private Sub testi()
            Dim apripadword As New editor
            apripadword.avvia("", "")
        End Sub
        Private Sub gestionefile()
            Dim gestore As New FileManager
        End Sub
        ''' <summary>
        ''' Unlike most handlers here, this one calls avvia on the object after constructing it.
        ''' </summary>
        Private Sub agenda()
            Dim _agenda As New MenuAgenda
            _agenda.avvia()
        End Sub


        ''' <summary>
        ''' Opens a nested WGMenu whose two entries dispatch to wikipediaevent and quotidiano.
        ''' </summary>
        Private Sub web()
            Dim Menuweb As New garvato.WGMenu
            Menuweb.aggiungi("Wikipedia", AddressOf wikipediaevent)
            Menuweb.aggiungi("Quotidiani Online", AddressOf quotidiano)
            Menuweb.avvia("Menu web")
        End Sub
        Private Sub quotidiano()
            Dim _quotidiano As New MenuQuotidiani
        End Sub

        Private Sub wikipediaevent()
            Dim _wiki As New MenuWikipedia
        End Sub

        Private Sub orario()
            ' Joins the two helper results into one Italian sentence and shows it in a TalteLor
            ' window, passing False to its constructor.
            Dim lettore As New TalteLor(False)
            lettore.Messaggio("Oggi è il " & OttieniData() & " e sono le " _
                              & "ore: " & OttieniOrarioCorrente())
            lettore.Show()
        End Sub
        Private Function OttieniData() As String

            Dim dataAttuale As Date = Date.Now
            ' dd-MM-yyyy gives a zero-padded day and month and a four-digit year, separated by
            ' hyphens.
            Return dataAttuale.ToString("dd-MM-yyyy")
        End Function
        Private Function OttieniOrarioCorrente() As String

            Dim orarioAttuale As DateTime = DateTime.Now
            ' HH is the 24-hour clock, so a quarter past two in the afternoon reads 14:15.
            Return orarioAttuale.ToString("HH:mm")
        End Function
        ''' <summary>
        ''' Shows the given appointment text in a TalteLor window. appuntamentoscaduto below does
        ''' exactly the same.
        ''' </summary>
        Private Sub appuntamentoinscadenza(ByVal appu As String)
            Dim lettore As New TalteLor(False)
            lettore.Messaggio(appu)
            lettore.Show()
        End Sub
        Private Sub appuntamentoscaduto(ByVal appu As String)
            Dim lettore As New TalteLor(False)
            lettore.Messaggio(appu)
            lettore.Show()
        End Sub
        ''' <summary>
        ''' On Yes, shows a modal notice, starts WGUpdater.exe from the program folder, processes
        ''' pending window messages with DoEvents and then exits the application. Any other answer
        ''' reopens the menu through avvia(True), which does not start another Application.Run loop.
        ''' </summary>
        Private Sub risposta(rispostadom As DialogResult) Handles domanda.rispostadomanda
            If rispostadom = DialogResult.Yes Then
                Dim msg As New TalteLor(False)
                msg.Messaggio("Sta per iniziare l'aggiornamento del programma")
                msg.ShowDialog()

                Process.Start(Application.StartupPath & "\WGUpdater.exe")
                Application.DoEvents()
                Application.Exit()
            Else
                avvia(True)

            End If
        End Sub

    End Class

End Module
