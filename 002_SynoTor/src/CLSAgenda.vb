' Keeps a list of appointments in an XML file at MyDocuments\SynoTor\agenda\agenda.xml, through a
' single shared instance. The document is loaded once into memory, and each method that changes it
' writes the whole file back through Salva. Read methods turn "appuntamento" elements into
' Appuntamento values. A new appointment starts as "futuro" and becomes "passato" through
' SegnaPassati or SegnaPassato. Ids are numeric strings, set to max+1 on insert and renumbered
' from 1 after a delete. Errors open a garvato.TalteLor dialog, and the method then returns False
' or Nothing instead of throwing.
Imports System.Xml
Imports System.IO

Class CLSAgenda
    Private filename As String
    ''' <summary>
    ''' In-memory copy of the file, shared by every method; its root element "agenda" holds one
    ''' "appuntamento" child per appointment.
    ''' </summary>
    Private doc As XmlDocument
    Private idCounter As Integer
    ''' <summary>
    ''' Set on the first GetInstance call, so every caller shares the same doc and file.
    ''' </summary>
    Private Shared instance As CLSAgenda

    ''' <summary>
    ''' The first call runs the private constructor, which creates the folder and loads the file;
    ''' later calls return that same object.
    ''' </summary>
    Public Shared Function GetInstance() As CLSAgenda
        If instance Is Nothing Then
            instance = New CLSAgenda()
        End If
        Return instance
    End Function

    Private Sub New()
        Dim dataFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
        ' The path is built by joining strings with backslashes, so it ends in a separator before
        ' "agenda.xml" is added.
        Dim cartellaAgenda As String = dataFolder & "\SynoTor\agenda\"
        If Not Directory.Exists(cartellaAgenda) Then
            Directory.CreateDirectory(cartellaAgenda)
        End If
        filename = cartellaAgenda & "agenda.xml"
        doc = New XmlDocument()
        idCounter = 0
        ' The doc must be loaded before any other method runs, because they all read
        ' doc.DocumentElement.
        Carica()
    End Sub

    Private Function Carica()
        Try
            ' A missing file gives an empty "agenda" root that exists only in memory until the
            ' first Salva. Any other load error shows a dialog, and the constructor ignores the
            ' False; a file that is not valid XML also gives the empty root, which the first Salva
            ' writes over it.
            doc.Load(filename)
            Return True
        Catch ex As FileNotFoundException
            Dim newRoot As XmlElement = doc.CreateElement("agenda")
            doc.AppendChild(newRoot)
            Return True
        Catch ex As Exception
            Dim wg = New garvato.TalteLor(False)
            wg.Messaggio("Si è verificato un'errore: " & ex.StackTrace & ex.Message)
            wg.ShowDialog()
            If TypeOf ex Is XmlException Then
                doc.RemoveAll()
                doc.AppendChild(doc.CreateElement("agenda"))
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Overwrites the whole file with the current doc, so changes reach disk only when a mutating
    ''' method calls this.
    ''' </summary>
    Private Sub Salva()
        doc.Save(filename)
    End Sub

    ''' <summary>
    ''' Returns one more than the largest numeric id, skipping ids that do not parse. For example,
    ''' ids "1", "3" and "x" give "4", and an empty agenda gives "1".
    ''' </summary>
    Private Function GeneraId() As String
        Try
            ' Trova l'ID massimo esistente e genera un nuovo ID incrementale
            Dim maxId As Integer = 0
            ' If any appointment cannot be read, OttieniAppuntamenti shows its dialog and returns
            ' Nothing. The For Each over Nothing then throws, the Catch below shows a second
            ' dialog, and AggiungiAppuntamento gets Nothing.
            For Each appuntamento In OttieniAppuntamenti()
                Dim id As Integer
                If Integer.TryParse(appuntamento.Id, id) Then
                    If id > maxId Then
                        maxId = id
                    End If
                End If
            Next
            maxId += 1
            Return maxId.ToString()
        Catch ex As Exception
            Dim wg = New garvato.TalteLor(False)
            wg.Messaggio("Si è verificato un'errore: " & ex.StackTrace & ex.Message)
            wg.ShowDialog()
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' The element belongs to doc but is not attached; the caller must append it.
    ''' </summary>
    Private Function CreaElemento(nome As String, testoInterno As String) As XmlElement
        Dim element As XmlElement = doc.CreateElement(nome)
        element.InnerText = testoInterno
        Return element
    End Function

    ''' <summary>
    ''' Stored in the file by member name (ToString) and read back with Enum.Parse, so renaming a
    ''' member makes existing entries fail to load in every read method.
    ''' </summary>
    Public Enum Frequenza
        Nessuna
        Giornaliera
        Settimanale
        Bisettimanale
        Mensile
        Annuale
    End Enum

    ''' <summary>
    ''' Builds the element with its children in a fixed order, appends it to the root and saves.
    ''' Returns True on success, and False after a dialog if data is empty, the id cannot be made,
    ''' or saving fails.
    ''' </summary>
    Public Function AggiungiAppuntamento(oggetto As String, nome As String, oraInizio As String, oraFine As String, note As String, preavviso As Integer, frequenza As Frequenza, data As String, Optional categoria As String = "")
        Try
            ' This throws into the Catch below, which shows the message and returns False, so
            ' nothing is added.
            If String.IsNullOrEmpty(data) Then
                Throw New ArgumentException("La data è obbligatoria")
            End If
            Dim id As String = GeneraId()
            If id IsNot Nothing Then
                Dim appuntamento As XmlElement = doc.CreateElement("appuntamento")
                appuntamento.AppendChild(CreaElemento("id", id))
                appuntamento.AppendChild(CreaElemento("oggetto", oggetto))
                appuntamento.AppendChild(CreaElemento("nome", nome))
                appuntamento.AppendChild(CreaElemento("ora_inizio", oraInizio))
                appuntamento.AppendChild(CreaElemento("ora_fine", oraFine))
                appuntamento.AppendChild(CreaElemento("note", note))
                appuntamento.AppendChild(CreaElemento("preavviso", preavviso.ToString()))
                appuntamento.AppendChild(CreaElemento("frequenza", frequenza.ToString()))
                ' A new appointment always starts as "futuro", so it appears in
                ' OttieniAppuntamentiFuturi until it is marked past.
                appuntamento.AppendChild(CreaElemento("stato", "futuro"))
                appuntamento.AppendChild(CreaElemento("data", data))
                ' When categoria is empty the element is left out, and the readers then leave
                ' Categoria as Nothing.
                If Not String.IsNullOrEmpty(categoria) Then
                    Dim categoriaElement As XmlElement = CreaElemento("categoria", categoria)
                    appuntamento.AppendChild(categoriaElement)
                End If
                doc.DocumentElement.AppendChild(appuntamento)
                Salva()
                Return True
            Else
                Dim wg = New garvato.TalteLor(False)
                wg.Messaggio("Si è verificato un'errore durante la creazione dell'id, appuntamento non salvato")
                wg.ShowDialog()
                Return False
            End If
        Catch ex As Exception
            Dim wg = New garvato.TalteLor(False)
            wg.Messaggio("Si è verificato un'errore: " & ex.StackTrace & ex.Message)
            wg.ShowDialog()
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Finds the appointment through an XPath query on the id text. It returns the literal
    ''' "Appuntamento non trovato" instead of Nothing when there is no match or no stato child.
    ''' </summary>
    Public Function GetAppuntamentoStato(appuntamentoId As Integer) As String
        Dim appuntamentoNode As XmlNode = doc.SelectSingleNode($"//appuntamento[id='{appuntamentoId}']")

        If appuntamentoNode IsNot Nothing Then
            Dim statoNode As XmlNode = appuntamentoNode.SelectSingleNode("stato")

            If statoNode IsNot Nothing Then
                Return statoNode.InnerText
            End If
        End If

        Return "Appuntamento non trovato"
    End Function

    ''' <summary>
    ''' Each string field copies a child element's text; Preavviso is parsed as Integer and
    ''' Frequenza by enum name.
    ''' </summary>
    Public Structure Appuntamento
        Dim Id As String
        Dim Oggetto As String
        Dim Nome As String
        Dim OraInizio As String
        Dim OraFine As String
        Dim Note As String
        Dim Categoria As String
        Dim Stato As String
        Dim Preavviso As Integer
        Dim Frequenza As Frequenza
        Dim Data As String
    End Structure


    ''' <summary>
    ''' Returns every appointment in document order. If any element lacks a required child, or has a
    ''' non-integer preavviso or an unknown frequenza, the whole call shows a dialog and returns
    ''' Nothing rather than a partial list.
    ''' </summary>
    Public Function OttieniAppuntamenti() As List(Of Appuntamento)
        Try
            Dim listaAppuntamenti As New List(Of Appuntamento)()
            ' Indexing an element by name returns Nothing for a missing child, so the .InnerText
            ' reads below throw and end in the Catch.
            For Each node As XmlElement In doc.DocumentElement.GetElementsByTagName("appuntamento")
                Dim appuntamento As New Appuntamento()
                appuntamento.Id = node("id").InnerText
                appuntamento.Oggetto = node("oggetto").InnerText
                appuntamento.Nome = node("nome").InnerText
                appuntamento.OraInizio = node("ora_inizio").InnerText
                appuntamento.OraFine = node("ora_fine").InnerText
                appuntamento.Note = node("note").InnerText
                appuntamento.Stato = node("stato").InnerText
                appuntamento.Preavviso = Integer.Parse(node("preavviso").InnerText)
                appuntamento.Frequenza = DirectCast([Enum].Parse(GetType(Frequenza), node("frequenza").InnerText), Frequenza)
                appuntamento.Data = node("data").InnerText
                Dim categoriaNode As XmlElement = node("categoria")
                If categoriaNode IsNot Nothing Then
                    appuntamento.Categoria = categoriaNode.InnerText
                End If
                listaAppuntamenti.Add(appuntamento)
            Next
            Return listaAppuntamenti
        Catch ex As Exception
            Dim wg = New garvato.TalteLor(False)
            wg.Messaggio("Si è verificato un'errore: " & ex.StackTrace & ex.Message)
            wg.ShowDialog()
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Matches the id by exact string comparison and returns the first match. It returns an empty
    ''' nullable when there is no match or when any element read before the match fails.
    ''' </summary>
    Public Function OttieniDettagliAppuntamento(id As String) As Appuntamento?
        Try
            For Each node As XmlElement In doc.DocumentElement.GetElementsByTagName("appuntamento")
                If node("id").InnerText = id Then
                    Dim appuntamento As New Appuntamento()
                    appuntamento.Id = node("id").InnerText
                    appuntamento.Oggetto = node("oggetto").InnerText
                    appuntamento.Nome = node("nome").InnerText
                    appuntamento.OraInizio = node("ora_inizio").InnerText
                    appuntamento.OraFine = node("ora_fine").InnerText
                    appuntamento.Note = node("note").InnerText
                    appuntamento.Stato = node("stato").InnerText
                    appuntamento.Preavviso = Integer.Parse(node("preavviso").InnerText)
                    appuntamento.Frequenza = DirectCast([Enum].Parse(GetType(Frequenza), node("frequenza").InnerText), Frequenza)
                    appuntamento.Data = node("data").InnerText
                    Dim categoriaNode As XmlElement = node("categoria")
                    If categoriaNode IsNot Nothing Then
                        appuntamento.Categoria = categoriaNode.InnerText
                    End If
                    Return appuntamento
                End If
            Next
            Return Nothing
        Catch ex As Exception
            Dim wg = New garvato.TalteLor(False)
            wg.Messaggio("Si è verificato un'errore: " & ex.StackTrace & ex.Message)
            wg.ShowDialog()
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' An empty or Nothing string argument keeps the stored value. preavviso and frequenza are
    ''' always overwritten, stato is never touched, and categoria can be added or changed but not
    ''' removed. Only the first element with a matching id is changed, and False means no match.
    ''' </summary>
    Public Function ModificaAppuntamento(id As String, oggetto As String, nome As String, oraInizio As String, oraFine As String, note As String, preavviso As Integer, frequenza As Frequenza, data As String, Optional categoria As String = "") As Boolean
        Try
            For Each node As XmlElement In doc.DocumentElement.GetElementsByTagName("appuntamento")
                If node("id").InnerText = id Then
                    If Not String.IsNullOrEmpty(oggetto) Then
                        node("oggetto").InnerText = oggetto
                    End If
                    If Not String.IsNullOrEmpty(nome) Then
                        node("nome").InnerText = nome
                    End If
                    If Not String.IsNullOrEmpty(oraInizio) Then
                        node("ora_inizio").InnerText = oraInizio
                    End If
                    If Not String.IsNullOrEmpty(oraFine) Then
                        node("ora_fine").InnerText = oraFine
                    End If
                    If Not String.IsNullOrEmpty(note) Then
                        node("note").InnerText = note
                    End If
                    node("preavviso").InnerText = preavviso.ToString()
                    node("frequenza").InnerText = frequenza.ToString()
                    If Not String.IsNullOrEmpty(data) Then
                        node("data").InnerText = data
                    End If
                    If Not String.IsNullOrEmpty(categoria) Then
                        Dim categoriaNode As XmlElement = node("categoria")
                        If categoriaNode Is Nothing Then
                            categoriaNode = CreaElemento("categoria", categoria)
                            node.AppendChild(categoriaNode)
                        Else
                            categoriaNode.InnerText = categoria
                        End If
                    End If
                    ' Saves only after a match; when no id matches, nothing is written.
                    Salva()
                    Return True
                End If
            Next
            Return False
        Catch ex As Exception
            Dim wg = New garvato.TalteLor(False)
            wg.Messaggio("Si è verificato un'errore: " & ex.StackTrace & ex.Message)
            wg.ShowDialog()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Checks first that the id exists, using the full list, then removes the element, renumbers
    ''' the rest and saves. If the list cannot be read, the loop over Nothing throws and False is
    ''' returned after the dialogs.
    ''' </summary>
    Public Function EliminaAppuntamento(id As String) As Boolean
        Try
            Dim appuntamenti As List(Of Appuntamento) = OttieniAppuntamenti()
            Dim appuntamentoDaEliminare As Appuntamento? = Nothing
            For Each appuntamento In appuntamenti
                If appuntamento.Id = id Then
                    appuntamentoDaEliminare = appuntamento
                    Exit For
                End If
            Next

            If appuntamentoDaEliminare.HasValue Then
                For Each node As XmlElement In doc.DocumentElement.GetElementsByTagName("appuntamento")
                    If node("id").InnerText = id Then
                        ' Only the first element with that id is removed; the loop stops right
                        ' after, so the live node list is not walked further.
                        doc.DocumentElement.RemoveChild(node)
                        Exit For
                    End If

                Next

                ' Renumbers the remaining appointments 1, 2, 3… in document order. For example,
                ' with ids "1", "2", "3", deleting "2" turns "3" into "2", so any id a caller kept
                ' from before the delete may now point to a different appointment.
                Dim appuntamentoId As Integer = 1
                For Each node As XmlElement In doc.DocumentElement.GetElementsByTagName("appuntamento")
                    node("id").InnerText = appuntamentoId.ToString()
                    appuntamentoId += 1
                Next

                Salva()

                Return True
            End If
            Return False

        Catch ex As Exception
            Dim wg = New garvato.TalteLor(False)
            wg.Messaggio("Si è verificato un'errore: " & ex.StackTrace & ex.Message)
            wg.ShowDialog()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Has no Try, so a missing preavviso element or non-numeric text throws to the caller; an
    ''' unknown id returns an empty nullable.
    ''' </summary>
    Public Function OttieniPreavvisoAppuntamento(id As String) As Integer?
        For Each node As XmlElement In doc.DocumentElement.GetElementsByTagName("appuntamento")
            If node("id").InnerText = id Then
                Return Integer.Parse(node("preavviso").InnerText)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Selects appointments whose data text equals the argument character for character, so the
    ''' argument must use exactly the same date format as AggiungiAppuntamento stored.
    ''' </summary>
    Public Function OttieniProgrammaGiornaliero(data As String) As List(Of Appuntamento)
        Try
            Dim programma As List(Of Appuntamento) = New List(Of Appuntamento)()
            For Each node As XmlElement In doc.DocumentElement.GetElementsByTagName("appuntamento")
                If node("data").InnerText = data Then
                    Dim appuntamento As Appuntamento = New Appuntamento
                    appuntamento.Id = node("id").InnerText
                    appuntamento.Oggetto = node("oggetto").InnerText
                    appuntamento.Nome = node("nome").InnerText
                    appuntamento.OraInizio = node("ora_inizio").InnerText
                    appuntamento.OraFine = node("ora_fine").InnerText
                    appuntamento.Note = node("note").InnerText
                    appuntamento.Stato = node("stato").InnerText
                    appuntamento.Preavviso = Integer.Parse(node("preavviso").InnerText)
                    appuntamento.Frequenza = DirectCast([Enum].Parse(GetType(Frequenza), node("frequenza").InnerText), Frequenza)
                    appuntamento.Data = node("data").InnerText

                    Dim categoriaNode As XmlElement = node("categoria")
                    If categoriaNode IsNot Nothing Then
                        appuntamento.Categoria = categoriaNode.InnerText
                    End If

                    programma.Add(appuntamento)
                End If
            Next

            Return programma
        Catch ex As Exception
            Dim wg = New garvato.TalteLor(False)
            wg.Messaggio("Si è verificato un'errore: " & ex.StackTrace & ex.Message)
            wg.ShowDialog()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' data is the reference date-time. Every appointment that ended before it is marked "passato",
    ''' and the file is saved even if nothing changed.
    ''' </summary>
    Public Function SegnaPassati(data As String)
        Try
            ' If any appointment's date or time does not parse, the loop stops. Elements already
            ' marked stay changed in memory but are not saved, and False is returned after the
            ' dialog.
            For Each node As XmlElement In doc.DocumentElement.GetElementsByTagName("appuntamento")
                ' The appointment's date with its ora_fine is compared. Both strings are parsed
                ' with the current culture. Equal times do not count as past, and nothing is ever
                ' set back to "futuro".
                If DateTime.Parse(node("data").InnerText & " " & node("ora_fine").InnerText) < DateTime.Parse(data) Then
                    node("stato").InnerText = "passato"
                End If
            Next
            Salva()
            Return True
        Catch ex As Exception
            Dim wg = New garvato.TalteLor(False)
            wg.Messaggio("Si è verificato un'errore: " & ex.StackTrace & ex.Message)
            wg.ShowDialog()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Marks the first appointment with that id as past. If the id is not found, it still saves and
    ''' returns True.
    ''' </summary>
    Public Function SegnaPassato(id As String)
        Try
            For Each node As XmlElement In doc.DocumentElement.GetElementsByTagName("appuntamento")
                If node("id").InnerText = id Then
                    node("stato").InnerText = "passato"
                    Exit For
                End If
            Next
            Salva()
            Return True
        Catch ex As Exception
            Dim wg = New garvato.TalteLor(False)
            wg.Messaggio("Si è verificato un'errore: " & ex.StackTrace & ex.Message)
            wg.ShowDialog()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Filters on the exact stato text "passato"; elements with any other stato text appear in
    ''' neither this list nor the futuro one.
    ''' </summary>
    Public Function OttieniAppuntamentiPassati() As List(Of Appuntamento)
        Try
            Dim appuntamentiPassati As List(Of Appuntamento) = New List(Of Appuntamento)()

            For Each node As XmlElement In doc.DocumentElement.GetElementsByTagName("appuntamento")
                Dim statoAppuntamento As String = node("stato").InnerText
                If statoAppuntamento = "passato" Then
                    Dim appuntamento As Appuntamento = New Appuntamento
                    appuntamento.Id = node("id").InnerText
                    appuntamento.Oggetto = node("oggetto").InnerText
                    appuntamento.Nome = node("nome").InnerText
                    appuntamento.OraInizio = node("ora_inizio").InnerText
                    appuntamento.OraFine = node("ora_fine").InnerText
                    appuntamento.Note = node("note").InnerText
                    appuntamento.Stato = node("stato").InnerText
                    appuntamento.Preavviso = Integer.Parse(node("preavviso").InnerText)
                    appuntamento.Frequenza = DirectCast([Enum].Parse(GetType(Frequenza), node("frequenza").InnerText), Frequenza)
                    appuntamento.Data = node("data").InnerText
                    Dim categoriaNode As XmlElement = node("categoria")
                    If categoriaNode IsNot Nothing Then
                        appuntamento.Categoria = categoriaNode.InnerText
                    End If
                    appuntamentiPassati.Add(appuntamento)

                End If
            Next

            Return appuntamentiPassati
        Catch ex As Exception
            Dim wg = New garvato.TalteLor(False)
            wg.Messaggio("Si è verificato un'errore: " & ex.StackTrace & ex.Message)
            wg.ShowDialog()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Selects only stato "futuro", the value every new appointment gets, and leaves out any
    ''' appointment already marked "passato".
    ''' </summary>
    Public Function OttieniAppuntamentiFuturi() As List(Of Appuntamento)
        Try
            Dim appuntamentiFuturi As List(Of Appuntamento) = New List(Of Appuntamento)()

            For Each node As XmlElement In doc.DocumentElement.GetElementsByTagName("appuntamento")
                Dim statoAppuntamento As String = node("stato").InnerText
                If statoAppuntamento = "futuro" Then
                    Dim appuntamento As Appuntamento = New Appuntamento
                    appuntamento.Id = node("id").InnerText
                    appuntamento.Oggetto = node("oggetto").InnerText
                    appuntamento.Nome = node("nome").InnerText
                    appuntamento.OraInizio = node("ora_inizio").InnerText
                    appuntamento.OraFine = node("ora_fine").InnerText
                    appuntamento.Note = node("note").InnerText
                    appuntamento.Stato = node("stato").InnerText
                    appuntamento.Preavviso = Integer.Parse(node("preavviso").InnerText)
                    appuntamento.Frequenza = DirectCast([Enum].Parse(GetType(Frequenza), node("frequenza").InnerText), Frequenza)
                    appuntamento.Data = node("data").InnerText
                    Dim categoriaNode As XmlElement = node("categoria")
                    If categoriaNode IsNot Nothing Then
                        appuntamento.Categoria = categoriaNode.InnerText
                    End If
                    appuntamentiFuturi.Add(appuntamento)
                End If
            Next
            Return appuntamentiFuturi
        Catch ex As Exception
            Dim wg = New garvato.TalteLor(False)
            wg.Messaggio("Si è verificato un'errore: " & ex.StackTrace & ex.Message)
            wg.ShowDialog()
            Return Nothing
        End Try
    End Function


End Class
