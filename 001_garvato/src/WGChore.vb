Imports System.IO
Imports System.Net

Public Class WGChore

    ''' <summary>
    ''' File names checked in the application folder; each missing one is downloaded from baseUrl
    ''' plus the same name.
    ''' </summary>
    Private dllList As New List(Of String)
    ''' <summary>
    ''' Ends with a slash, so baseUrl &amp; name gives the file's address, e.g. baseUrl &amp;
    ''' "WGUpdater.exe".
    ''' </summary>
    Private baseUrl As String = "https://www.synotor.example/synotor/"

    Public Sub New()

        dllList.Add("AsyncKeyState.dll")
        dllList.Add("HtmlAgilityPack.dll")
        dllList.Add("LibVLCSharp.dll")
        dllList.Add("Microsoft.Threading.Tasks.dll")
        dllList.Add("Newtonsoft.Json.dll")
        dllList.Add("System.ValueTuple.dll")
        dllList.Add("System.IO.dll")
        dllList.Add("System.Net.Http.dll")
        dllList.Add("System.Runtime.dll")
        dllList.Add("System.Security.Cryptography.Algorithms.dll")
        dllList.Add("System.Security.Cryptography.Encoding.dll")
        dllList.Add("System.Security.Cryptography.Primitives.dll")
        dllList.Add("System.Security.Cryptography.X509Certificates.dll")
        dllList.Add("WGMediaPlayer.dll")
        dllList.Add("WGUpdater.exe")

        ' The check runs from the constructor, so creating the object waits until every missing
        ' file is downloaded or has failed.
        verificarequisiti()

    End Sub

    Private Sub verificarequisiti()

        Dim dir As String
        dir = AppDomain.CurrentDomain.BaseDirectory & "\"

        For Each dll In dllList
            Dim localPath As String = Path.Combine(dir, dll)

            ' Only absence is checked: a file that already exists is never replaced, even if
            ' outdated.
            If Not File.Exists(localPath) Then
                ' Any download error is swallowed, so the loop moves on to the next name and the
                ' caller gets no signal.
                Try
                    Using client As New System.Net.WebClient()
                        Dim remoteFilePath As String = baseUrl & dll
                        client.DownloadFile(remoteFilePath, localPath)
                    End Using

                Catch webEx As System.Net.WebException
                    ' Errore nel caso in cui il file non esiste online

                Catch ex As Exception

                End Try
            End If

        Next

    End Sub

End Class
