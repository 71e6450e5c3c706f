' Lets the user pick media files or folders and plays them, then reopens the picker when the
' player closes, in a loop. The constructor builds a file dialog limited to six audio and video
' extensions and opens it. When a selection ends, riproduciselezione turns it into a player
' playlist. When that player closes, chiudiplayer builds a fresh dialog that starts from the
' folder the old one returns.
Imports WGMediaPlayer

Friend Class MediaPlayer
    Private WithEvents seleziona As GarvaTo.WGFileDialog
    Private WithEvents media As WGPlayerForm
    Public Sub New()
        seleziona = New GarvaTo.WGFileDialog()
        seleziona.AggiungiEstensione(".mp3")
        seleziona.AggiungiEstensione(".wav")
        seleziona.AggiungiEstensione(".mp4")
        seleziona.AggiungiEstensione(".mkv")
        seleziona.AggiungiEstensione(".wma")
        seleziona.AggiungiEstensione(".avi")
        seleziona.MultiselezioneConsentita = True
        AddHandler seleziona.selezioneterminata, AddressOf riproduciselezione
        seleziona.Avvia("")
    End Sub
    Private Sub riproduciselezione(ByVal e As List(Of String))
        Dim ext As List(Of String) = seleziona.allowedExtensions
        media = New WGPlayerForm()
        AddHandler media.chiusura, AddressOf chiudiplayer
        For Each item In e
            If System.IO.Directory.Exists(item) = True Then
                For Each filtro In ext
                    ' Only the folder's top level is searched, and files are queued grouped by
                    ' extension in list order, so a folder holding a.mp4 and b.mp3 queues b.mp3
                    ' first.
                    Dim filelist As String() = System.IO.Directory.GetFiles(item, "*" & filtro)
                    For Each file In filelist
                        media.CaricaElemento(file, ElementType.Path)
                    Next
                Next
            ElseIf IO.File.Exists(item) = True Then
                Dim estensione As String = IO.Path.GetExtension(item)
                ' Selected items that are neither an existing folder nor an existing file are
                ' skipped without notice.
                For Each filtro In ext
                    If String.Equals(estensione, filtro, StringComparison.OrdinalIgnoreCase) Then
                        media.CaricaElemento(item, ElementType.Path)
                        ' Stops at the first matching extension so a file is loaded only once.
                        Exit For
                    End If
                Next
            End If
        Next
        media.avvia("Media player", False)
    End Sub
    Private Sub chiudiplayer()
        ' The path returned by the closing dialog becomes the start folder of the new one.
        Dim path As String = seleziona.chiudi()
        seleziona = Nothing
        seleziona = New GarvaTo.WGFileDialog()
        seleziona.AggiungiEstensione(".mp3")
        seleziona.AggiungiEstensione(".wav")
        seleziona.AggiungiEstensione(".mp4")
        seleziona.AggiungiEstensione(".mkv")
        seleziona.AggiungiEstensione(".wma")
        seleziona.AggiungiEstensione(".avi")
        seleziona.MultiselezioneConsentita = True
        AddHandler seleziona.selezioneterminata, AddressOf riproduciselezione
        seleziona.Avvia(path)
    End Sub
End Class
