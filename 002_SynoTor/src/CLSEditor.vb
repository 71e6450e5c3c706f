Imports System.Data.OleDb
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Class CLSEditor
    Private dbPath As String = System.Windows.Forms.Application.StartupPath & "\parole.mdb" ' Percorso del database

    ''' <summary>
    ''' Apri un file e restituisce il contenuto come stringa utilizzando la codifica UTF-8.
    ''' </summary>
    ''' <param name="percorso">Percorso del file da aprire.</param>
    ''' <returns>Contenuto del file.</returns>
    Public Function LeggiFile(percorso As String) As String
        Try
            Return File.ReadAllText(percorso, Encoding.UTF8)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Salva un file nel percorso specificato utilizzando la codifica UTF-8.
    ''' </summary>
    ''' <param name="percorso">Percorso del file da salvare.</param>
    ''' <param name="contenuto">Contenuto del file.</param>
    Public Sub ScriviFile(percorso As String, contenuto As String)
        Try
            Using writer As New StreamWriter(percorso, False, Encoding.UTF8)
                writer.Write(contenuto)
            End Using
        Catch ex As Exception
            ' The caller tells the user, as LeggiFile's does.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Sostituisce nel testo le parole presenti nelle tabelle ParoleAccentate e ParoleSenzaUltimaAccentata con la forma registrata nel database.
    ''' </summary>
    ''' <param name="testo">Il testo in cui effettuare le sostituzioni.</param>
    ''' <returns>Il testo con le sostituzioni effettuate.</returns>
    Public Function SostituisciParoleAccentate(testo As String) As String
        Dim paroleAccentate As Dictionary(Of String, String) = RecuperaParoleAccentate()
        Dim paroleSenzaUltimaAccentata As Dictionary(Of String, String) = RecuperaParoleSenzaUltimaAccentata()

        ' Effettua le sostituzioni basandosi sulle parole dalle due tabelle
        For Each parola As KeyValuePair(Of String, String) In paroleAccentate
            testo = Regex.Replace(testo, "\b" & Regex.Escape(parola.Key) & "\b", parola.Value, RegexOptions.IgnoreCase)
        Next

        For Each parola As KeyValuePair(Of String, String) In paroleSenzaUltimaAccentata
            testo = Regex.Replace(testo, "\b" & Regex.Escape(parola.Key) & "\b", parola.Value, RegexOptions.IgnoreCase)
        Next

        Return testo
    End Function

    ''' <summary>
    ''' Recupera le parole dalla tabella paroleAccentate del database.
    ''' </summary>
    ''' <returns>Un dictionary che mappa le parole dalla tabella "paroleAccentate".</returns>
    Private Function RecuperaParoleAccentate() As Dictionary(Of String, String)
        Dim parole As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Using connection As New OleDbConnection($"Provider=Microsoft.ACE.OLEDB.12.0;Data Source={dbPath}")
            connection.Open()
            Using command As New OleDbCommand("SELECT Parola FROM ParoleAccentate", connection)
                Using reader As OleDbDataReader = command.ExecuteReader()
                    While reader.Read()
                        Dim parola As String = reader.GetString(0)
                        parole(parola) = parola
                    End While
                End Using
            End Using
        End Using

        Return parole
    End Function

    ''' <summary>
    ''' Recupera le parole dalla tabella paroleSenzaUltimaAccentata del database.
    ''' </summary>
    ''' <returns>Un dictionary che mappa le parole dalla tabella "paroleSenzaUltimaAccentata".</returns>
    Private Function RecuperaParoleSenzaUltimaAccentata() As Dictionary(Of String, String)
        Dim parole As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Using connection As New OleDbConnection($"Provider=Microsoft.ACE.OLEDB.12.0;Data Source={dbPath}")
            connection.Open()
            Using command As New OleDbCommand("SELECT Parola FROM ParoleSenzaUltimaAccentata", connection)
                Using reader As OleDbDataReader = command.ExecuteReader()
                    While reader.Read()
                        Dim parola As String = reader.GetString(0)
                        parole(parola) = parola
                    End While
                End Using
            End Using
        End Using
        Return parole
    End Function
End Class
