Imports System.Xml.Serialization

''' <summary>
''' Every search below calls LeggiXml, so the whole XML file is read and deserialized again on each
''' call; nothing is cached, and a change to the file shows on the next search.
''' </summary>
Public Class CLSComuni
    Private xmlFilePath As String

    Public Sub New(ByVal xmlFilePath As String)
        Me.xmlFilePath = xmlFilePath
    End Sub

    ''' <summary>
    ''' XmlSerializer for List(Of Comune) expects a root ArrayOfComune element with one Comune
    ''' element per record, each property a child element of the same name; a missing file or
    ''' malformed XML throws out of here to the caller.
    ''' </summary>
    Private Function LeggiXml() As List(Of Comune)
        Dim comuni As List(Of Comune) = New List(Of Comune)()

        Dim serializer As New XmlSerializer(GetType(List(Of Comune)))

        Using reader As New IO.StreamReader(xmlFilePath)
            comuni = DirectCast(serializer.Deserialize(reader), List(Of Comune))
        End Using

        Return comuni
    End Function

    ''' <summary>
    ''' Matches a case-insensitive substring of DenominazioneIta, so "roma" finds both "Roma" and
    ''' "Romano"; an empty name matches every record, because IndexOf of an empty string gives 0.
    ''' Rows keep file order.
    ''' </summary>
    Public Function CercaPerNome(ByVal nome As String) As List(Of ComuneElenco)
        Dim comuni As List(Of Comune) = LeggiXml()
        Dim elenco As New List(Of ComuneElenco)
        Dim elencoelementi As New HashSet(Of Comune)(New ComuneComparer())
        For Each voce As Comune In comuni
            If voce.DenominazioneIta.IndexOf(nome, StringComparison.OrdinalIgnoreCase) >= 0 Then
                ' Add gives False for a record equal, in all 15 fields ComuneComparer checks, to
                ' one already listed, so such repeats yield one row.
                If elencoelementi.Add(voce) Then
                    elenco.Add(New ComuneElenco() With {.Nome = voce.DenominazioneIta, .Cap = voce.Cap, .CodiceIstat = voce.CodiceIstat})
                End If
            End If
        Next
        Return elenco
    End Function

    ''' <summary>
    ''' First record in file order whose Cap equals cap; as VB treats Nothing as equal to an empty
    ''' string, a record without Cap matches cap "". Gives Nothing when none matches.
    ''' </summary>
    Public Function CercaPerCap(ByVal cap As String) As Comune
        Dim comuni As List(Of Comune) = LeggiXml()

        For Each voce As Comune In comuni
            If voce.Cap = cap Then
                Return voce
            End If
        Next

        Return Nothing ' Nessun comune trovato per il CAP specificato
    End Function

    ''' <summary>
    ''' Found by the ISTAT code, as several municipalities can share one postal code.
    ''' </summary>
    Public Function VisualizzaDettaglio(ByVal codice As String) As Comune
        ' FirstOrDefault gives Nothing for an unknown code, which MenuComune.visualizza turns into
        ' its not-found message.
        Return LeggiXml().FirstOrDefault(Function(voce) voce.CodiceIstat = codice)
    End Function
End Class
''' <summary>
''' Every field, coordinates and area included, is kept as the text written in the XML; nothing is
''' parsed as a number.
''' </summary>
Public Class Comune
    Public Property CodiceIstat As String
    Public Property DenominazioneItaAltra As String
    Public Property DenominazioneIta As String
    Public Property DenominazioneAltra As String
    Public Property Cap As String
    Public Property SiglaProvincia As String
    Public Property DenominazioneProvincia As String
    Public Property TipologiaProvincia As String
    Public Property CodiceRegione As String
    Public Property DenominazioneRegione As String
    Public Property TipologiaRegione As String
    Public Property RipartizioneGeografica As String
    Public Property FlagCapoluogo As String
    Public Property CodiceBelfiore As String
    Public Property Lat As String
    Public Property Lon As String
    Public Property SuperficieKmq As String
End Class

Public Class ComuneElenco
    Public Property Nome As String
    Public Property Cap As String
    Public Property CodiceIstat As String
End Class
''' <summary>
''' Compares 15 of the 17 Comune properties: DenominazioneItaAltra and DenominazioneAltra are left
''' out, so records differing only there count as one.
''' </summary>
Public Class ComuneComparer
    Implements IEqualityComparer(Of Comune)

    Public Overloads Function Equals(ByVal x As Comune, ByVal y As Comune) As Boolean Implements IEqualityComparer(Of Comune).Equals
        Return x.CodiceIstat = y.CodiceIstat AndAlso
               x.DenominazioneIta = y.DenominazioneIta AndAlso
               x.Cap = y.Cap AndAlso
               x.SiglaProvincia = y.SiglaProvincia AndAlso
               x.DenominazioneProvincia = y.DenominazioneProvincia AndAlso
               x.TipologiaProvincia = y.TipologiaProvincia AndAlso
               x.CodiceRegione = y.CodiceRegione AndAlso
               x.DenominazioneRegione = y.DenominazioneRegione AndAlso
               x.TipologiaRegione = y.TipologiaRegione AndAlso
               x.RipartizioneGeografica = y.RipartizioneGeografica AndAlso
               x.FlagCapoluogo = y.FlagCapoluogo AndAlso
               x.CodiceBelfiore = y.CodiceBelfiore AndAlso
               x.Lat = y.Lat AndAlso
               x.Lon = y.Lon AndAlso
               x.SuperficieKmq = y.SuperficieKmq
    End Function

    ''' <summary>
    ''' Each of those 15 properties must be set when a record is hashed, as GetHashCode on Nothing
    ''' throws; equal records get equal hashes because the same fields are combined.
    ''' </summary>
    Public Overloads Function GetHashCode(ByVal obj As Comune) As Integer Implements IEqualityComparer(Of Comune).GetHashCode
        Return obj.CodiceIstat.GetHashCode() Xor
               obj.DenominazioneIta.GetHashCode() Xor
               obj.Cap.GetHashCode() Xor
               obj.SiglaProvincia.GetHashCode() Xor
               obj.DenominazioneProvincia.GetHashCode() Xor
               obj.TipologiaProvincia.GetHashCode() Xor
               obj.CodiceRegione.GetHashCode() Xor
               obj.DenominazioneRegione.GetHashCode() Xor
               obj.TipologiaRegione.GetHashCode() Xor
               obj.RipartizioneGeografica.GetHashCode() Xor
               obj.FlagCapoluogo.GetHashCode() Xor
               obj.CodiceBelfiore.GetHashCode() Xor
               obj.Lat.GetHashCode() Xor
               obj.Lon.GetHashCode() Xor
               obj.SuperficieKmq.GetHashCode()
    End Function
End Class
