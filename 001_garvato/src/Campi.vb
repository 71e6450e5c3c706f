Imports System.Runtime.InteropServices
Imports System.Diagnostics
Imports System.Windows.Forms
Public Class Campi

    Dim locationlabel As Integer = 40
    Dim locationtextbox As Integer = 40
    Dim lettura As sintesivocale = sintesivocale.GetInstance()
    Private WriteLog As New Logger
    ''' <summary>
    ''' textBoxes and labels are parallel lists: index i of each belongs to the same row, and the
    ''' caption lookups depend on adding both in the same call.
    ''' </summary>
    Dim textBoxes As New List(Of TextBox)() ' Lista di tutte le TextBox
    Dim labels As New List(Of Label)()      ' Lista di tutte le Label
    Private textBoxIDs As New Dictionary(Of String, TextBox)() ' Dictionary per tenere traccia degli ID delle TextBox
    Private obbligatori As New Dictionary(Of TextBox, Boolean)() ' Dictionary per tenere traccia dei campi obbligatori
    Dim chiuso As Boolean = False
    ''' <summary>
    ''' Caption spoken when Tab is pressed. Only the focus methods in this class set it, so it
    ''' follows arrow and Enter navigation.
    ''' </summary>
    Dim testoCorrente As String = String.Empty
    ' Dichiarazione delle API
    Private Declare Auto Function SetWindowsHookEx Lib "user32.dll" (ByVal idHook As Integer, ByVal lpfn As LowLevelKeyboardProc, ByVal hMod As IntPtr, ByVal dwThreadId As UInteger) As IntPtr
    Private Declare Auto Function UnhookWindowsHookEx Lib "user32.dll" (ByVal hhk As IntPtr) As Boolean
    Private Declare Auto Function CallNextHookEx Lib "user32.dll" (ByVal hhk As IntPtr, ByVal nCode As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    Private Declare Auto Function GetModuleHandle Lib "kernel32.dll" (ByVal lpModuleName As String) As IntPtr

    <DllImport("user32.dll", EntryPoint:="SetWindowLong", SetLastError:=True)>
    Private Shared Function SetWindowLong(
    ByVal hWnd As IntPtr,
    ByVal nIndex As Integer,
    ByVal dwNewLong As Integer) As Integer
    End Function

    <DllImport("user32.dll", EntryPoint:="GetWindowLong", SetLastError:=True)>
    Private Shared Function GetWindowLong(
    ByVal hWnd As IntPtr,
    ByVal nIndex As Integer) As Integer
    End Function

    <DllImport("user32.dll", EntryPoint:="ShowWindow")>
    Private Shared Function ShowWindow(ByVal hWnd As IntPtr, ByVal nCmdShow As Integer) As Boolean
    End Function

    Private Delegate Function LowLevelKeyboardProc(ByVal nCode As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr

    Private Const WH_KEYBOARD_LL As Integer = 13
    Private Const WM_KEYDOWN As Integer = 256
    Private Const WM_SYSKEYDOWN As Integer = &H104
    Private Const VK_TAB As Integer = &H9
    Private Const VK_MENU As Integer = &H12
    Private Const VK_LMENU As Integer = &HA4
    Private Const VK_RMENU As Integer = &HA5
    Private Const GWL_STYLE As Integer = -16
    Private Const WS_SYSMENU As Integer = &H80000
    Private Const SW_MAXIMIZE As Integer = 3

    ''' <summary>
    ''' Held in a field so the delegate stays reachable while the native hook holds a pointer to it;
    ''' a delegate created only inside SetHook could be collected while the hook is still installed.
    ''' </summary>
    Private _proc As LowLevelKeyboardProc = AddressOf HookCallback
    Private _hookID As IntPtr = IntPtr.Zero
    Public Event chiusura As EventHandler
    Public Event Fine As EventHandler
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        ' Fields must be added before the form is shown, because the first one gets focus here and
        ' is never revisited when more are added. A form shown again loads again, and its earlier
        ' hook is removed first, so only one is left for Dispose to remove.
        UnhookWindowsHookEx(_hookID)
        _hookID = SetHook(_proc)
        RemoveSystemMenu()
        MaximizeWindow()
        SelectFirstTextBox() ' Imposta il focus sulla prima TextBox

    End Sub

    Private Sub RemoveSystemMenu()
        Dim hWnd As IntPtr = Me.Handle
        Dim style As Integer = GetWindowLong(hWnd, GWL_STYLE)
        ' Clearing WS_SYSMENU removes the system menu and the title-bar close button.
        style = style And Not WS_SYSMENU
        SetWindowLong(hWnd, GWL_STYLE, style)
    End Sub
    Private Sub MaximizeWindow()
        Dim hWnd As IntPtr = Me.Handle
        ShowWindow(hWnd, SW_MAXIMIZE)
    End Sub
    Private Function SetHook(ByVal proc As LowLevelKeyboardProc) As IntPtr
        Using curProcess As Process = Process.GetCurrentProcess()
            Using curModule As ProcessModule = curProcess.MainModule
                ' Thread id 0 makes this a low-level hook for the whole desktop, so it sees keys
                ' pressed in other windows too until it is removed in Dispose.
                Return SetWindowsHookEx(WH_KEYBOARD_LL, proc, GetModuleHandle(curModule.ModuleName), 0)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Returning 1 stops Tab and Alt key-downs from reaching later hooks and the target window;
    ''' every other message, and any call with a negative nCode, must go on to CallNextHookEx. A
    ''' low-level hook gets Alt as a system key-down with the left or right Alt code.
    ''' </summary>
    Private Function HookCallback(ByVal nCode As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
        If nCode >= 0 AndAlso (wParam = CType(WM_KEYDOWN, IntPtr) OrElse wParam = CType(WM_SYSKEYDOWN, IntPtr)) Then
            ' The first 32-bit field of the structure behind lParam is the virtual-key code.
            Dim vkCode As Integer = Marshal.ReadInt32(lParam)
            ' Tab is swallowed, so it never moves focus; moving between fields is done with the
            ' arrow keys and Enter.
            If vkCode = VK_TAB Then
                lettura.LeggiTesto(testoCorrente)
                Return CType(1, IntPtr)
            ElseIf vkCode = VK_MENU OrElse vkCode = VK_LMENU OrElse vkCode = VK_RMENU Then
                Dim errore As New TalteLor(False)
                errore.Messaggio("Non sono presenti opzioni in questo contesto")
                errore.ShowDialog()
                Return CType(1, IntPtr)
            End If
        End If
        Return CallNextHookEx(_hookID, nCode, wParam, lParam)
    End Function
    Public Sub New()
        ' Imposta la proprietà TopMost su True
        Me.TopMost = True
    End Sub

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        Select Case keyData
            Case Keys.Escape
                ' Chiudi il form
                RaiseEvent chiusura(Me, Nothing)
                Me.Dispose()
                Return True

            Case Keys.Enter
                Dim activeTextBox As TextBox = TryCast(Me.ActiveControl, TextBox)
                If activeTextBox IsNot Nothing Then
                    Dim index As Integer = textBoxes.IndexOf(activeTextBox)
                    If index < textBoxes.Count - 1 Then
                        ' Se non siamo all'ultima TextBox, spostiamo il focus alla successiva
                        SpostaAlProssimoTextBox()
                        Return True
                    Else
                        ' Se siamo all'ultima TextBox, chiudiamo il form come se fossimo premuto "OK",
                        ' once every required field is filled and the last field holds a valid date
                        ' or time, as moving on from any other field checks.
                        Dim errore As String = ""
                        If Not TuttiObbligatoriRiempiti() Then
                            errore = "non è stato inserito alcun valore, si prega di riempire il campo"
                        ElseIf activeTextBox.Tag IsNot Nothing AndAlso activeTextBox.Tag.ToString() = "Data" AndAlso Not VerificaData(activeTextBox.Text) Then
                            errore = "La data inserita non è valida. Si prega di inserire una data nel formato gg/MM/aaaa."
                        ElseIf activeTextBox.Tag IsNot Nothing AndAlso activeTextBox.Tag.ToString() = "Orario" AndAlso Not VerificaOrario(activeTextBox.Text) Then
                            errore = "L'orario inserito non è valido. Si prega di inserire un orario nel formato HH:mm."
                        End If
                        If errore <> "" Then
                            Dim messaggio As New TalteLor(False)
                            messaggio.Messaggio(errore)
                            messaggio.Show()
                            Return True
                        End If
                        Me.Close()
                        Me.Visible = False
                        chiuso = True

                        RaiseEvent Fine(Me, Nothing)
                    End If
                End If
            Case Keys.Down
                ' Down validates the current field first; Up never does.
                SpostaAlProssimoTextBox()
                Return True
            Case Keys.Up
                SpostaAlTextBoxPrecedente() ' Spostati alla TextBox precedente
                Return True
        End Select


        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function
    Private Sub SpostaAlTextBoxPrecedente()
        Dim activeTextBox As TextBox = TryCast(Me.ActiveControl, TextBox)
        If activeTextBox IsNot Nothing Then
            Dim index As Integer = textBoxes.IndexOf(activeTextBox)
            If index > 0 Then
                ' Se non siamo alla prima TextBox, spostiamo il focus alla precedente
                textBoxes(index - 1).Focus()
                testoCorrente = labels(index - 1).Text
            Else
                ' Se siamo alla prima TextBox, spostiamo il focus all'ultima
                textBoxes(textBoxes.Count - 1).Focus()
                testoCorrente = labels(textBoxes.Count - 1).Text
            End If
        End If
    End Sub
    Private Sub SelectFirstTextBox()
        If textBoxes.Count > 0 Then
            textBoxes(0).Focus() ' Imposta il focus sulla prima TextBox
            testoCorrente = labels(0).Text
        End If
    End Sub
    Private Sub SpostaAlProssimoTextBox()
        Dim activeTextBox As TextBox = TryCast(Me.ActiveControl, TextBox)
        If activeTextBox IsNot Nothing Then
            Dim index As Integer = textBoxes.IndexOf(activeTextBox)
            ' Checks run only when moving forward from a field that has a next one; wrapping from
            ' the last field back to the first skips them.
            If index >= 0 AndAlso index < textBoxes.Count - 1 Then
                ' Controlla che il campo sia obbligatorio e riempito prima di muovere il focus
                If (obbligatori.ContainsKey(activeTextBox) AndAlso obbligatori(activeTextBox)) AndAlso String.IsNullOrEmpty(activeTextBox.Text) Then
                    Dim messaggio As New TalteLor(False)
                    messaggio.Messaggio("non è stato inserito alcun valore, si prega di riempire il campo")
                    messaggio.Show()
                    Exit Sub
                End If
                ' Controlla se il TextBox contiene un valore di tipo Data o Orario e se è valido
                If activeTextBox.Tag IsNot Nothing AndAlso activeTextBox.Tag.ToString() = "Data" AndAlso Not VerificaData(activeTextBox.Text) Then
                    Dim messaggio As New TalteLor(False)
                    messaggio.Messaggio("La data inserita non è valida. Si prega di inserire una data nel formato gg/MM/aaaa.")
                    messaggio.Show()
                    Exit Sub
                ElseIf activeTextBox.Tag IsNot Nothing AndAlso activeTextBox.Tag.ToString() = "Orario" AndAlso Not VerificaOrario(activeTextBox.Text) Then
                    Dim messaggio As New TalteLor(False)
                    messaggio.Messaggio("L'orario inserito non è valido. Si prega di inserire un orario nel formato HH:mm.")
                    messaggio.Show()
                    Exit Sub
                End If

                ' Spostati alla prossima TextBox se non siamo all'ultima
                textBoxes(index + 1).Focus()
                If index + 1 < labels.Count Then
                    testoCorrente = labels(index + 1).Text
                End If
            Else
                ' Siamo all'ultima TextBox: spostati alla prima TextBox
                textBoxes(0).Focus()
                If labels.Count > 0 Then
                    testoCorrente = labels(0).Text
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' True when no field is required. Whitespace counts as filled here too.
    ''' </summary>
    Public Function TuttiObbligatoriRiempiti() As Boolean
        For Each kvp In obbligatori
            If kvp.Value AndAlso String.IsNullOrEmpty(kvp.Key.Text) Then
                Return False
            End If
        Next
        Return True
    End Function
    Public Function avvia() As Boolean
        Me.Text = "SynoTor"
        ' After an Enter on the last field the form is only hidden, so it is shown again without a
        ' modal loop.
        If chiuso Then
            Show()
            Return True
        Else
            WGFormUtils.MostraModale(Me)
            Return True
        End If
    End Function
    Public Function RecuperaValore(id As String) As String
        ' An unknown id gives an empty string, the same as an empty field.
        If textBoxIDs.ContainsKey(id) Then
            Dim campo As TextBox = textBoxIDs(id)
            If campo.UseSystemPasswordChar OrElse campo.PasswordChar <> Nothing Then
                campo.UseSystemPasswordChar = False
                Dim valore As String = campo.Text
                campo.UseSystemPasswordChar = True

                Return valore
            Else
                Return campo.Text
            End If
        Else
            Return String.Empty
        End If
    End Function
    Private Sub NumericTextBox_KeyPress(sender As Object, e As KeyPressEventArgs)
        ' Control characters such as Backspace still get through; any other non-digit is rejected
        ' with a message.
        If Not Char.IsControl(e.KeyChar) AndAlso Not Char.IsDigit(e.KeyChar) Then
            e.Handled = True
            Dim messaggio As New TalteLor(False)
            messaggio.Messaggio("Non sono consentiti caratteri alfabetici, solo numeri")
            messaggio.Show()
        End If
    End Sub
    ''' <summary>
    ''' While chiuso is False every close request is cancelled, the title-bar close included.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        If chiuso Then
            MyBase.OnFormClosing(e)
            Exit Sub
        End If
        ' Annulla la chiusura solo se stai chiudendo il form tramite la 'X'
        e.Cancel = True

    End Sub
    Private Function VerificaData(data As String) As Boolean
        ' With a null provider the current culture applies, and "/" in a custom format stands for
        ' that culture's date separator.
        Dim formato As String = "dd/MM/yyyy"
        Dim risultato As DateTime
        Return DateTime.TryParseExact(data, formato, Nothing, Globalization.DateTimeStyles.None, risultato)
    End Function

    Private Function VerificaOrario(orario As String) As Boolean
        ' 24-hour clock: "14:30" passes, "2:30 PM" fails.
        Dim formato As String = "HH:mm"
        Dim risultato As DateTime
        Return DateTime.TryParseExact(orario, formato, Nothing, Globalization.DateTimeStyles.None, risultato)
    End Function

    Public Sub Aggiungi(titolo As String, Optional id As String = "", Optional obbligatorio As Boolean = False, Optional solaLettura As Boolean = False, Optional testoPredefinito As String = "")

        If Me.InvokeRequired Then
            ' Invoke blocks until the field has been added on the UI thread, so fields are in
            ' place in call order.
            Me.Invoke(New MethodInvoker(Sub() Aggiungi(titolo, id, obbligatorio, solaLettura, testoPredefinito)))
        Else


            Dim label As New Label()
            Dim textBox As New TextBox()

            label.Text = titolo & If(obbligatorio, " *", "") ' Mostra un asterisco per i campi obbligatori
            ' Rows are 60 pixels apart: the third field added (Count = 2) goes at Top = 120.
            label.Top = textBoxes.Count * 60
            label.Left = 10
            label.Font = New Font("Arial", 22, FontStyle.Italic)
            label.AutoSize = True

            ' The box starts 10 pixels past this row's own caption, so rows with longer captions
            ' have their box further right.
            textBox.Left = label.Right + 10
            textBox.Width = 200
            textBox.Top = label.Top
            textBox.Font = New Font("Arial", 12, FontStyle.Italic)
            textBox.ReadOnly = solaLettura ' Imposta la proprietà ReadOnly della TextBox
            textBox.Text = testoPredefinito ' Imposta il testo predefinito della TextBox


            Me.Controls.Add(label)
            Me.Controls.Add(textBox)

            textBoxes.Add(textBox)
            labels.Add(label)

            If obbligatorio Then
                ' Only True is stored; fields never added here count as not required.
                obbligatori(textBox) = True
            End If

            If Not String.IsNullOrEmpty(id) Then
                ' A repeated id points at the newest field; the earlier field stays on screen but
                ' can no longer be read by id.
                textBoxIDs(id) = textBox ' Aggiorna il Dictionary con l'ID e la TextBox corrispondente
            End If
        End If
    End Sub

    Public Sub AggiungiNumerico(titolo As String, Optional id As String = "", Optional obbligatorio As Boolean = False, Optional solaLettura As Boolean = False, Optional testoPredefinito As String = "")
        If Me.InvokeRequired Then
            Me.Invoke(New MethodInvoker(Sub() AggiungiNumerico(titolo, id, obbligatorio, solaLettura, testoPredefinito)))
        Else
            Dim label As New Label()
            Dim textBox As New TextBox()

            label.Text = titolo & If(obbligatorio, " *", "") ' Mostra un asterisco per i campi obbligatori
            label.Top = textBoxes.Count * 60
            label.Left = 10
            label.Font = New Font("Arial", 22, FontStyle.Italic)
            label.AutoSize = True

            textBox.Left = label.Right + 10
            textBox.Width = 200
            textBox.Top = label.Top
            textBox.Font = New Font("Arial", 12, FontStyle.Italic)
            textBox.ReadOnly = solaLettura ' Imposta la proprietà ReadOnly della TextBox
            textBox.Text = testoPredefinito ' Imposta il testo predefinito della TextBox

            AddHandler textBox.KeyPress, AddressOf NumericTextBox_KeyPress ' Aggiungi il gestore degli eventi

            Me.Controls.Add(label)
            Me.Controls.Add(textBox)

            textBoxes.Add(textBox)
            labels.Add(label)

            If obbligatorio Then
                obbligatori(textBox) = True
            End If

            If Not String.IsNullOrEmpty(id) Then
                textBoxIDs(id) = textBox ' Aggiorna il Dictionary con l'ID e la TextBox corrispondente
            End If
        End If
    End Sub
    Public Sub AggiungiPassword(titolo As String, Optional id As String = "", Optional obbligatorio As Boolean = False, Optional solaLettura As Boolean = False)
        If Me.InvokeRequired Then
            Me.Invoke(New MethodInvoker(Sub() AggiungiPassword(titolo, id, obbligatorio, solaLettura)))
        Else
            Dim label As New Label()
            Dim textBox As New TextBox()

            label.Text = titolo & If(obbligatorio, " *", "") ' Mostra un asterisco per i campi obbligatori
            label.Top = textBoxes.Count * 60
            label.Left = 10
            label.Font = New Font("Arial", 22, FontStyle.Italic)
            label.AutoSize = True

            textBox.Left = label.Right + 10
            textBox.Width = 200
            textBox.Top = label.Top
            textBox.Font = New Font("Arial", 12, FontStyle.Italic)
            textBox.ReadOnly = solaLettura ' Imposta la proprietà ReadOnly della TextBox
            ' No default text is accepted for password fields.
            textBox.UseSystemPasswordChar = True ' Imposta la TextBox per l'input della password

            Me.Controls.Add(label)
            Me.Controls.Add(textBox)

            textBoxes.Add(textBox)
            labels.Add(label)

            If obbligatorio Then
                obbligatori(textBox) = True
            End If

            If Not String.IsNullOrEmpty(id) Then
                textBoxIDs(id) = textBox ' Aggiorna il Dictionary con l'ID e la TextBox corrispondente
            End If
        End If
    End Sub
    Public Sub AggiungiData(titolo As String, Optional id As String = "", Optional obbligatorio As Boolean = False, Optional solaLettura As Boolean = False, Optional testoPredefinito As String = "")
        If Me.InvokeRequired Then
            Me.Invoke(New MethodInvoker(Sub() AggiungiData(titolo, id, obbligatorio, solaLettura, testoPredefinito)))
        Else
            Dim label As New Label()
            Dim textBox As New TextBox()

            label.Text = titolo & If(obbligatorio, " *", "") ' Mostra un asterisco per i campi obbligatori
            label.Top = textBoxes.Count * 60
            label.Left = 10
            label.Font = New Font("Arial", 22, FontStyle.Italic)
            label.AutoSize = True

            textBox.Left = label.Right + 10
            textBox.Width = 200
            textBox.Top = label.Top
            textBox.Font = New Font("Arial", 12, FontStyle.Italic)
            textBox.ReadOnly = solaLettura ' Imposta la proprietà ReadOnly della TextBox
            textBox.Text = testoPredefinito ' Imposta il testo predefinito della TextBox
            textBox.Tag = "Data"


            Me.Controls.Add(label)
            Me.Controls.Add(textBox)

            textBoxes.Add(textBox)
            labels.Add(label)

            If obbligatorio Then
                obbligatori(textBox) = True
            End If

            If Not String.IsNullOrEmpty(id) Then
                textBoxIDs(id) = textBox
            End If
        End If
    End Sub

    Public Sub AggiungiOrario(titolo As String, Optional id As String = "", Optional obbligatorio As Boolean = False, Optional solaLettura As Boolean = False, Optional testoPredefinito As String = "")
        If Me.InvokeRequired Then
            Me.Invoke(New MethodInvoker(Sub() AggiungiOrario(titolo, id, obbligatorio, solaLettura, testoPredefinito)))
        Else
            Dim label As New Label()
            Dim textBox As New TextBox()

            label.Text = titolo & If(obbligatorio, " *", "") ' Mostra un asterisco per i campi obbligatori
            label.Top = textBoxes.Count * 60
            label.Left = 10
            label.Font = New Font("Arial", 22, FontStyle.Italic)
            label.AutoSize = True

            textBox.Left = label.Right + 10
            textBox.Width = 200
            textBox.Top = label.Top
            textBox.Font = New Font("Arial", 12, FontStyle.Italic)
            textBox.ReadOnly = solaLettura ' Imposta la proprietà ReadOnly della TextBox
            textBox.Text = testoPredefinito ' Imposta il testo predefinito della TextBox
            textBox.Tag = "Orario"

            Me.Controls.Add(label)
            Me.Controls.Add(textBox)

            textBoxes.Add(textBox)
            labels.Add(label)

            If obbligatorio Then
                obbligatori(textBox) = True
            End If

            If Not String.IsNullOrEmpty(id) Then
                textBoxIDs(id) = textBox
            End If
        End If
    End Sub

End Class
