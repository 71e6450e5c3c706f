Imports System
Imports System.Windows.Forms
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.Rebar
Imports System.Runtime.InteropServices
Imports FSAPILib

Partial Public Class WGProcessoInCorso
    Private messaggio As String
    Private Muta As Boolean = False
    Private WriteLog As New Logger()
    Dim lettura As sintesivocale
    Private WithEvents controlloTimer As New Timer()
    Dim tooltip As New ToolTip()
    Public percentuale As String = ""

    Public Sub New()
        ' Chiama il costruttore del Form
        InitializeComponent()

        ' Collega gli eventi GotFocus e LostFocus
        AddHandler Me.GotFocus, AddressOf Form_GotFocus
        ' The hook is removed when the form loses focus, so keys typed in other windows are not
        ' spoken.
        AddHandler Me.LostFocus, AddressOf Form_LostFocus

        ' Imposta l'intervallo del timer a 10000 millisecondi (10 secondi)
        controlloTimer.Interval = 10000

    End Sub


    Private Sub Caricamento(sender As Object, e As EventArgs) Handles Me.Load
        Try
            ' Massimizza la finestra del Form
            Me.WindowState = FormWindowState.Maximized

            ' Rimuovi il quadrato di selezione e il pulsante di chiusura
            Me.ControlBox = False

            ' Abilita KeyPreview per catturare gli eventi dei tasti
            Me.KeyPreview = True

            ' Mantieni il Form in primo piano
            Me.TopMost = True

            ' Rimuovi i bordi di ridimensionamento dal form e mostralo a schermo intero
            Me.FormBorderStyle = FormBorderStyle.None

            ' Imposta lo focus sul Form
            Me.Focus()


            ' Verifica se NVDA è in esecuzione
            If lettura.nvdarunning Then

            Else
                ' Only reached when NVDA is not running, so its speech is not doubled. Invoke
                ' needs a window handle, hence the check.
                If Not Me.IsDisposed AndAlso Me.IsHandleCreated Then
                    ' Invio del messaggio per parlare al thread dell'interfaccia utente
                    Me.Invoke(Sub() lettura.LeggiTesto(messaggio))
                End If

            End If

        Catch ex As ObjectDisposedException
            ' Ignora gli errori legati ad oggetti già disposti
        Catch ex As Exception When Not System.Diagnostics.Debugger.IsAttached
            ' Errors are logged, reported, and end the application; with a debugger attached the
            ' exception propagates instead.
            WriteLog.ScriviLog(ex.Message & ex.StackTrace)
            Dim MsgSegnalazione As TalteLor = New TalteLor(False)
            MsgSegnalazione.Messaggio("Si è verificato un errore: " & ex.Message)
            MsgSegnalazione.ShowDialog()
            Application.DoEvents()
            Application.Exit()

        End Try

    End Sub

    Private Sub Form_GotFocus(sender As Object, e As EventArgs)


        ' Imposta la cattura globale dei tasti
        hookDelegate = AddressOf HookCallback
        hookID = SetHook(hookDelegate)
    End Sub

    Private Sub Form_LostFocus(sender As Object, e As EventArgs)

        ' Disattiva la cattura globale dei tasti
        UnhookWindowsHookEx(hookID)
    End Sub

    ' Esegui la pulizia quando il Form viene chiuso
    Protected Overrides Sub OnFormClosed(ByVal e As FormClosedEventArgs)
        Try
            UnhookWindowsHookEx(hookID)
            controlloTimer.Stop()
            MyBase.OnFormClosed(e)
        Catch ex As Exception When Not System.Diagnostics.Debugger.IsAttached
            WriteLog.ScriviLog(ex.Message & ex.StackTrace)
            Dim MsgSegnalazione As TalteLor = New TalteLor(False)
            MsgSegnalazione.Messaggio("Si è verificato un errore: " & ex.Message)
            MsgSegnalazione.ShowDialog()
            Application.DoEvents()
            Application.Exit()
        End Try
    End Sub


    Private Function SetHook(proc As LowLevelKeyboardProc) As IntPtr
        Try
            Using curProcess As Process = Process.GetCurrentProcess()
                Using curModule As ProcessModule = curProcess.MainModule
                    ' WH_KEYBOARD_LL with thread id 0 sees keys typed in every application on the
                    ' desktop; Windows calls the callback on this thread, so the UI message loop
                    ' must keep running.
                    Return SetWindowsHookEx(WH_KEYBOARD_LL, proc, GetModuleHandle(curModule.ModuleName), 0)
                End Using
            End Using
        Catch ex As Exception When Not System.Diagnostics.Debugger.IsAttached
            WriteLog.ScriviLog(ex.Message & ex.StackTrace)
            Dim MsgSegnalazione As TalteLor = New TalteLor(False)
            MsgSegnalazione.Messaggio("Si è verificato un errore: " & ex.Message)
            MsgSegnalazione.ShowDialog()
            Application.DoEvents()
            Application.Exit()
            Return System.IntPtr.Zero
        End Try
    End Function

    Private Function HookCallback(nCode As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
        Try
            ' A negative nCode must go straight to CallNextHookEx without processing; only
            ' key-down is handled, so a press speaks once, not again on release.
            If nCode >= 0 AndAlso wParam = CType(WM_KEYDOWN, IntPtr) Then
                lettura.LeggiTesto(messaggio)
            End If

            ' Passing the event on lets other hooks and the focused window still receive the key;
            ' the form only speaks, it never swallows keys.
            Return CallNextHookEx(hookID, nCode, wParam, lParam)
        Catch ex As Exception When Not System.Diagnostics.Debugger.IsAttached
            WriteLog.ScriviLog(ex.Message & ex.StackTrace)
            Dim MsgSegnalazione As TalteLor = New TalteLor(False)
            MsgSegnalazione.Messaggio("Si è verificato un errore: " & ex.Message)
            MsgSegnalazione.ShowDialog()
            Application.DoEvents()
            Application.Exit()
            ' Even after an error the key is handed on, so the keyboard keeps working until the
            ' application exits.
            Return CallNextHookEx(hookID, nCode, wParam, lParam)
        End Try
    End Function

    Private Delegate Function LowLevelKeyboardProc(nCode As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
    Private Declare Auto Function SetWindowsHookEx Lib "user32.dll" (idHook As Integer, lpfn As LowLevelKeyboardProc, hMod As IntPtr, dwThreadId As UInteger) As IntPtr
    Private Declare Auto Function UnhookWindowsHookEx Lib "user32.dll" (hhk As IntPtr) As Boolean
    Private Declare Auto Function CallNextHookEx Lib "user32.dll" (hhk As IntPtr, nCode As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
    Private Declare Auto Function GetModuleHandle Lib "kernel32.dll" (lpModuleName As String) As IntPtr
    Private Const WH_KEYBOARD_LL As Integer = 13
    Private Const WM_KEYDOWN As Integer = &H100
    Private hookID As IntPtr = System.IntPtr.Zero
    ''' <summary>
    ''' The field keeps the delegate alive while Windows holds a pointer to it; if only a local
    ''' referenced it, the garbage collector could collect it and the next key press would call into
    ''' freed memory.
    ''' </summary>
    Private hookDelegate As LowLevelKeyboardProc

    Private Sub ControlloTimer_Tick(sender As Object, e As EventArgs) Handles controlloTimer.Tick
        Try
            ' With an empty or missing message nothing is shown or spoken; the tooltip appears
            ' 100,100 inside the form for 2 seconds.
            If Not String.IsNullOrEmpty(messaggio) Then
                tooltip.Show(messaggio, Me, 100, 100, 2000)
                lettura.LeggiTesto(messaggio)
            End If

        Catch ex As Exception When Not System.Diagnostics.Debugger.IsAttached
            WriteLog.ScriviLog(ex.Message & ex.StackTrace)
            Dim MsgSegnalazione As TalteLor = New TalteLor(False)
            MsgSegnalazione.Messaggio("Si è verificato un errore: " & ex.Message)
            MsgSegnalazione.ShowDialog()
            Application.DoEvents()
            Application.Exit()
        End Try
    End Sub

    ''' <summary>
    ''' Must be called before the form loads: Caricamento uses lettura and messaggio, which are set
    ''' here. With dialog True the call blocks until the form closes; otherwise it returns at once.
    ''' </summary>
    Public Sub Avvia(messaggio As String, Optional dialog As Boolean = False)
        Try
            Me.Text = "SynoTor"
            Me.Size = New System.Drawing.Size(300, 150) ' imposta le dimensioni della form
            Me.StartPosition = FormStartPosition.CenterScreen
            lettura = sintesivocale.GetInstance()
            Me.messaggio = messaggio
            controlloTimer.Start()


            If dialog Then
                Me.ShowDialog()
            Else
                Me.Show()
            End If
        Catch ex As ObjectDisposedException
            ' Ignora gli errori legati ad oggetti già disposti
        Catch ex As Exception When Not System.Diagnostics.Debugger.IsAttached
            WriteLog.ScriviLog(ex.Message & ex.StackTrace)
            Dim MsgSegnalazione As TalteLor = New TalteLor(False)
            MsgSegnalazione.Messaggio("Si è verificato un errore: " & ex.Message)
            MsgSegnalazione.Show()
            Application.DoEvents()
            Application.Exit()
        End Try

    End Sub

    ''' <summary>
    ''' Can be called from any thread; the timer stops first so no reminder is spoken while the form
    ''' closes.
    ''' </summary>
    Public Sub Fine()
        Try
            controlloTimer.Stop()
            ' A form already gone has nothing left to close, and its handle never comes back.
            If Me.IsDisposed Then Return

            ' Se la maniglia della finestra è già stata creata
            If Me.IsHandleCreated Then
                ' Se ci sono pendenze nella coda di messaggi, chiedi al thread UI di eseguire la chiusura
                If Me.InvokeRequired Then
                    ' Disposal is marshalled to the thread that created the window, as Windows
                    ' Forms requires.
                    Me.Invoke(New MethodInvoker(AddressOf SafeDispose))
                Else
                    SafeDispose()
                End If
            Else
                ' Attendi la creazione della maniglia, ma su un ciclo per evitare blocchi
                Dim handleCreated As Boolean = False
                While Not handleCreated
                    If Me.IsHandleCreated Then
                        handleCreated = True
                    Else
                        Application.DoEvents() ' Permette di gestire la coda di messaggi mentre aspetti
                    End If
                End While

                ' Quando la maniglia è pronta, se ci sono pendenze, richiedi la chiusura sicura
                If Me.InvokeRequired Then
                    Me.Invoke(New MethodInvoker(AddressOf SafeDispose))
                Else
                    SafeDispose()
                End If
            End If


        Catch ex As Exception When Not System.Diagnostics.Debugger.IsAttached
            WriteLog.ScriviLog(ex.Message & ex.StackTrace)
            Dim MsgSegnalazione As TalteLor = New TalteLor(False)
            MsgSegnalazione.Messaggio("Si è verificato un errore: " & ex.Message)
            MsgSegnalazione.ShowDialog()
            Application.DoEvents()
            Application.Exit()
        End Try
    End Sub
    ' Assicurati che il metodo sia private
    Private Sub SafeDispose()
        ' Repeated calls to Fine do nothing once disposal has begun.
        If Not Me.Disposing AndAlso Not Me.IsDisposed Then
            ' Stopped here too, on the window's thread: a Fine called before Avvia stopped the
            ' timer before Avvia started it.
            controlloTimer.Stop()
            Me.Dispose()
        End If
    End Sub
End Class
