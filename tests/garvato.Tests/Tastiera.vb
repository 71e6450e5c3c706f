''' <summary>
''' Drives a form as the keyboard does: Premi passes a key through the same pre-processing
''' (ProcessCmdKey) as a real key press; Sposta moves the cursor of the focused list.
''' </summary>
Friend Module Tastiera
    Private Function Attivo(finestra As Form) As Control
        Application.DoEvents()
        Dim controllo As Control = finestra
        Do While TypeOf controllo Is ContainerControl AndAlso CType(controllo, ContainerControl).ActiveControl IsNot Nothing
            controllo = CType(controllo, ContainerControl).ActiveControl
        Loop
        Return controllo
    End Function

    Public Sub Premi(finestra As Form, tasto As Keys)
        Dim controllo = Attivo(finestra)
        Dim messaggio = Message.Create(controllo.Handle, &H100, New IntPtr(tasto), IntPtr.Zero)
        controllo.PreProcessMessage(messaggio)
        Application.DoEvents()
    End Sub

    Public Sub Sposta(finestra As Form, indice As Integer)
        CType(Attivo(finestra), ListBox).SelectedIndex = indice
    End Sub
End Module
