Imports System.IO
Imports GarvaTo
''' <summary>
''' Notes live in one XML file under the user's Documents folder. Every public method reloads the
''' whole file and, when it changes something, rewrites it whole, so the file is the only state kept
''' between calls.
''' </summary>
Public Class CLSNote
    Private ReadOnly PercorsoFile As String
    '' <summary>
    ''  Percorso dove vengono salvate le note
    '' </summary>
    Public Sub New()

        ' Imposta il percorso del file XML
        PercorsoFile = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "synotor\note\note.xml")

        ' Verifica se il file esiste, altrimenti lo crea con una struttura predefinita
        If Not File.Exists(PercorsoFile) Then
            ' CreateDirectory builds any missing parent folders and does nothing if they already
            ' exist, so the first run works without the synotor\note tree.
            Directory.CreateDirectory(Path.GetDirectoryName(PercorsoFile))
            ' An empty "Note" root lets CaricaNote load zero notes instead of failing on a missing
            ' or empty file.
            Dim doc As New XDocument(
            New XElement("Note")
            )
            doc.Save(PercorsoFile)
        End If
    End Sub
    ''' <summary>
    ''' Returns Nothing after showing a message when the file can't be read or parsed, so callers
    ''' must check before using the list. The descendant axis finds Nota elements at any depth. An
    ''' Id that isn't numeric text makes CInt throw, and the whole load then fails.
    ''' </summary>
    Private Function CaricaNote() As List(Of Nota)
        Try
            ' Carica il documento XML
            Dim doc As XDocument = XDocument.Load(PercorsoFile)

            ' Recupera e deserializza le note
            Dim note As List(Of Nota) = (
                From el In doc...<Nota>
                Select New Nota() With {
                    .Id = CInt(el.<Id>.Value),
                    .Titolo = el.<Titolo>.Value,
                    .Testo = el.<Testo>.Value
                }
                ).ToList()

            Return note
        Catch ex As Exception
            ' Gestione degli errori
            Dim messaggi As New TalteLor(False)
            messaggi.Messaggio("Si è verificato un'errore: " + ex.StackTrace + ex.Message)
            messaggi.ShowDialog()
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Rebuilds the file only from the given list, in list order, so any note left out of the list
    ''' is gone after saving. Returns True on success, or False after showing the error.
    ''' </summary>
    Private Function SalvaNote(note As List(Of Nota))
        Try
            Dim doc As New XDocument(
                    New XElement("Note",
                    (From el In note
                    Select New XElement("Nota",
                        New XElement("Id", el.Id),
                        New XElement("Titolo", el.Titolo),
                        New XElement("Testo", el.Testo)
                        )
                    ))
                )
            doc.Save(PercorsoFile)
            Return True
        Catch ex As Exception
            ' Gestione degli errori
            Dim messaggi As New TalteLor(False)
            messaggi.Messaggio("Si è verificato un'errore: " + ex.StackTrace + ex.Message)
            messaggi.ShowDialog()
            Return False
        End Try
    End Function
    Public Function AggiungiNota(ByVal titolo As String, testo As String) As Boolean
        Try
            ' Carica il documento XML
            Dim note As List(Of Nota) = CaricaNote()
            ' Nothing means the load already failed and was reported. Skipping the save keeps the
            ' file from being overwritten with only the new note.
            If note IsNot Nothing Then
                ' The new id is one more than the highest existing id: ids 1, 2, 5 give 6, and an
                ' empty list gives 1. Deleting the highest note frees its id, so deleting 6 and
                ' then adding gives 6 again.
                Dim id As Integer = If(Not note.Any(), 1, note.Max(Function(n) n.Id) + 1)

                ' Crea una nuova nota
                Dim nuovaNota As New Nota() With {.Id = id, .Titolo = titolo, .Testo = testo}


                ' Aggiungi la nuova nota al documento
                note.Add(nuovaNota)

                ' Salva il documento aggiornato
                Dim salvataggio As Boolean = SalvaNote(note)
                If salvataggio = True Then
                    Return True
                Else
                    Return False
                End If
            Else
                Dim messaggi As New TalteLor(False)
                messaggi.Messaggio("Si è verificato un'errore durante il caricamento delle note")
                messaggi.ShowDialog()
                Return False
            End If
        Catch ex As Exception
            ' Gestione degli errori
            Dim messaggi As New TalteLor(False)
            messaggi.Messaggio("Si è verificato un'errore: " + ex.StackTrace + ex.Message)
            messaggi.ShowDialog()
            Return False
        End Try

    End Function
    '' <summary>
    ''  Ritorna un elenco di oggetti di tipo nota (quindi id, titolo e testo)
    '' </summary>
    Public Function RecuperaElencoNote() As List(Of Nota)
        Try
            Dim note As List(Of Nota) = CaricaNote()
            Return note
        Catch ex As Exception
            ' Gestione degli errori
            Dim messaggi As New TalteLor(False)
            messaggi.Messaggio("Si è verificato un'errore: " + ex.StackTrace + ex.Message)
            messaggi.ShowDialog()
            Return Nothing
        End Try

    End Function
    '' <summary>
    ''  Ritorna il testo di una nota specificata da un ID
    '' </summary>
    Public Function VisualizzaTestoNota(id As Integer) As String
        Try
            Dim note As List(Of Nota) = CaricaNote()
            ' If the load failed, note is Nothing and this call throws. The catch below then shows
            ' a second message.
            Dim notaDaVisualizzare = note.FirstOrDefault(Function(n) n.Id = id)
            If notaDaVisualizzare IsNot Nothing Then
                Return notaDaVisualizzare.Testo
            Else
                ' An unknown id returns the same empty string as an error, so callers can't tell
                ' the two apart.
                Return ""
            End If
        Catch ex As Exception
            ' Gestione degli errori
            Dim messaggi As New TalteLor(False)
            messaggi.Messaggio("Si è verificato un'errore: " + ex.StackTrace + ex.Message)
            messaggi.ShowDialog()
            Return ""
        End Try

    End Function
    Public Function ModificaTitoloNota(id As Integer, nuovoTitolo As String) As Boolean
        Try
            Dim note As List(Of Nota) = CaricaNote()
            Dim notaDaModificare = note.FirstOrDefault(Function(n) n.Id = id)
            ' When no note has this id, execution falls past End Try without a Return, so the
            ' function returns the Boolean default False and nothing is saved.
            If notaDaModificare IsNot Nothing Then
                notaDaModificare.Titolo = nuovoTitolo
                Dim salvataggio As Boolean = SalvaNote(note)
                If salvataggio = True Then
                    Return True
                Else
                    Return False
                End If
            End If
        Catch ex As Exception
            ' Gestione degli errori
            Dim messaggi As New TalteLor(False)
            messaggi.Messaggio("Si è verificato un'errore: " + ex.StackTrace + ex.Message)
            messaggi.ShowDialog()
            Return False
        End Try

    End Function
    Public Function ModificaTestoNota(id As Integer, nuovoTesto As String) As Boolean
        Try
            ' Carica tutte le note
            Dim note As List(Of Nota) = CaricaNote()
            Dim notaDaModificare = note.FirstOrDefault(Function(n) n.Id = id)
            If notaDaModificare IsNot Nothing Then
                notaDaModificare.Testo = nuovoTesto
                ' Salva le note nel file XML
                Dim salvataggio As Boolean = SalvaNote(note)
                If salvataggio = True Then
                    Return True
                Else
                    Return False
                End If
            End If
        Catch ex As Exception
            ' Gestione degli errori
            Dim messaggi As New TalteLor(False)
            messaggi.Messaggio("Si è verificato un'errore: " + ex.StackTrace + ex.Message)
            messaggi.ShowDialog()
            Return False
        End Try

    End Function
    Public Function EliminaNota(id As Integer) As Boolean
        Try

            ' Carica tutte le note
            Dim note As List(Of Nota) = CaricaNote()
            ' Removes only the first note with this id. An unknown id saves nothing and returns
            ' False through the Boolean default.
            Dim notaDaEliminare = note.FirstOrDefault(Function(n) n.Id = id)
            If notaDaEliminare IsNot Nothing Then
                note.Remove(notaDaEliminare)
                ' Salva le note nel file XML
                Dim salvataggio As Boolean = SalvaNote(note)
                If salvataggio = True Then
                    Return True
                Else
                    Return False
                End If
            End If

        Catch ex As Exception
            ' Gestione degli errori
            Dim messaggi As New TalteLor(False)
            messaggi.Messaggio("Si è verificato un'errore: " + ex.StackTrace + ex.Message)
            messaggi.ShowDialog()
            Return False
        End Try

    End Function
End Class
