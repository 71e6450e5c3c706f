Imports System.IO

Public Class DatiRiservatiTests
    <Fact>
    Public Sub PasswordRegoleAccessoEDatiCifratiSulDisco()
        Dim cartella = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "synotor", "riservati")
        Dim copia = cartella & "-prova-" & Guid.NewGuid().ToString("N")
        ' An existing data folder is moved aside so the test starts with no password, and it is
        ' moved back in Finally.
        If Directory.Exists(cartella) Then Directory.Move(cartella, copia)
        Try
            Dim riservati As New CLSDati
            ' A password the rules reject is not stored: none is set afterward.
            Assert.False(riservati.ImpostaPassword("debole1!"))
            Assert.False(riservati.PasswordImpostata())
            Assert.True(riservati.ImpostaPassword("Sicura#2026pw"))
            Assert.False(riservati.VerificaPasswordCorretta("Sbagliata#2026"))
            Dim carta As New Dato With {.Nome = "Carta di credito"}
            carta.Valori.Add(New Valore With {.Nome = "Numero", .t = "4111222233334444"})
            Assert.True(riservati.AggiungiDato(carta, "Sicura#2026pw"))
            ' A wrong password blocks adding, even with a valid item.
            Assert.False(riservati.AggiungiDato(New Dato With {.Nome = "Altro"}, "Sbagliata#2026"))
            ' The card number must not appear in the file as plain text.
            Assert.DoesNotContain("4111222233334444", File.ReadAllText(Path.Combine(cartella, "dati.xml")))

            Dim riletti As New CLSDati
            ' A fresh CLSDati reads the file back with the password.
            riletti.CaricaDati("Sicura#2026pw")
            Dim elenco = Assert.Single(riletti.ElencoDati("Sicura#2026pw"))
            Assert.Equal("Carta di credito", elenco.Nome)
            Assert.Equal("4111222233334444", riletti.VisualizzaDato(elenco.Id, "Sicura#2026pw").Valori.Single().t)
            ' A wrong password gives Nothing, not an empty list.
            Assert.Null(riletti.ElencoDati("Sbagliata#2026"))

            ' A data file that can't be read is not overwritten by a password change, and the
            ' password stays the same.
            Dim dati = Path.Combine(cartella, "dati.xml")
            File.WriteAllText(dati, "non cifrato")
            Assert.False(riletti.ModificaPassword("Sicura#2026pw", "Nuova#2027pw"))
            Assert.Equal("non cifrato", File.ReadAllText(dati))
            Assert.True(riletti.VerificaPasswordCorretta("Sicura#2026pw"))
            ' Nor is a data item reported added when the file can't be written.
            File.Delete(dati)
            ' A folder at the file's path makes the write fail.
            Directory.CreateDirectory(dati)
            Assert.False(riletti.AggiungiDato(New Dato With {.Nome = "Altro"}, "Sicura#2026pw"))
        Finally
            ' The test's folder is deleted first, since Directory.Move fails when the target
            ' already exists.
            If Directory.Exists(cartella) Then Directory.Delete(cartella, True)
            If Directory.Exists(copia) Then Directory.Move(copia, cartella)
        End Try
    End Sub
End Class
