Imports System.IO
Imports System.Xml.Serialization
Imports System.Security.Cryptography
Imports System.Text

Class CLSDati

    ''' <summary>
    ''' In-memory copy of every stored item. It starts empty and only CaricaDati fills it from disk,
    ''' while each change below rewrites the whole list to the data file. CaricaDati must therefore
    ''' run with the right password before any change, or the file is overwritten with only what
    ''' this instance holds.
    ''' </summary>
    Private dati As New List(Of Dato)()
    ''' <summary>
    ''' The data file and both key files share one folder under the user's Personal folder, so
    ''' creating the data file's directory in AssicuraCartellaEsiste also covers the two key paths.
    ''' </summary>
    Private filePath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "synotor\riservati\dati.xml")
    Private privateKeyPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "synotor\riservati\privateKey.xml")
    Private publicKeyPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "synotor\riservati\publicKey.xml")

    Public Sub New()
        Try
            ' AssicuraCartellaEsiste logs and swallows its own errors, so construction goes on
            ' even when the folder cannot be created, and the later file calls fail instead.
            AssicuraCartellaEsiste()
        Catch ex As Exception
            Dim logg As New garvato.Logger
            logg.ScriviLog(ex.Message & ex.StackTrace)
        End Try
    End Sub

    Public Function ImpostaPassword(nuovaPassword As String) As Boolean
        Try
            ' A rejected password returns False before GeneraChiavi runs, so existing key files
            ' stay untouched.
            If Not VerificaSicurezzaPassword(nuovaPassword) Then
                Throw New ArgumentException("La password non soddisfa i requisiti di sicurezza.")
            End If

            ' Any existing key pair is replaced. GeneraChiavi writes a fresh pair in plain text
            ' and ProteggiChiavePrivata then encrypts the private half in place, so these two
            ' calls must stay in this order.
            GeneraChiavi()
            ProteggiChiavePrivata(nuovaPassword)
            Return True
        Catch ex As Exception
            Dim logg As New garvato.Logger
            logg.ScriviLog(ex.Message & ex.StackTrace)
            Return False
        End Try
    End Function

    Public Function ModificaPassword(vecchiaPassword As String, nuovaPassword As String) As Boolean
        Try
            ' A wrong old password stops here, before any file is read or written.
            If Not VerificaPassword(vecchiaPassword) Then
                Throw New UnauthorizedAccessException("Password errata.")
            End If

            If Not VerificaSicurezzaPassword(nuovaPassword) Then
                Throw New ArgumentException("La nuova password non soddisfa i requisiti di sicurezza.")
            End If

            ' The data are read with the old password and saved with the new one before the key
            ' changes, so a failure leaves the key and the data as they were.
            Dim chiavePrivata() As Byte = Decripta(File.ReadAllBytes(privateKeyPath), vecchiaPassword)
            If Not CaricaDati(vecchiaPassword) Then
                Throw New InvalidDataException("I dati non sono leggibili con la password attuale.")
            End If
            SalvaDati(nuovaPassword)
            ' The raw private key bytes decrypted above are encrypted again with the new password,
            ' so from here on VerificaPassword accepts the new password and rejects the old one.
            File.WriteAllBytes(privateKeyPath, Cripta(chiavePrivata, nuovaPassword))
            Return True
        Catch ex As Exception
            Dim logg As New garvato.Logger
            logg.ScriviLog(ex.Message & ex.StackTrace)
            Return False
        End Try
    End Function

    Public Function AggiungiDato(dato As Dato, pwd As String) As Boolean
        Try
            If VerificaPassword(pwd) Then
                ' Any Id already set on dato is replaced by the next free number, and the caller
                ' sees the assigned Id only through the same Dato object.
                dato.Id = OttieniProssimoId()
                dati.Add(dato)
                SalvaDati(pwd)
                Return True
            Else
                Throw New UnauthorizedAccessException("Password errata.")
            End If
        Catch ex As Exception
            Dim logg As New garvato.Logger
            logg.ScriviLog(ex.Message & ex.StackTrace)
            Return False
        End Try
    End Function

    Public Function AggiungiValore(idDato As Integer, valore As Valore, pwd As String) As Boolean
        Try
            If VerificaPassword(pwd) Then
                Dim datoEsistente = dati.FirstOrDefault(Function(d) d.Id = idDato)
                ' An unknown idDato skips the add and leaves the Try without a Return, so the
                ' function yields the Boolean default False and logs nothing.
                If datoEsistente IsNot Nothing Then
                    datoEsistente.Valori.Add(valore)
                    SalvaDati(pwd)
                    Return True
                End If
            Else
                Throw New UnauthorizedAccessException("Password errata.")
            End If
        Catch ex As Exception
            Dim logg As New garvato.Logger
            logg.ScriviLog(ex.Message & ex.StackTrace)
            Return False
        End Try
    End Function

    Public Function ModificaDato(id As Integer, nuovoDato As Dato, pwd As String) As Boolean
        Try
            If VerificaPassword(pwd) Then
                Dim esistenteDato = dati.FirstOrDefault(Function(d) d.Id = id)
                If esistenteDato IsNot Nothing Then
                    ' Only Nome and Valori are copied and the existing Id stays. Valori becomes
                    ' the same list object held by nuovoDato, so later changes to that list also
                    ' change the stored item in memory.
                    esistenteDato.Nome = nuovoDato.Nome
                    esistenteDato.Valori = nuovoDato.Valori
                    SalvaDati(pwd)
                    Return True
                End If
            Else
                Throw New UnauthorizedAccessException("Password errata.")
            End If
        Catch ex As Exception
            Dim logg As New garvato.Logger
            logg.ScriviLog(ex.Message & ex.StackTrace)
            Return False
        End Try
    End Function

    Public Function EliminaDato(id As Integer, pwd As String) As Boolean
        Try
            ' Verifica della password prima della rimozione
            If VerificaPassword(pwd) Then
                ' RemoveAll drops every item with this Id and still succeeds when none matches, so
                ' True does not mean something was deleted; the list is saved either way.
                dati.RemoveAll(Function(d) d.Id = id)
                SalvaDati(pwd) ' Salva i dati aggiornati con la password
                Return True
            Else
                Throw New UnauthorizedAccessException("Password errata.")
            End If
        Catch ex As Exception
            Dim logg As New garvato.Logger
            logg.ScriviLog(ex.Message & ex.StackTrace)
            Return False
        End Try
    End Function

    Public Function VisualizzaDato(id As Integer, pwd As String) As Dato
        Try
            If VerificaPassword(pwd) Then
                ' The stored instance is returned, not a copy. A caller's edits change dati in
                ' memory and reach the file only when another method next saves.
                Return dati.FirstOrDefault(Function(d) d.Id = id) ' Restituisce il dato se trovato, altrimenti null
            Else
                Throw New UnauthorizedAccessException("Password errata.")
            End If
        Catch ex As Exception
            Dim logg As New garvato.Logger
            logg.ScriviLog(ex.Message & ex.StackTrace)
            Return Nothing
        End Try
    End Function

    Public Function ElencoDati(pwd As String) As List(Of elencodato)
        Try
            If VerificaPassword(pwd) Then
                ' Only Id and Nome are projected, so the listing never exposes Valori. An empty
                ' store gives an empty list, while a wrong password gives Nothing.
                Return dati.Select(Function(d) New elencodato With {.Id = d.Id, .Nome = d.Nome}).ToList()
            Else
                Throw New UnauthorizedAccessException("Password errata.")
            End If
        Catch ex As Exception
            Dim logg As New garvato.Logger
            logg.ScriviLog(ex.Message & ex.StackTrace)
            Return Nothing
        End Try
    End Function

    Public Function VisualizzaValori(id As Integer, pwd As String) As List(Of Valore)
        Try
            ' Verifica della password prima della visualizzazione dei valori
            If VerificaPassword(pwd) Then
                Dim trovato = dati.FirstOrDefault(Function(d) d.Id = id)
                ' When no item has this Id the function ends without a Return and yields Nothing,
                ' the same result as a wrong password.
                If trovato IsNot Nothing Then
                    Return trovato.Valori ' Restituisce i valori del dato
                End If
            Else
                Throw New UnauthorizedAccessException("Password errata.")
            End If
        Catch ex As Exception
            Dim logg As New garvato.Logger
            logg.ScriviLog(ex.Message & ex.StackTrace)
        End Try
    End Function

    Public Function PasswordImpostata() As Boolean
        Try
            ' A password counts as set when both key files exist; their content is not checked
            ' here.
            If File.Exists(privateKeyPath) AndAlso File.Exists(publicKeyPath) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Dim logg As New garvato.Logger
            logg.ScriviLog(ex.Message & ex.StackTrace)
            Return False
        End Try
    End Function

    Public Function VerificaPasswordCorretta(pwd As String) As Boolean
        Try
            ' VerificaPassword already turns every failure into False, so this handler is not
            ' reached by its errors.
            Return VerificaPassword(pwd)
        Catch ex As Exception
            Dim logg As New garvato.Logger
            logg.ScriviLog(ex.Message & ex.StackTrace)
        End Try
    End Function

    ''' <summary>
    ''' False when the data file is there but can't be read.
    ''' </summary>
    Public Function CaricaDati(password As String) As Boolean
        ' A missing data file counts as success and leaves dati as it is. With a wrong password
        ' Decripta returns Nothing or garbled bytes, so the stream or Deserialize fails. The
        ' handler then returns False and dati is not changed.
        Try
            If File.Exists(filePath) Then
                Dim encryptedData() As Byte = File.ReadAllBytes(filePath)
                Dim decryptedData() As Byte = Decripta(encryptedData, password)

                Dim serializer As New XmlSerializer(GetType(List(Of Dato)))
                Using flusso As New MemoryStream(decryptedData)
                    dati = CType(serializer.Deserialize(flusso), List(Of Dato))
                End Using
            End If
            Return True
        Catch ex As Exception
            Dim logg As New garvato.Logger
            logg.ScriviLog(ex.Message & ex.StackTrace)
            Return False
        End Try
    End Function

    Private Sub AssicuraCartellaEsiste()
        Try
            Dim directoryPath As String = Path.GetDirectoryName(filePath)
            If Not Directory.Exists(directoryPath) Then
                Directory.CreateDirectory(directoryPath)
            End If
        Catch ex As Exception
            Dim logg As New garvato.Logger
            logg.ScriviLog(ex.Message & ex.StackTrace)
        End Try
    End Sub

    Private Sub GeneraChiavi()
        Try
            ' ToXmlString(True) includes the private parameters of this 4096-bit pair, and
            ' ToXmlString(False) includes only the public ones. Both are written as plain XML
            ' text.
            Using rsaProvider As New RSACryptoServiceProvider(4096)
                Dim privateKey As String = rsaProvider.ToXmlString(True)
                Dim publicKey As String = rsaProvider.ToXmlString(False)

                File.WriteAllText(privateKeyPath, privateKey)
                File.WriteAllText(publicKeyPath, publicKey)
            End Using
        Catch ex As Exception
            Dim logg As New garvato.Logger
            logg.ScriviLog(ex.Message & ex.StackTrace)
            ' The caller reports the failure instead of success.
            Throw
        End Try
    End Sub

    Private Sub ProteggiChiavePrivata(password As String)
        Try
            ' Reads back the plain XML just written by GeneraChiavi and overwrites the same file
            ' with its encrypted bytes. It must run exactly once after each key generation,
            ' because a second run would encrypt already encrypted bytes.
            Dim privateKey As String = File.ReadAllText(privateKeyPath)
            Dim encryptedPrivateKey() As Byte = Cripta(Encoding.UTF8.GetBytes(privateKey), password)
            File.WriteAllBytes(privateKeyPath, encryptedPrivateKey)
        Catch ex As Exception
            Dim logg As New garvato.Logger
            logg.ScriviLog(ex.Message & ex.StackTrace)
            ' The caller reports the failure instead of success.
            Throw
        End Try
    End Sub

    Private Function VerificaPassword(password As String) As Boolean
        Try
            ' The password is judged correct when the stored private key decrypts and parses as
            ' RSA key XML. A missing key file throws here. A wrong password usually makes Decripta
            ' hit a padding error and return Nothing, so GetString fails. If the padding happens
            ' to pass, FromXmlString rejects the garbled text. Each path ends in False.
            Dim encryptedPrivateKeyBytes() As Byte = File.ReadAllBytes(privateKeyPath)
            Dim privateKey As String = Encoding.UTF8.GetString(Decripta(encryptedPrivateKeyBytes, password))

            Using rsaProvider As New RSACryptoServiceProvider()
                rsaProvider.FromXmlString(privateKey)
            End Using

            Return True
        Catch ex As CryptographicException
            Dim logg As New garvato.Logger
            logg.ScriviLog(ex.Message & ex.StackTrace)
            Return False
        Catch ex As Exception
            Dim logg As New garvato.Logger
            logg.ScriviLog(ex.Message & ex.StackTrace)
            Return False
        End Try
    End Function

    Private Sub SalvaDati(password As String)
        Try
            Dim serializer As New XmlSerializer(GetType(List(Of Dato)))
            Using flusso As New MemoryStream()
                ' The whole list is serialized to XML in memory and encrypted with the given
                ' password, and the result replaces the previous file completely.
                serializer.Serialize(flusso, dati)
                Dim encryptedData() As Byte = Cripta(flusso.ToArray(), password)
                File.WriteAllBytes(filePath, encryptedData)
            End Using
        Catch ex As Exception
            Dim logg As New garvato.Logger
            logg.ScriviLog(ex.Message & ex.StackTrace)
            ' The caller reports the failure instead of success.
            Throw
        End Try
    End Sub

    Private Function OttieniProssimoId() As Integer
        Try
            If dati.Any() Then
                ' The next Id is the current maximum plus one: Ids 1, 2 and 5 give 6. After 5 is
                ' deleted the next one is 3, so the highest Id can be reused once its item is
                ' removed.
                Return dati.Max(Function(d) d.Id) + 1
            Else
                Return 1
            End If
        Catch ex As Exception
            Dim logg As New garvato.Logger
            logg.ScriviLog(ex.Message & ex.StackTrace)
        End Try
    End Function

    Private Function Cripta(input() As Byte, password As String) As Byte()
        Try
            Using aesAlg As New AesManaged()
                ' The key is the 32-byte SHA-256 of the password, which selects AES-256. Decripta
                ' derives the key and the IV the same way, and any difference between the two
                ' makes decryption fail.
                aesAlg.Key = GeneraChiave(password)
                aesAlg.IV = New Byte(15) {} ' Inizializza IV vuoto

                Dim encryptor As ICryptoTransform = aesAlg.CreateEncryptor(aesAlg.Key, aesAlg.IV)

                Using flusso As New MemoryStream()
                    Using flussoCripto As New CryptoStream(flusso, encryptor, CryptoStreamMode.Write)
                        flussoCripto.Write(input, 0, input.Length)
                    End Using
                    ' The CryptoStream is disposed before ToArray because closing it writes the
                    ' final padded block, and reading flusso inside the inner Using would lose
                    ' that block.
                    Return flusso.ToArray()
                End Using
            End Using
        Catch ex As Exception
            Dim logg As New garvato.Logger
            logg.ScriviLog(ex.Message & ex.StackTrace)
        End Try
    End Function

    Private Function Decripta(input() As Byte, password As String) As Byte()
        Try
            Using aesAlg As New AesManaged()
                aesAlg.Key = GeneraChiave(password)
                aesAlg.IV = New Byte(15) {} ' Inizializza IV vuoto

                Dim decryptor As ICryptoTransform = aesAlg.CreateDecryptor(aesAlg.Key, aesAlg.IV)

                Using flusso As New MemoryStream(input)
                    Using flussoCripto As New CryptoStream(flusso, decryptor, CryptoStreamMode.Read)
                        Using lettore As New BinaryReader(flussoCripto)
                            ' ReadBytes stops at the end of the stream. Padding only adds bytes,
                            ' so input.Length is at least the plaintext length, and asking for
                            ' that many returns the whole plaintext: 32 encrypted bytes give back
                            ' at most 31. On failure the handler logs and the function returns
                            ' Nothing.
                            Return lettore.ReadBytes(input.Length)
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Dim logg As New garvato.Logger
            logg.ScriviLog(ex.Message & ex.StackTrace)
        End Try
    End Function

    Private Function GeneraChiave(password As String) As Byte()
        Try
            ' The same password always yields the same 32-byte key. A null password fails in
            ' GetBytes, so Nothing is returned and the caller's Key assignment then fails.
            Using hasher As SHA256 = SHA256.Create()
                Return hasher.ComputeHash(Encoding.UTF8.GetBytes(password))
            End Using
        Catch ex As Exception
            Dim logg As New garvato.Logger
            logg.ScriviLog(ex.Message & ex.StackTrace)
        End Try
    End Function

    Private Function VerificaSicurezzaPassword(password As String) As Boolean
        Try
            ' The five tests are joined with And, which does not short-circuit, so every test
            ' runs. For example, "Abcdef12!" passes with an upper and a lower letter, two digits,
            ' one symbol and nine characters, while "Abcdefg1!" fails on its single digit. A null
            ' password throws, is logged, and yields False.
            Return password.Any(Function(c) Char.IsUpper(c)) And
               password.Any(Function(c) Char.IsLower(c)) And
               password.Count(Function(c) Char.IsDigit(c)) >= 2 And
               password.Any(Function(c) Not Char.IsLetterOrDigit(c)) And
               password.Length >= 8
        Catch ex As Exception
            Dim logg As New garvato.Logger
            logg.ScriviLog(ex.Message & ex.StackTrace)
        End Try
    End Function
End Class
