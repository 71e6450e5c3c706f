' Turns a semicolon-separated table into an XML file: ConvertCsvToXml reads every data row into a
' list of Comune objects with LeggiCsv, then hands that list to ScriviXml to serialize. It returns
' True whenever neither step throws, so read or write failures reach the caller as exceptions
' rather than as False.
Imports System.IO
Imports System.Xml.Serialization

Public Class CsvToXmlConverter
    Public Function ConvertCsvToXml(csvFilePath As String, xmlFilePath As String) As Boolean
        ' Leggi i dati dal file CSV
        Dim comuni As List(Of Comune) = LeggiCsv(csvFilePath)

        ' Scrivi i dati in un file XML
        ScriviXml(comuni, xmlFilePath)

        ' Operazioni completate con successo
        Return True
    End Function

    Private Function LeggiCsv(filePath As String) As List(Of Comune)
        Dim comuni As List(Of Comune) = New List(Of Comune)()

        Using reader As StreamReader = New StreamReader(filePath)
            ' The first line is taken as the header and never becomes a record; an empty file
            ' gives Nothing here, so the Split below throws.
            Dim headerLine As String = reader.ReadLine()
            Dim headers As String() = headerLine.Split(";"c)

            While Not reader.EndOfStream
                Dim line As String = reader.ReadLine()
                ' Columns map by position, not by header name: a row with fewer than 17 fields,
                ' such as "A;B", throws at values(2), and extra fields are ignored.
                Dim values As String() = line.Split(";"c)
                Dim comune As Comune = New Comune() With {
                    .CodiceIstat = values(0),
                    .DenominazioneItaAltra = values(1),
                    .DenominazioneIta = values(2),
                    .DenominazioneAltra = values(3),
                    .Cap = values(4),
                    .SiglaProvincia = values(5),
                    .DenominazioneProvincia = values(6),
                    .TipologiaProvincia = values(7),
                    .CodiceRegione = values(8),
                    .DenominazioneRegione = values(9),
                    .TipologiaRegione = values(10),
                    .RipartizioneGeografica = values(11),
                    .FlagCapoluogo = values(12),
                    .CodiceBelfiore = values(13),
                    .Lat = values(14),
                    .Lon = values(15),
                    .SuperficieKmq = values(16)
                }

                comuni.Add(comune)
            End While
        End Using

        Return comuni
    End Function

    Private Sub ScriviXml(comuni As List(Of Comune), filePath As String)
        Dim serializer As XmlSerializer = New XmlSerializer(GetType(List(Of Comune)))

        Using writer As StreamWriter = New StreamWriter(filePath)
            serializer.Serialize(writer, comuni)
        End Using
    End Sub

End Class
