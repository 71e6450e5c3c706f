Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading
Imports garvato
Imports WGMediaPlayer

Friend Class FileManager

    Private WriteLog As New Logger
    Private elementi As New List(Of String)
    Private percorsorinomina As String
    Private elimina As Boolean = False
    Private processoterminato As Boolean = False

    ''' <summary>
    ''' A file time as two 32-bit halves, in the layout the native structure expects.
    ''' </summary>
    Private Structure FILETIME
        Public dwLowDateTime As UInteger
        Public dwHighDateTime As UInteger
    End Structure

    ''' <summary>
    ''' The field order and sizes must match the native WIN32_FIND_DATA: 260 characters for the name
    ''' and 14 for the short 8.3 name. CharSet.Auto picks the Unicode functions on Windows NT
    ''' systems.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
    Private Structure WIN32_FIND_DATA
        Public dwFileAttributes As UInteger
        Public ftCreationTime As FILETIME
        Public ftLastAccessTime As FILETIME
        Public ftLastWriteTime As FILETIME
        Public nFileSizeHigh As UInteger
        Public nFileSizeLow As UInteger
        Public dwReserved0 As UInteger
        Public dwReserved1 As UInteger

        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)>
        Public cFileName As String

        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=14)>
        Public cAlternateFileName As String
    End Structure

    ' Definisci altre costanti necessarie
    Private Const FILE_ATTRIBUTE_DIRECTORY As UInteger = &H10
    Private Const NO_ERROR As Integer = 0

    ' Dichiarare le funzioni esterne
    <DllImport("kernel32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function FindFirstFile(lpFileName As String, ByRef lpFindFileData As WIN32_FIND_DATA) As IntPtr
    End Function

    <DllImport("kernel32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function FindNextFile(hFindFile As IntPtr, ByRef lpFindFileData As WIN32_FIND_DATA) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function FindClose(hFindFile As IntPtr) As Boolean
    End Function

    ' Dichiarare la funzione WNetGetConnection esterna
    <System.Runtime.InteropServices.DllImport("mpr.dll")>
    Private Shared Function WNetGetConnection(localName As String, remoteName As System.Text.StringBuilder, ByRef length As Integer) As Integer
    End Function

    ' Metodo per ottenere file e cartelle
    Public Function GetFilesAndDirectories(path As String) As List(Of String)
        Dim result As New List(Of String)()
        Dim findData As New WIN32_FIND_DATA()
        ' Appending "\*" asks the file system for every entry in the folder, hidden and system
        ' ones included.
        Dim handle As IntPtr = FindFirstFile(path & "\*", findData)

        ' FindFirstFile signals failure with INVALID_HANDLE_VALUE (-1), so both values are
        ' checked, and FindClose runs only on a handle that was actually opened.
        If handle <> IntPtr.Zero AndAlso handle <> New IntPtr(-1) Then
            Do
                ' The "." and ".." entries that the file system reports inside folders are skipped
                ' so they never show up as items.
                If findData.cFileName <> "." AndAlso findData.cFileName <> ".." Then
                    result.Add(findData.cFileName)
                End If
            Loop While FindNextFile(handle, findData)
            FindClose(handle)
        End If

        Return result
    End Function

    Private lista As New WGMenuLista

    Private currentDirectory As String
    Private ricaricadirectory As String
    Private fileecartelle As New List(Of String)
    Private taglia As Boolean = False
    Private copia As Boolean = False
    Private drive As List(Of String)
    Private history As New List(Of NavigazioneStato)
    ''' <summary>
    ''' One back step: the folder that was shown and the index that was selected in it.
    ''' </summary>
    Private Class NavigazioneStato
        Public Property Directory As String
        Public Property IndiceSelezionato As Integer

        Public Sub New(directory As String, indiceSelezionato As Integer)
            Me.Directory = directory
            Me.IndiceSelezionato = indiceSelezionato
        End Sub
    End Class
    Public Sub New()

        ' Handlers are attached before the drive list loads and the list starts, so the first
        ' selection is already handled.
        AddHandler lista.ElementoSelezionato, AddressOf Selezionato
        AddHandler lista.ElementiSelezionati, AddressOf ElementiSelezionati
        AddHandler lista.escpremuto, AddressOf Navigazione
        AddHandler backgroundWorker.DoWork, AddressOf BackgroundWorker_DoWork
        AddHandler backgroundWorker.RunWorkerCompleted, AddressOf BackgroundWorker_RunWorkerCompleted


        ' Verifica se ci sono dati negli appunti prima di tentare di incollare
        Dim appunti = VerificaClipboard()

        ' Reads the drop effect already on the clipboard, so a paste in a new instance follows a
        ' cut or copy made earlier. elementi stays empty until the paste, which then fills it from
        ' the clipboard.
        If appunti.Item1 Then
            If appunti.Item2 = "spostare" Then
                taglia = True
                copia = False
            ElseIf appunti.Item2 = "copiare" Then
                copia = True
                taglia = False
            End If
        End If

        sceltadrive()
        lista.avvia(False)
    End Sub

    Private Sub sceltadrive()
        lista.pulisci()
        lista.ImpostaTitolo("Scelta risorsa")
        lista.multiselezioneconsentita = False
        Dim local() As DriveInfo = DriveInfo.GetDrives
        For Each item In local
            If item.IsReady Then
                ' Only drives that report ready are listed, with the root path as the item id, so
                ' selecting one opens it like a folder.
                lista.AggiungiElemento(item.Name, item.RootDirectory.FullName)
            End If

        Next
    End Sub
    Private Sub CaricaDirectory(directory As String)
        lista.pulisci()
        ' Multiselection is on for folder listings and off for the drive list set up by
        ' sceltadrive.
        If Not lista.multiselezioneconsentita Then lista.multiselezioneconsentita = True
        ' Folders and files are sorted separately and folders are added first, so folders always
        ' come before files in the list.
        Dim cartelle = GetDirectories(directory)
        cartelle.Sort()
        For Each item In cartelle
            Try
                If True Then
                    ' Ottieni il percorso completo del file o della cartella
                    Dim fullPath As String = Path.Combine(directory, item)

                    ' Aggiungi l'elemento alla lista
                    lista.AggiungiElemento(item, fullPath)
                End If

            Catch ex As Exception
                WriteLog.ScriviLog(ex.Message & ex.StackTrace)
            End Try

        Next
        Dim files = GetFiles(directory)
        files.Sort()
        For Each item In files
            Try
                If True Then
                    ' Ottieni il percorso completo del file o della cartella
                    Dim fullPath As String = Path.Combine(directory, item)

                    ' Aggiungi l'elemento alla lista
                    lista.AggiungiElemento(item, fullPath)
                End If

            Catch ex As Exception
                WriteLog.ScriviLog(ex.Message & ex.StackTrace)
            End Try

        Next
    End Sub
    ' Metodo per ottenere solo i nomi delle directory da un percorso
    Private Function GetDirectories(path As String) As List(Of String)
        Dim result As New List(Of String)()
        Dim findData As New WIN32_FIND_DATA()
        Dim handle As IntPtr = FindFirstFile(path & "\*", findData)

        If handle <> IntPtr.Zero AndAlso handle <> New IntPtr(-1) Then
            Do
                Dim fileName As String = findData.cFileName
                If (findData.dwFileAttributes And FILE_ATTRIBUTE_DIRECTORY) <> 0 AndAlso fileName <> "." AndAlso fileName <> ".." Then
                    result.Add(fileName)
                End If
            Loop While FindNextFile(handle, findData)
            FindClose(handle)
        End If

        Return result
    End Function

    ' Metodo per ottenere solo i nomi dei file da un percorso
    Private Function GetFiles(path As String) As List(Of String)
        Dim result As New List(Of String)()
        Dim findData As New WIN32_FIND_DATA()
        Dim handle As IntPtr = FindFirstFile(path & "\*", findData)

        If handle <> IntPtr.Zero AndAlso handle <> New IntPtr(-1) Then
            Do
                Dim fileName As String = findData.cFileName
                ' No "." and ".." filter is needed here because those entries carry the directory
                ' attribute and are already excluded.
                If (findData.dwFileAttributes And FILE_ATTRIBUTE_DIRECTORY) = 0 Then
                    result.Add(fileName)
                End If
            Loop While FindNextFile(handle, findData)
            FindClose(handle)
        End If

        Return result
    End Function
    ''' <summary>
    ''' Returns full paths of subfolders whose own subfolders can be listed. An error other than
    ''' access denied ends the scan and returns the folders gathered so far.
    ''' </summary>
    Private Function GetAccessibleDirectories(directory As String) As String()
        Dim accessibleDirectories As New List(Of String)()
        Try
            ' Ottieni tutte le directory presenti
            Dim allDirectories As String() = System.IO.Directory.GetDirectories(directory)

            For Each dir As String In allDirectories
                ' Prova ad ottenere informazioni di base sulla directory
                Try
                    Dim dirInfo As New DirectoryInfo(dir)
                    ' Prova ad enumerare le sottodirectory
                    Dim subDirs As DirectoryInfo() = dirInfo.GetDirectories()
                    ' Se riesce, aggiungi la directory alla lista di quelle accessibili
                    accessibleDirectories.Add(dir)
                Catch ex As UnauthorizedAccessException
                    WriteLog.ScriviLog(ex.Message & ex.StackTrace)
                End Try
            Next
        Catch ex As Exception
            WriteLog.ScriviLog(ex.Message & ex.StackTrace)
        End Try
        Return accessibleDirectories.ToArray()
    End Function
    Private Function GetAccessibleFiles(directory As String) As String()
        Dim accessibleFiles As New List(Of String)()
        Try
            ' Ottieni tutti i file presenti
            Dim allFiles As String() = System.IO.Directory.GetFiles(directory)
            For Each fileName As String In allFiles
                ' Prova ad aprire il file in lettura
                Try
                    ' Tenta di ottenere informazioni base sul file
                    Dim fileInfo As New FileInfo(fileName)
                    ' Prova ad ottenere la lunghezza del file
                    Dim fileSize As Long = fileInfo.Length
                    ' Se riesce a ottenere queste informazioni, aggiungi il file
                    accessibleFiles.Add(fileName)
                Catch ex As UnauthorizedAccessException
                    WriteLog.ScriviLog(ex.Message & ex.StackTrace)
                End Try
            Next
        Catch ex As Exception
            WriteLog.ScriviLog(ex.Message & ex.StackTrace)
        End Try
        Return accessibleFiles.ToArray()
    End Function
    Private Sub Selezionato(e As String)
        CartellaSuccessiva(e)
    End Sub
    Private Sub ElementiSelezionati(ids As List(Of String))
        ' The id list passed in is not used; the items come from the list's current selection.
        Dim items = lista.ottienielementi
        Dim player As New WGMediaPlayer.WGPlayerForm
        AddHandler player.chiudiplayer, AddressOf playerchiuso
        ricaricadirectory = currentDirectory
        Dim estensioniSupportate() As String = {".mp3", ".mp4", ".wav", ".wma"}
        For Each elemento In items
            ' For a folder, only its top-level files are loaded, not those in subfolders.
            ' Extensions are compared in lower case, so ".MP3" matches ".mp3".
            If Directory.Exists(elemento) Then
                Dim allFiles As String() = Directory.GetFiles(elemento)
                For Each filePath As String In allFiles
                    If estensioniSupportate.Contains(Path.GetExtension(filePath).ToLower()) Then
                        player.CaricaElemento(filePath, WGMediaPlayer.ElementType.Files)
                    End If
                Next
            ElseIf File.Exists(elemento) Then
                If estensioniSupportate.Contains(Path.GetExtension(elemento).ToLower()) Then
                    player.CaricaElemento(elemento, WGMediaPlayer.ElementType.Files)
                End If
            End If
        Next
        player.avvia("Media player", False)
    End Sub
    Private Sub Navigazione(sender As Object, e As EventArgs)
        CartellaPrecedente()
    End Sub
    Private Sub CartellaPrecedente()
        ' With an empty history, going back leaves the list.
        If history.Count > 0 Then
            Dim stato = history(history.Count - 1)
            history.RemoveAt(history.Count - 1)
            currentDirectory = stato.Directory
            ' "sceltadisco" is the entry pushed when the first folder is opened from the drive
            ' list, so going back from there rebuilds the drive list.
            If currentDirectory = "sceltadisco" Then
                sceltadrive()
                lista.SelezionaElemento(0)
                lista.opzionipulisci()
                currentDirectory = Nothing
            Else
                lista.ImpostaTitolo("Cartella: " & Path.GetFileName(currentDirectory))
                CaricaDirectory(currentDirectory)
                lista.SelezionaElemento(stato.IndiceSelezionato)
            End If

        Else
            lista.abbandona()
        End If
    End Sub

    Private Sub CartellaSuccessiva(selectedPath As String)
        Dim ecartella As Boolean? = IsDirectory(selectedPath)
        If ecartella.HasValue Then
            If ecartella.Value Then
                ' Options and the "sceltadisco" entry are set up only while currentDirectory is
                ' unset, as it is before the first folder is opened and after going back to the
                ' drive list.
                If currentDirectory Is Nothing OrElse currentDirectory = "" Then
                    lista.pulisci()
                    lista.opzionipulisci()
                    lista.aggiungiopzione("Taglia", Sub() tagliaevent())
                    lista.aggiungiopzione("Copia", Sub() copiaevent())
                    lista.aggiungiopzione("Incolla", Sub() incolla())
                    lista.aggiungiopzione("Elimina", Sub() eliminaevent())
                    lista.aggiungiopzione("Rinomina", Sub() rinomina())
                    lista.aggiungiopzione("Crea nuova cartella", Sub() creacartellaevent())
                    lista.multiselezioneconsentita = True
                    history.Add(New NavigazioneStato("sceltadisco", 0))
                Else
                    ' Saves the folder and the selected index so that going back restores both.
                    history.Add(New NavigazioneStato(currentDirectory, lista.ottieniindice))
                End If

                currentDirectory = selectedPath

                ' Carica la nuova directory nella lista
                lista.ImpostaTitolo("Cartella: " & System.IO.Path.GetFileName(selectedPath))
                CaricaDirectory(currentDirectory)
            Else
                Select Case Path.GetExtension(selectedPath)
                    Case ".mp3", ".wav", ".mp4", ".mkv"
                        Dim player As New WGMediaPlayer.WGPlayerForm
                        AddHandler player.chiudiplayer, AddressOf playerchiuso
                        ' Remembers the folder that was shown, so playerchiuso reloads it when the
                        ' player closes.
                        ricaricadirectory = currentDirectory
                        player.CaricaElemento(selectedPath, WGMediaPlayer.ElementType.Files)
                        player.avvia("Media player", False)
                    Case ".txt", ".md", ".html", ".php", ".vb", ".htm", ".asp", ".cs"
                        Dim editor As New SynoTor.editor
                        editor.avvia(selectedPath, "")
                    Case Else
                        Dim messaggio As New TalteLor(False)
                        messaggio.Messaggio("Tipo di file non supportato")
                        messaggio.ShowDialog()
                End Select
            End If
        End If
    End Sub

    Private Sub playerchiuso()
        CaricaDirectory(ricaricadirectory)
    End Sub

    ' Funzione di verifica se il percorso è una cartella
    Public Shared Function IsDirectory(ByVal Path As String) As Boolean
        ' When the path no longer exists, a message is shown and the path is treated as a file.
        Try
            ' Verifica se il percorso è una cartella
            If (System.IO.File.GetAttributes(Path) And FileAttributes.Directory) = FileAttributes.Directory Then
                ' Se il percorso è una cartella, verifica se si tratta di una risorsa di rete
                Dim unita As String = Path.Substring(0, Math.Min(2, Path.Length))
                Dim remoteName As New System.Text.StringBuilder(256)
                Dim lunghezza As Integer = remoteName.Capacity
                Dim result As Integer = WNetGetConnection(unita, remoteName, lunghezza)
                ' Se il risultato è 0, la risorsa è condivisa e appartiene a un'unità di rete
                If result = 0 Then
                    ' La risorsa è condivisa e appartiene a un'unità di rete
                    Return True
                Else
                    ' La condizione di verifica della risorsa condivisa sull'unità di rete non è soddisfatta
                    Return True
                End If
            Else
                Return False
            End If
        Catch ex As FileNotFoundException
            Dim messaggio As New TalteLor(False)
            messaggio.Messaggio("Il file o la cartella non è stato trovato")
            messaggio.ShowDialog()
            Return False
        End Try
    End Function

    Private Sub tagliaevent()
        ' The selection replaces any earlier one, and cut and copy are kept mutually exclusive so
        ' a paste does only one of them.
        elementi.Clear()
        elementi.AddRange(lista.ottienielementi())
        taglia = True
        If copia Then copia = False
        ' Salva gli elementi negli appunti
        InserisciNellaClipboard("spostare")
    End Sub

    Private Sub copiaevent()
        If elementi.Count > 0 Then elementi.Clear()
        elementi.AddRange(lista.ottienielementi())
        copia = True
        If taglia Then taglia = False
        ' Salva gli elementi negli appunti
        InserisciNellaClipboard("copiare")
    End Sub
    Private WithEvents backgroundWorker As New BackgroundWorker
    Private processoincorso As WGProcessoInCorso
    Private Sub incolla()

        processoincorso = New WGProcessoInCorso
        processoincorso.Avvia("Copia file in corso, attendere", False)
        ' Incolla gli elementi solo una volta
        If Not backgroundWorker.IsBusy Then
            backgroundWorker.RunWorkerAsync("incolla")
        End If

    End Sub
    Private Sub eliminaevent()
        Dim wgdomanda As New WGDomanda
        AddHandler wgdomanda.rispostadomanda, AddressOf rispostaelimina
        wgdomanda.avvia("Domanda: si vuole eliminare gli elementi selezionati?", False)
    End Sub

    Private Sub rispostaelimina(rispostadom As DialogResult)
        If rispostadom = DialogResult.Yes Then
            ' Only what is chosen now is deleted, not what an earlier delete chose.
            fileecartelle.Clear()
            fileecartelle.AddRange(lista.ottienielementi)
            processoincorso = New WGProcessoInCorso
            ' Deletion runs on its own thread so the progress window can be shown while it works.
            Dim eliminaThread As New Threading.Thread(AddressOf eliminaelementi)
            eliminaThread.Start()
            processoincorso.Avvia("Eliminazione file in corso, attendere", True)
        End If
    End Sub
    Private Sub eliminaelementi()
        ' Logica per eliminare i file o le cartelle selezionati
        For Each path In fileecartelle
            Try
                If Directory.Exists(path) Then
                    ' DeleteAllContents removes the folder with everything inside it. Paths that
                    ' no longer exist are skipped, and each failure is logged so the remaining
                    ' items are still processed.
                    My.Computer.FileSystem.DeleteDirectory(path, FileIO.DeleteDirectoryOption.DeleteAllContents)
                ElseIf File.Exists(path) Then
                    My.Computer.FileSystem.DeleteFile(path)
                End If
            Catch ex As Exception
                WriteLog.ScriviLog(ex.Message & ex.StackTrace)
            End Try
        Next
        ' Closes the progress window and reloads the folder after every item has been attempted.
        processoincorso.Fine()
        ' Aggiorna il menu dopo l'eliminazione
        CaricaDirectory(currentDirectory)
    End Sub
    Private Sub BackgroundWorker_DoWork(sender As Object, e As DoWorkEventArgs)
        Dim azione = e.Argument.ToString

        Select Case azione
            Case "incolla"
                ' When nothing was cut or copied in this instance, the items are taken from the
                ' clipboard file list.
                If elementi.Count > 0 Then
                    If copia Then
                        incollaelementi()
                    ElseIf taglia Then
                        tagliaelementi()
                    End If
                Else
                    ' The clipboard is read on the list's thread, as it needs a single-threaded
                    ' apartment, which this worker is not.
                    elementi.AddRange(CType(lista.Invoke(New Func(Of List(Of String))(AddressOf RecuperaDallaClipboard)), List(Of String)))
                    If copia Then
                        incollaelementi()
                    ElseIf taglia Then
                        tagliaelementi()
                    End If
                End If
            Case "elimina"
                eliminaelementi()
        End Select
    End Sub

    ''' <summary>
    ''' Reloads the current folder and closes the progress window once the paste has ended, whether
    ''' it succeeded or not; an error is then shown.
    ''' </summary>
    Private Sub BackgroundWorker_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs)
        ' Questo metodo viene chiamato quando il BackgroundWorker completa l'operazione
        CaricaDirectory(currentDirectory)
        processoincorso.Fine()
        ' A paste stopped by an error, such as a name already there, says so.
        If e.Error IsNot Nothing Then
            WriteLog.ScriviLog(e.Error.Message & e.Error.StackTrace)
            Dim messaggio As New TalteLor(False)
            messaggio.Messaggio("Si è verificato un'errore: " & e.Error.Message)
            messaggio.ShowDialog()
        End If
    End Sub

    Private Sub tagliaelementi()
        For Each element In elementi
            Dim nomeelemento = System.IO.Path.GetFileName(element)
            If Directory.Exists(element) Then
                ' With overwrite on, a folder is merged into an existing folder of the same name.
                ' A file whose name already exists raises an exception that stops the loop, and
                ' items moved before it stay moved.
                My.Computer.FileSystem.MoveDirectory(element, currentDirectory & "\" & nomeelemento, True)
            Else
                Dim nomefile As String = Path.GetFileName(element)
                My.Computer.FileSystem.MoveFile(element, currentDirectory & "\" & nomefile)
            End If
        Next

    End Sub

    Private Sub incollaelementi()
        For Each element In elementi
            If Directory.Exists(element) Then
                Dim nomeelemento = System.IO.Path.GetFileName(element)
                ' Copies never overwrite. A name that already exists raises an exception that
                ' stops the loop, and earlier copies remain.
                My.Computer.FileSystem.CopyDirectory(element, currentDirectory & "\" & nomeelemento)
            ElseIf File.Exists(element) Then
                Dim nomefile As String = Path.GetFileName(element)
                My.Computer.FileSystem.CopyFile(element, currentDirectory & "\" & nomefile)

            End If
        Next

    End Sub
    Private WithEvents campo As WGCampo
    Private Sub rinomina()
        ' Logica per rinominare il file o la cartella selezionata
        Dim selectedPath As String = lista.OttieniElemento
        campo = New WGCampo
        If Directory.Exists(selectedPath) Then
            campo.init("Scrivi il nuovo nome per la cartella " & selectedPath, "", False, False, False)
        ElseIf File.Exists(selectedPath) Then
            campo.init("Scrivi il nuovo nome per il file " & selectedPath, "", False, False, False)
        End If
        AddHandler campo.chiusura, AddressOf campo_chiuso
        ' The path is kept here because campo_chiuso reads it after the dialog closes.
        percorsorinomina = selectedPath
        campo.avvia()
    End Sub

    Private Sub RinominaCartella(percorsoCartella As String, nuovoNome As String)
        ' Rinomina la cartella
        My.Computer.FileSystem.RenameDirectory(percorsoCartella, nuovoNome)
    End Sub

    ' Metodo per rinominare un file
    Private Sub RinominaFile(percorsoFile As String, nuovoNome As String)
        ' The original extension is always kept: "report.txt" renamed to "note" becomes
        ' "note.txt". Folders take the new name exactly as typed.
        Dim Estensione As String = Path.GetExtension(percorsoFile)
        ' Rinomina il file
        My.Computer.FileSystem.RenameFile(percorsoFile, nuovoNome & Estensione)
    End Sub
    Private Sub campo_chiuso(sender As Object, e As EventArgs)
        Dim nomenuovo As String = campo.ottienitesto()
        ' An empty name closes the dialog without renaming anything.
        If nomenuovo = "" Then
            campo.chiudi()
        Else
            campo.chiudi()
            If Directory.Exists(percorsorinomina) Then
                RinominaCartella(percorsorinomina, nomenuovo)
            Else
                RinominaFile(percorsorinomina, nomenuovo)
            End If
            CaricaDirectory(currentDirectory)
        End If

    End Sub

    Private WithEvents campocartella As WGCampo
    Private Sub creacartellaevent()
        campocartella = New WGCampo
        AddHandler campocartella.chiusura, AddressOf creacartella
        campocartella.init("Scrivi il nome che vuoi dare alla nuova cartella", "", False, False, False)
        campocartella.avvia()
    End Sub

    Private Sub creacartella()
        Dim nomecartella As String = campocartella.ottienitesto()
        campocartella.chiudi()
        ' Logica per creare la nuova cartella
        Dim newFolderPath As String = currentDirectory & "\" & nomecartella
        My.Computer.FileSystem.CreateDirectory(newFolderPath)
        ' Aggiorna il menu dopo la creazione della cartella
        CaricaDirectory(currentDirectory)
    End Sub

    Private Sub InserisciNellaClipboard(azione As String)
        ' Crea un oggetto DataObject per gli appunti
        Dim dataObject As New DataObject()

        ' Crea un oggetto StringCollection per contenere gli elementi (file e cartelle)
        Dim stringCollection As New Specialized.StringCollection()

        ' Aggiungi gli elementi selezionati nella lista delle cartelle e dei file alla clipboard
        For Each elemento In elementi
            stringCollection.Add(elemento)
        Next

        ' Imposta gli elementi negli appunti
        dataObject.SetFileDropList(stringCollection)

        ' Imposta il comportamento di "copia" o "sposta" (move) tramite l'attributo "Preferred DropEffect"
        If azione.ToLower = "spostare" Then
            ' Imposta il valore "2" che indica un'operazione di spostamento (Move)
            Dim moveEffect As Byte() = {2, 0, 0, 0}
            dataObject.SetData("Preferred DropEffect", New MemoryStream(moveEffect))
        ElseIf azione.ToLower = "copiare" Then
            ' Imposta il valore "5" che indica un'operazione di copia (Copy)
            Dim copyEffect As Byte() = {5, 0, 0, 0}
            dataObject.SetData("Preferred DropEffect", New MemoryStream(copyEffect))
        End If

        ' Imposta gli appunti con i dati preparati
        Clipboard.SetDataObject(dataObject, True)
    End Sub

    Private Function RecuperaDallaClipboard() As List(Of String)
        Dim elementi As New List(Of String)

        ' Verifica se ci sono dati negli appunti
        If Clipboard.ContainsFileDropList() Then
            Dim fileDropList = Clipboard.GetFileDropList()

            ' Itera attraverso gli elementi negli appunti
            Dim enumerator As Specialized.StringEnumerator = fileDropList.GetEnumerator()
            While enumerator.MoveNext()
                Dim elemento As String = enumerator.Current
                elementi.Add(elemento) ' Aggiunge ogni file o cartella alla lista in memoria
            End While
        End If

        Return elementi

    End Function

    ''' <summary>
    ''' Returns whether the clipboard holds files with a known drop effect, and the action as
    ''' "spostare" or "copiare".
    ''' </summary>
    Private Function VerificaClipboard() As (Boolean, String)
        If Clipboard.ContainsFileDropList() Then
            Dim dataObject As IDataObject = Clipboard.GetDataObject()
            If dataObject.GetDataPresent("Preferred DropEffect") Then
                Dim dropEffect As MemoryStream = CType(dataObject.GetData("Preferred DropEffect"), MemoryStream)
                ' The drop effect is a 4-byte little-endian integer: {2,0,0,0} reads as 2 and
                ' {5,0,0,0} as 5. These must stay the values written by InserisciNellaClipboard,
                ' and any other value returns (False, "").
                Dim buffer(3) As Byte ' L'effetto è memorizzato in 4 byte (Int32)
                dropEffect.Read(buffer, 0, buffer.Length)
                Dim action As Integer = BitConverter.ToInt32(buffer, 0)

                If action = 2 Then
                    Return (True, "spostare")
                ElseIf action = 5 Then
                    Return (True, "copiare")
                End If
            End If
        End If

        ' Se non ci sono dati negli appunti o non ci sono file negli appunti, restituisci False e un valore vuoto per l'azione
        Return (False, String.Empty)
    End Function

End Class
