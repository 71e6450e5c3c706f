' Presents a keyboard-driven file and folder picker built on a WGMenuLista, starting either from
' the list of ready drives or from a given folder. Avvia routes list events to CartellaSuccessiva,
' which works on the picked entry. On a folder it pushes the current state onto history and asks
' through a WGMenuId whether to open or choose it. On a file with an allowed extension it updates
' selectedPaths and raises selezioneterminata. Esc pops history through CartellaPrecedente, and
' currentDirectory and history are shared by every navigation step. Most methods that fail outside
' a debugger log the error, show it in a TalteLor box and end the application.
Imports System.IO

Public Class WGFileDialog

    ''' <summary>
    ''' Raised after each accepted file pick, carrying the whole selectedPaths list rather than just
    ''' the new path.
    ''' </summary>
    Public Event selezioneterminata(elementi As List(Of String))
    ''' <summary>
    ''' Raised with one path, either the current list element from selezionati or a folder chosen
    ''' through the folder menu.
    ''' </summary>
    Public Event singolaselezione(elemento As String)


    Private percorso As String
    ''' <summary>
    ''' Created up front so that the first Dispose in CartellaSuccessiva has an object to act on.
    ''' </summary>
    Private menucartella As New WGMenuId
    Private lista As New WGMenuLista()
    Private currentDirectory As String
    Private fileecartelle As New List(Of String)()
    Private drive As List(Of String)
    ''' <summary>
    ''' Used as a stack: the last entry is the state Esc returns to, and the entry "sceltadisco"
    ''' stands for the drive list.
    ''' </summary>
    Private history As New List(Of NavigazioneStato)()
    Private WithEvents campo As WGCampo

    Private writelog As Logger = New Logger()
    ''' <summary>
    ''' Entries are matched exactly against FileInfo.Extension and Path.GetExtension, which include
    ''' the leading dot, so ".pdf" matches "a.pdf" but not "b.PDF"; while the list is empty no files
    ''' are shown and file picks are ignored.
    ''' </summary>
    Public allowedExtensions As New List(Of String)()
    Dim menuchiuso As Boolean = False
    ''' <summary>
    ''' One history entry: the folder to reload and the list index to select again after going back.
    ''' </summary>
    Private Class NavigazioneStato
        Public Property Directory As String
        Public Property IndiceSelezionato As Integer

        Public Sub New(directory As String, indiceSelezionato As Integer)
            Me.Directory = directory
            Me.IndiceSelezionato = indiceSelezionato
        End Sub
    End Class


    ' Lista dei percorsi selezionati
    Private selectedPaths As New List(Of String)()

    ' Indicatore di selezione multipla
    Public Property MultiselezioneConsentita As Boolean = False


    ''' <summary>
    ''' Adds the extension only once; extensions added after a folder is on screen show up from the
    ''' next load of a folder.
    ''' </summary>
    Public Sub AggiungiEstensione(extension As String)

        Try
            If Not allowedExtensions.Contains(extension) Then
                allowedExtensions.Add(extension)
            End If
        Catch ex As Exception
            ' Under a debugger the exception is rethrown; otherwise it is logged, shown and the
            ' application exits, the same pattern used in the other handlers.
            If Debugger.IsAttached Then Throw

            writelog.ScriviLog(ex.Message + ex.StackTrace)

            Dim messagebox As New TalteLor(False)
            messagebox.Messaggio("Si è verificato un'errore: " + ex.Message)
            messagebox.ShowDialog()


            Application.DoEvents()
            Application.Exit()
        End Try
    End Sub

    ''' <summary>
    ''' Wires the list events, fills the first page and only then opens the list dialog.
    ''' </summary>
    Public Sub Avvia(Optional directory As String = "")

        Try


            AddHandler lista.ElementoSelezionato, AddressOf Selezionato
            AddHandler lista.ElementiSelezionati, AddressOf selezionati

            AddHandler lista.escpremuto, AddressOf Navigazione

            ' In Visual Basic a Nothing string also compares equal to "", so Avvia(Nothing) opens
            ' the drive list too.
            If directory = "" Then
                sceltadrive()
            Else

                CaricaDirectory(directory)
            End If

            lista.avviaDialog()
        Catch ex As Exception
            If Debugger.IsAttached Then Throw

            writelog.ScriviLog(ex.Message + ex.StackTrace)

            Dim messagebox As New TalteLor(False)
            messagebox.Messaggio("Si è verificato un'errore: " + ex.Message)
            messagebox.ShowDialog()


            Application.DoEvents()
            Application.Exit()
        End Try

    End Sub

    ''' <summary>
    ''' Returns the field itself, so the caller sees later additions and any change the caller makes
    ''' reaches the dialog's own list.
    ''' </summary>
    Public Function Recupera() As List(Of String)
        Try
            Return selectedPaths
        Catch ex As Exception
            If Debugger.IsAttached Then Throw

            writelog.ScriviLog(ex.Message + ex.StackTrace)

            Dim messagebox As New TalteLor(False)
            messagebox.Messaggio("Si è verificato un'errore: " + ex.Message)
            messagebox.ShowDialog()


            Application.DoEvents()
            ' Application.Exit does not throw, so the function then ends and returns Nothing.
            Application.Exit()
        End Try
    End Function


    Private Sub sceltadrive()

        Try
            lista.pulisci()

            lista.ImpostaTitolo("Scelta risorsa")
            ' The drive list is always single-choice; the caller's MultiselezioneConsentita is
            ' applied only once a drive is entered.
            lista.multiselezioneconsentita = False
            Dim drives As DriveInfo() = DriveInfo.GetDrives()

            For Each drive As DriveInfo In drives
                ' Drives that are not ready, such as an empty removable drive, are left out of the
                ' list.
                If drive.IsReady Then

                    ' Each drive is added with its name and root path, the same pairing of name
                    ' and full path used for folders and files.
                    lista.AggiungiElemento(drive.Name, drive.RootDirectory.FullName)
                End If
            Next
        Catch ex As Exception
            If Debugger.IsAttached Then Throw

            writelog.ScriviLog(ex.Message + ex.StackTrace)

            Dim messagebox As New TalteLor(False)
            messagebox.Messaggio("Si è verificato un'errore: " + ex.Message)
            messagebox.ShowDialog()


            Application.DoEvents()
            Application.Exit()
        End Try

    End Sub


    Private Sub CaricaDirectory(directory As String)

        Try
            ' Set only on the first load; in later navigation currentDirectory is assigned before
            ' this call, so the title always follows it. Starting with Avvia("C:\Dati") gives the
            ' title "Cartella:  Dati", while a drive root such as "C:\" gives an empty name after
            ' the label.
            If currentDirectory = "" Then
                currentDirectory = directory
            End If


            lista.pulisci()

            lista.ImpostaTitolo("Cartella:  " + IO.Path.GetFileName(currentDirectory))

            ' Both helpers return an empty or partial array instead of throwing when the folder
            ' cannot be read.
            Dim directories As String() = GetAccessibleDirectories(directory)
            Dim files As String() = GetAccessibleFiles(directory)


            ' Sorting each array on its own keeps all folders ahead of all files, each group in
            ' alphabetical order.
            Array.Sort(directories)
            Array.Sort(files)


            For Each dir As String In directories

                ' An entry that fails here is just skipped so the rest of the folder still loads.
                Try

                    Dim di As New DirectoryInfo(dir)
                    lista.AggiungiElemento(di.Name, di.FullName)


                Catch ex As Exception
                End Try
            Next


            ' Files are listed only when a filter is set, so with no extensions the dialog lists
            ' folders only.
            If allowedExtensions IsNot Nothing AndAlso allowedExtensions.Count > 0 Then

                For Each file As String In files
                    Try
                        Dim fi As New FileInfo(file)
                        If allowedExtensions.Contains(fi.Extension) Then

                            lista.AggiungiElemento(fi.Name, fi.FullName)
                        End If

                    Catch ex As Exception
                    End Try
                Next
            End If


            ' The one option attached to each folder page lets the caller store the highlighted
            ' entry through Seleziona.
            lista.opzionipulisci()

            lista.aggiungiopzione("Seleziona voce corrente", AddressOf Seleziona)

        Catch ex As Exception
            If Debugger.IsAttached Then Throw

            writelog.ScriviLog(ex.Message + ex.StackTrace)

            Dim messagebox As New TalteLor(False)
            messagebox.Messaggio("Si è verificato un'errore: " + ex.Message)
            messagebox.ShowDialog()


            Application.DoEvents()
            Application.Exit()
        End Try

    End Sub

    Private Function GetAccessibleDirectories(directory As String) As String()

        Try
            Dim accessibleDirectories As New List(Of String)()

            Try
                ' If the folder itself cannot be listed, the outer catch swallows the error and an
                ' empty array is returned.
                Dim directoriesInDirectory As String() = IO.Directory.GetDirectories(directory)

                For Each dir As String In directoriesInDirectory
                    Try

                        Dim di As New DirectoryInfo(dir)
                        ' The subfolder list is read only to test access; a folder that throws
                        ' UnauthorizedAccessException or an I/O error is left out, and the loop
                        ' goes on with the next one.
                        Dim subDirectories As DirectoryInfo() = di.GetDirectories()
                        accessibleDirectories.Add(dir)

                    Catch ex As UnauthorizedAccessException
                        ' Ignora le directory senza accesso
                    Catch ex As IOException
                    End Try
                Next

            Catch ex As Exception
            End Try

            Return accessibleDirectories.ToArray()
        Catch ex As Exception
            If Debugger.IsAttached Then Throw

            writelog.ScriviLog(ex.Message + ex.StackTrace)

            Dim messagebox As New TalteLor(False)
            messagebox.Messaggio("Si è verificato un'errore: " + ex.Message)
            messagebox.ShowDialog()


            Application.DoEvents()
            Application.Exit()
        End Try

    End Function

    Private Function GetAccessibleFiles(directory As String) As String()

        Try
            Dim accessibleFiles As New List(Of String)()

            Try
                Dim filesInDirectory As String() = IO.Directory.GetFiles(directory)

                For Each file As String In filesInDirectory
                    Try

                        Dim fi As New FileInfo(file)
                        ' Reading Length tests access only. A file that raises
                        ' UnauthorizedAccessException is skipped, while any other error leaves the
                        ' loop through the outer catch and the files gathered so far are returned.
                        Dim size As Long = fi.Length
                        accessibleFiles.Add(file)

                    Catch ex As UnauthorizedAccessException
                        ' Ignora i file senza accesso
                    End Try
                Next

            Catch ex As Exception
            End Try

            Return accessibleFiles.ToArray()
        Catch ex As Exception
            If Debugger.IsAttached Then Throw

            writelog.ScriviLog(ex.Message + ex.StackTrace)

            Dim messagebox As New TalteLor(False)
            messagebox.Messaggio("Si è verificato un'errore: " + ex.Message)
            messagebox.ShowDialog()


            Application.DoEvents()
            Application.Exit()
        End Try

    End Function
    ''' <summary>
    ''' Handler for a single list pick; the picked value goes straight to CartellaSuccessiva.
    ''' </summary>
    Private Sub Selezionato(e As String)


        Try
            CartellaSuccessiva(e)
        Catch ex As Exception
            If Debugger.IsAttached Then Throw

            writelog.ScriviLog(ex.Message + ex.StackTrace)

            Dim messagebox As New TalteLor(False)
            messagebox.Messaggio("Si è verificato un'errore: " + ex.Message)
            messagebox.ShowDialog()


            Application.DoEvents()
            Application.Exit()
        End Try

    End Sub


    Private Sub CartellaSuccessiva(selectedPath As String)

        Try
            ' Drive roots are directories too, so picking a drive from the drive list also takes
            ' this branch.
            If My.Computer.FileSystem.DirectoryExists(selectedPath) Then
                ' Il percorso selezionato è una directory
                ' Passa al successivo caricamento della directory
                ' Aggiungi lo stato corrente allo storico

                If currentDirectory Is Nothing OrElse currentDirectory = "" Then

                    ' Leaving the drive list: a "sceltadisco" entry with index 0 is pushed so that
                    ' Esc returns to the drives, and the list switches to the caller's
                    ' multiselection setting.
                    lista.pulisci()
                    history.Add(New NavigazioneStato("sceltadisco", 0))
                    lista.multiselezioneconsentita = MultiselezioneConsentita
                Else
                    ' Saves the folder being left and its highlighted index so CartellaPrecedente
                    ' can restore both.
                    history.Add(New NavigazioneStato(currentDirectory, lista.ottieniindice))

                End If

                ' Imposta la directory corrente
                currentDirectory = selectedPath


                ' A new menu is built on each folder pick; scelta disposes it once a choice
                ' arrives, and one left over from before is disposed here.
                menucartella.Dispose()
                ' The new menu's choice comes back through scelta, which either opens
                ' currentDirectory or returns it as the result.
                menucartella = New WGMenuId
                AddHandler menucartella.sceltaeseguita, AddressOf scelta
                menucartella.AggiungiVoce("Vai alla cartella " + currentDirectory, "v.cartellasuc")
                menucartella.AggiungiVoce("Seleziona la cartella" + currentDirectory, "v.selezionacartella")

                menucartella.AvviaSincrono("Menu cosa fare")


            Else
                ' It's a file
                If allowedExtensions IsNot Nothing AndAlso allowedExtensions.Count > 0 AndAlso allowedExtensions.Contains(Path.GetExtension(selectedPath)) Then
                    ' In multiselection, picking a file already in the list adds nothing but still
                    ' raises the event with the unchanged list.
                    If MultiselezioneConsentita Then
                        ' Permetti selezione multipla
                        If selectedPaths.Contains(selectedPath) Then
                            RaiseEvent selezioneterminata(selectedPaths)
                        Else
                            ' Aggiungi il percorso alla lista dei percorsi selezionati
                            selectedPaths.Add(selectedPath)
                            RaiseEvent selezioneterminata(selectedPaths)
                        End If
                    Else
                        ' Permetti selezione singola
                        selectedPaths.Clear()
                        selectedPaths.Add(selectedPath)
                        RaiseEvent selezioneterminata(selectedPaths)
                    End If
                End If
            End If

        Catch ex As Exception
            If Debugger.IsAttached Then Throw

            writelog.ScriviLog(ex.Message + ex.StackTrace)

            Dim messagebox As New TalteLor(False)
            messagebox.Messaggio("Si è verificato un'errore: " + ex.Message)
            messagebox.ShowDialog()


            Application.DoEvents()
            Application.Exit()
        End Try

    End Sub
    Private Sub selezionati()

        Try


            ' Reports the current element as a single result and then closes the list.
            RaiseEvent singolaselezione(lista.OttieniElemento)

            lista.abbandona()
        Catch ex As Exception
            If Debugger.IsAttached Then Throw

            writelog.ScriviLog(ex.Message + ex.StackTrace)

            Dim messagebox As New TalteLor(False)
            messagebox.Messaggio("Si è verificato un'errore: " + ex.Message)
            messagebox.ShowDialog()


            Application.DoEvents()
            Application.Exit()
        End Try
    End Sub

    ''' <summary>
    ''' Esc handler; going back one step is all it does.
    ''' </summary>
    Private Sub Navigazione(sender As Object, e As EventArgs)

        Try


            CartellaPrecedente()
        Catch ex As Exception
            If Debugger.IsAttached Then Throw

            writelog.ScriviLog(ex.Message + ex.StackTrace)

            Dim messagebox As New TalteLor(False)
            messagebox.Messaggio("Si è verificato un'errore: " + ex.Message)
            messagebox.ShowDialog()


            Application.DoEvents()
            Application.Exit()
        End Try

    End Sub

    Private Sub CartellaPrecedente()

        Try
            ' With an empty history, as at the start in the drive list or right after Avvia with a
            ' folder, Esc closes the list.
            If history.Count > 0 Then
                ' Recupera l'ultimo stato registrato
                Dim previousState As NavigazioneStato = history(history.Count - 1)
                history.RemoveAt(history.Count - 1) ' Rimuovi lo stato dall'elenco
                currentDirectory = previousState.Directory
                ' Returning to the drive list clears currentDirectory, so a drive opened again
                ' starts as the first one did.
                If currentDirectory = "sceltadisco" Then
                    lista.multiselezioneconsentita = False
                    sceltadrive()
                    ' The drive list records no index, so the first drive is highlighted.
                    lista.SelezionaElemento(0)
                    currentDirectory = Nothing
                Else
                    ' Reloads the saved folder and highlights the entry that was selected when it
                    ' was left.
                    CaricaDirectory(currentDirectory)
                    ' Seleziona l'indice che era precedentemente selezionato
                    lista.SelezionaElemento(previousState.IndiceSelezionato)
                End If

            Else

                lista.abbandona()


            End If

        Catch ex As Exception
            If Debugger.IsAttached Then Throw

            writelog.ScriviLog(ex.Message + ex.StackTrace)

            Dim messagebox As New TalteLor(False)
            messagebox.Messaggio("Si è verificato un'errore: " + ex.Message)
            messagebox.ShowDialog()


            Application.DoEvents()
            Application.Exit()
        End Try

    End Sub

    ''' <summary>
    ''' Stores the highlighted entry without raising any event; the caller reads the result through
    ''' Recupera.
    ''' </summary>
    Private Sub Seleziona()

        Try
            If MultiselezioneConsentita Then
                ' Permetti selezione multipla
                selectedPaths.Add(lista.OttieniElemento)
            Else
                ' Permetti selezione singola
                selectedPaths.Clear()
                selectedPaths.Add(lista.OttieniElemento)

            End If

        Catch ex As Exception
            If Debugger.IsAttached Then Throw

            writelog.ScriviLog(ex.Message + ex.StackTrace)

            Dim messagebox As New TalteLor(False)
            messagebox.Messaggio("Si è verificato un'errore: " + ex.Message)
            messagebox.ShowDialog()


            Application.DoEvents()
            Application.Exit()
        End Try


    End Sub


    ''' <summary>
    ''' Returns the same list object as the public allowedExtensions field.
    ''' </summary>
    Public Function elencoestensioni() As List(Of String)

        Try
            Return allowedExtensions

        Catch ex As Exception
            If Debugger.IsAttached Then Throw

            writelog.ScriviLog(ex.Message + ex.StackTrace)

            Dim messagebox As New TalteLor(False)
            messagebox.Messaggio("Si è verificato un'errore: " + ex.Message)
            messagebox.ShowDialog()


            Application.DoEvents()
            Application.Exit()
        End Try

    End Function
    Public Function chiudi() As String

        lista.abbandona()
        ' Returns Nothing before any navigation and after going back to the drive list.
        Return currentDirectory
    End Function


    ''' <summary>
    ''' Called by the folder menu with the id of the chosen entry; ids other than the two below only
    ''' dispose the menu.
    ''' </summary>
    Private Sub scelta(id As String)
        menucartella.Dispose()
        If id = "v.cartellasuc" Then

            ' currentDirectory already holds the folder just picked, as set in CartellaSuccessiva,
            ' so this opens it.
            CaricaDirectory(currentDirectory)
        ElseIf id = "v.selezionacartella" Then
            ' Returns the picked folder as the result and closes the list; history is left as it
            ' was.
            RaiseEvent singolaselezione(currentDirectory)
            lista.abbandona()
        End If


    End Sub
End Class
