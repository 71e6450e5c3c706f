''' <summary>
''' Asks a yes/no question, with an optional cancel entry, through a WGMenuId menu and reports the
''' answer as a DialogResult on rispostadomanda. avvia adds the entries, hooks the menu's choice and
''' close events, then starts it synchronously; each handler raises the event and disposes the menu.
''' </summary>
Public Class WGDomanda
    Dim menu As New WGMenuId

    Public Delegate Sub rispostadomandaEventHandler(ByVal e As DialogResult)
    Public Event rispostadomanda As rispostadomandaEventHandler

    Public Sub avvia(ByVal domanda As String, Optional ByVal annullabilita As Boolean = False)

        menu.AggiungiVoce("si", "v.si")
        menu.AggiungiVoce("no", "v.no")
        If annullabilita = True Then
            menu.AggiungiVoce("Annulla", "v.annulla")
        End If

        AddHandler menu.sceltaeseguita, AddressOf scelta
        AddHandler menu.chiuso, Sub() chiudimenu()

        menu.AvviaSincrono(domanda)

    End Sub

    Private Sub scelta(ByVal id As String)


        If id = "v.si" Then
            RaiseEvent rispostadomanda(DialogResult.Yes)

        ElseIf id = "v.no" Then
            RaiseEvent rispostadomanda(DialogResult.No)

        ElseIf id = "v.annulla" Then
            RaiseEvent rispostadomanda(DialogResult.Cancel)

        End If

        menu.Dispose()


    End Sub

    ''' <summary>
    ''' Closing the menu without choosing counts as Cancel.
    ''' </summary>
    Private Sub chiudimenu()
        RaiseEvent rispostadomanda(DialogResult.Cancel)
        menu.Dispose()
    End Sub

End Class
