''' <summary>
''' Drives forms as the keyboard does: Premi passes a key through the same pre-processing
''' (ProcessCmdKey) as a real key press, Sposta and Apri move the cursor of the focused list, and
''' Xdotool presses real keys on the X display, where the keyboard hook reads them.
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

    ''' <summary>
    ''' Holds the real Alt key down on the X display while the key passes through pre-processing,
    ''' as the options menus read Alt from the live keyboard state.
    ''' </summary>
    Public Sub PremiAlt(finestra As Form)
        Xdotool("keydown alt")
        Attendi(Function() Control.ModifierKeys.HasFlag(Keys.Alt))
        Premi(finestra, Keys.Menu)
        Xdotool("keyup alt")
        Attendi(Function() Not Control.ModifierKeys.HasFlag(Keys.Alt))
    End Sub

    ''' <summary>
    ''' Runs the steps one by one on the forms' thread, from inside whatever window loop is running
    ''' then: a step may open a modal window, and the next step acts in it. A step starts once the
    ''' one before has ended or has opened a new modal window.
    ''' </summary>
    Public Sub Passi(ParamArray passi As Action())
        Dim inCorso = False
        Dim modali As New List(Of Form)
        Dim aperte = Function() Application.OpenForms.Cast(Of Form)().Where(Function(finestra) finestra.Visible AndAlso finestra.Modal).ToList()
        Dim prepara As Action(Of Integer) = Nothing
        prepara = Sub(indice)
                      If indice = passi.Length Then Return
                      Dim attesa As New Timer With {.Interval = 300}
                      AddHandler attesa.Tick, Sub()
                                                  If inCorso AndAlso aperte().All(Function(finestra) modali.Contains(finestra)) Then Return
                                                  attesa.Dispose()
                                                  prepara(indice + 1)
                                                  modali = aperte()
                                                  inCorso = True
                                                  passi(indice)()
                                                  inCorso = False
                                              End Sub
                      attesa.Start()
                  End Sub
        prepara(0)
    End Sub

    Public Sub Sposta(finestra As Form, indice As Integer)
        CType(Attivo(finestra), ListBox).SelectedIndex = indice
    End Sub

    ''' <summary>
    ''' Puts the cursor on the entry with this text and presses Enter.
    ''' </summary>
    Public Sub Apri(finestra As Form, testo As String)
        Dim lista = CType(Attivo(finestra), ListBox)
        lista.SelectedIndex = lista.Items.IndexOf(testo)
        Premi(finestra, Keys.Enter)
    End Sub

    Public Function Voci(finestra As Form) As List(Of String)
        Return CType(Attivo(finestra), ListBox).Items.Cast(Of Object)().Select(Function(v) v.ToString()).ToList()
    End Function

    Public Sub Xdotool(argomenti As String)
        Using processo = Process.Start(New ProcessStartInfo("xdotool", argomenti) With {.UseShellExecute = False})
            processo.WaitForExit()
        End Using
    End Sub

    ''' <summary>
    ''' From a worker thread, once a form of type T is shown and has the focus, presses each key
    ''' sequence on the X display, while the test's thread runs the forms.
    ''' </summary>
    Public Sub DopoFinestra(Of T As Form)(ParamArray tasti As String())
        Dim lavoro As New Threading.Thread(Sub()
                                               Dim limite = DateTime.Now.AddSeconds(10)
                                               Do Until Mostrata(Of T)() OrElse DateTime.Now > limite
                                                   Threading.Thread.Sleep(50)
                                               Loop
                                               Threading.Thread.Sleep(300)
                                               For Each tasto In tasti
                                                   Xdotool(tasto)
                                               Next
                                           End Sub)
        lavoro.Start()
    End Sub

    Private Function Mostrata(Of T As Form)() As Boolean
        Try
            Return Application.OpenForms.OfType(Of T)().Any(Function(finestra) finestra.Visible AndAlso finestra.ContainsFocus)
        Catch ex As InvalidOperationException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs azione and closes every message that opens meanwhile or in the half second after it,
    ''' modal ones included; returns their texts.
    ''' </summary>
    Public Function MessaggiDurante(azione As Action) As List(Of String)
        Dim testi As New List(Of String)
        Dim chiudi As New Timer With {.Interval = 100}
        AddHandler chiudi.Tick, Sub()
                                    For Each messaggio In Application.OpenForms.OfType(Of garvato.TalteLor)().Where(Function(f) f.Visible).ToList()
                                        testi.Add(messaggio.Controls.OfType(Of Label)().First().Text)
                                        messaggio.Close()
                                    Next
                                End Sub
        chiudi.Start()
        azione()
        Attendi(Function() False, 500)
        chiudi.Dispose()
        Return testi
    End Function

    ''' <summary>
    ''' Lets the forms run until condizione holds, for ten seconds at most or the given milliseconds.
    ''' </summary>
    Public Function Attendi(condizione As Func(Of Boolean), Optional millisecondi As Integer = 10000) As Boolean
        Dim limite = DateTime.Now.AddMilliseconds(millisecondi)
        Do Until condizione() OrElse DateTime.Now > limite
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        Return condizione()
    End Function
End Module
