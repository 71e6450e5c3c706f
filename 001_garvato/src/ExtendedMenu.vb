Imports System.Windows.Forms
Imports FSAPILib
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports System.IO
Imports System.Net
''' <summary>
''' A ListBox that reads the selected item one character at a time through the speech object, wraps
''' selection and scrolling at both ends, and jumps to the first item that starts with a typed
''' letter. OnSelectedIndexChanged resets elementoCorrente and posizioneCarattere, and OnKeyDown
''' moves through them. Every handler follows one error rule: under a debugger the exception is
''' rethrown; otherwise it is logged and shown in a TalteLor dialog, pending messages are pumped,
''' and the application exits.
''' </summary>
Friend Class MenuObject
    Inherits ListBox


    Dim WriteLog As New Logger
    ''' <summary>
    ''' Obtained from sintesivocale.GetInstance when the menu is built; the only call made on it
    ''' here is LeggiCarattere.
    ''' </summary>
    Dim lettura As sintesivocale = sintesivocale.GetInstance()
    ''' <summary>
    ''' Text of the selected item, cached by OnSelectedIndexChanged; it keeps its last value when
    ''' the selection is cleared to -1.
    ''' </summary>
    Dim elementoCorrente As String = String.Empty
    ''' <summary>
    ''' Zero-based index into elementoCorrente of the character last spoken; it stays between 0 and
    ''' Length - 1 and goes back to 0 on every selection change.
    ''' </summary>
    Dim posizioneCarattere As Integer = 0
    ''' <summary>
    ''' Kept so OnDrawItem can draw with the font given to ImpostaFont; while it is Nothing, the
    ''' control's own Font is used.
    ''' </summary>
    Dim fontPersonalizzato As Font = Nothing
    ''' <summary>
    ''' Starts at the default fore color, and OnDrawItem treats that value as "not set", falling
    ''' back to the color the framework supplies for the item state.
    ''' </summary>
    Dim coloreElementi As Color = DefaultForeColor
    Dim coloreSfondo As Color = DefaultBackColor
    ''' <summary>
    ''' The new Font is stored and also assigned to the control, so the native list and OnDrawItem
    ''' both use it. A size of zero or less makes the Font constructor throw, which ends in the
    ''' shared error path and exits the application.
    ''' </summary>
    Public Sub ImpostaFont(nomeFont As String, dimensione As Single)
        Try
            fontPersonalizzato = New Font(nomeFont, dimensione)
            Me.Font = fontPersonalizzato
        Catch ex As Exception
            If Debugger.IsAttached Then
                Throw
            End If
            WriteLog.ScriviLog(ex.Message() & ex.StackTrace())
            Dim m As New TalteLor(False)
            m.Messaggio("Si è verificato un'errore: " & ex.Message)
            m.ShowDialog()
            Application.DoEvents()
            Application.Exit()
        End Try
    End Sub
    ''' <summary>
    ''' Stores the color and applies it at once through AggiornaColoreElementi, which also repaints
    ''' the control.
    ''' </summary>
    Public Sub ImpostaColoreElementi(colore As Color)
        Try
            coloreElementi = colore
            AggiornaColoreElementi()
        Catch ex As Exception
            If Debugger.IsAttached Then
                Throw
            End If
            WriteLog.ScriviLog(ex.Message() & ex.StackTrace())
            Dim m As New TalteLor(False)
            m.Messaggio("Si è verificato un'errore: " & ex.Message)
            m.ShowDialog()
            Application.DoEvents()
            Application.Exit()
        End Try
    End Sub

    ''' <summary>
    ''' Stores the background color and applies it at once through AggiornaColoreSfondo, which also
    ''' repaints the control.
    ''' </summary>
    Public Sub ImpostaColoreSfondo(colore As Color)
        Try
            coloreSfondo = colore
            AggiornaColoreSfondo()
        Catch ex As Exception
            If Debugger.IsAttached Then
                Throw
            End If
            WriteLog.ScriviLog(ex.Message() & ex.StackTrace())
            Dim m As New TalteLor(False)
            m.Messaggio("Si è verificato un'errore: " & ex.Message)
            m.ShowDialog()
            Application.DoEvents()
            Application.Exit()
        End Try
    End Sub
    ''' <summary>
    ''' The defaults are 24-point Arial and a 600 by 300 control placed at 400,400 in its parent's
    ''' coordinates. ImpostaFont handles its own failures, so when no debugger is attached this
    ''' handler only sees failures of Size or Location.
    ''' </summary>
    Public Sub New()
        Try
            ImpostaFont("arial", 24)
            Me.Size = New Size(600, 300)
            Me.Location = New Point(400, 400)
        Catch ex As Exception
            If Debugger.IsAttached Then
                Throw
            End If
            WriteLog.ScriviLog(ex.Message() & ex.StackTrace())
            Dim m As New TalteLor(False)
            m.Messaggio("Si è verificato un'errore: " & ex.Message)
            m.ShowDialog()
            Application.DoEvents()
            Application.Exit()
        End Try
    End Sub
    ''' <summary>
    ''' Refresh forces an immediate repaint, so the new color shows without waiting for the next
    ''' invalidation.
    ''' </summary>
    Private Sub AggiornaColoreElementi()
        Try
            Me.ForeColor = coloreElementi
            Refresh()
        Catch ex As Exception
            If Debugger.IsAttached Then
                Throw
            End If
            WriteLog.ScriviLog(ex.Message() & ex.StackTrace())
            Dim m As New TalteLor(False)
            m.Messaggio("Si è verificato un'errore: " & ex.Message)
            m.ShowDialog()
            Application.DoEvents()
            Application.Exit()
        End Try

    End Sub
    Private Sub AggiornaColoreSfondo()

        Try
            Me.BackColor = coloreSfondo
            Refresh()
        Catch ex As Exception
            If Debugger.IsAttached Then
                Throw
            End If
            WriteLog.ScriviLog(ex.Message() & ex.StackTrace())
            Dim m As New TalteLor(False)
            m.Messaggio("Si è verificato un'errore: " & ex.Message)
            m.ShowDialog()
            Application.DoEvents()
            Application.Exit()
        End Try
    End Sub
    ''' <summary>
    ''' Any exception here makes the key count as not an input key.
    ''' </summary>
    Protected Overrides Function IsInputKey(keyData As Keys) As Boolean
        Try
            If keyData = Keys.Left OrElse keyData = Keys.Right Then
            End If
            Return MyBase.IsInputKey(keyData)
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The base handler runs first, so KeyDown subscribers see the key before the wrapping and
    ''' character reading below. Setting e.Handled afterwards keeps the native list from also acting
    ''' on the key.
    ''' </summary>
    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        Try
            ' Right and Left walk the cached item text. With "Apri" selected the position starts
            ' at 0. Right moves to 1 and speaks "p", and two more presses reach "i" at 3. A fourth
            ' press does nothing, because 3 is Length - 1. Left at 0 is also ignored, so the
            ' character at position 0 is spoken only after returning to it with Left.
            If e.KeyCode = Keys.Right Then
                e.Handled = True
                If posizioneCarattere < elementoCorrente.Length - 1 Then
                    posizioneCarattere += 1
                    lettura.LeggiCarattere(caratterecorrente())
                End If
            ElseIf e.KeyCode = Keys.Left Then
                e.Handled = True
                If posizioneCarattere > 0 Then
                    posizioneCarattere -= 1
                    lettura.LeggiCarattere(caratterecorrente())
                End If
            End If
            ' Up on the first item wraps to the last: with five items, index 0 becomes 4. With
            ' nothing selected the index is -1, so no wrap happens.
            If e.KeyCode = Keys.Up Then
                If Me.SelectedIndex = 0 Then
                    e.Handled = True
                    Me.SelectedIndex = Me.Items.Count - 1
                End If
            ElseIf e.KeyCode = Keys.Down Then
                ' An empty list has nothing to wrap to.
                If Me.SelectedIndex = Me.Items.Count - 1 AndAlso Me.Items.Count > 0 Then
                    e.Handled = True
                    Me.SelectedIndex = 0
                End If

            End If
            ' Only the letter keys search: the codes of function keys and keypad digits are those
            ' of lowercase letters.
            If e.KeyCode >= Keys.A AndAlso e.KeyCode <= Keys.Z Then
                ' ChrW of a letter key code gives the uppercase letter; for example, Keys.F is 70,
                ' which gives "F". The search below ignores case.
                SelezionaVoceConLettera(ChrW(e.KeyCode))
            End If
        Catch ex As Exception
            If Debugger.IsAttached Then
                Throw
            End If
            WriteLog.ScriviLog(ex.Message() & ex.StackTrace())
            Dim m As New TalteLor(False)
            m.Messaggio("Si è verificato un'errore: " & ex.Message)
            m.ShowDialog()
            Application.DoEvents()
            Application.Exit()
        End Try

    End Sub

    ''' <summary>
    ''' Runs for every selection change, including those made by the wrap keys, by
    ''' SelezionaVoceConLettera and by code. This way the character cursor always starts again at
    ''' the first character of the new item.
    ''' </summary>
    Protected Overrides Sub OnSelectedIndexChanged(e As EventArgs)
        MyBase.OnSelectedIndexChanged(e)
        Try
            ' SelectedIndex is -1 when the selection is cleared; this guard leaves the previous
            ' text cached in that case.
            If SelectedIndex >= 0 AndAlso SelectedIndex < Items.Count Then
                elementoCorrente = Me.Items(Me.SelectedIndex).ToString()
                posizioneCarattere = 0
            End If
        Catch ex As Exception
            If Debugger.IsAttached Then
                Throw
            End If
            WriteLog.ScriviLog(ex.Message() & ex.StackTrace())
            Dim m As New TalteLor(False)
            m.Messaggio("Si è verificato un'errore: " & ex.Message)
            m.ShowDialog()
            Application.DoEvents()
            Application.Exit()
        End Try


    End Sub

    ''' <summary>
    ''' '&amp;' and '(' act only while the list is scrolled to its top row (TopIndex 0). '&amp;'
    ''' selects the last item and '(' selects the first. On an empty list, '&amp;' sets
    ''' SelectedIndex to -1, which clears the selection. Handled stops the character from reaching
    ''' the native list's own type-ahead search.
    ''' </summary>
    Protected Overrides Sub OnKeyPress(e As KeyPressEventArgs)
        MyBase.OnKeyPress(e)
        Try
            If e.KeyChar = "&"c Then
                e.Handled = True
                If Me.TopIndex = 0 Then
                    Me.SelectedIndex = Me.Items.Count - 1
                End If

            ElseIf e.KeyChar = "("c Then
                e.Handled = True
                If Me.TopIndex = 0 Then
                    Me.SelectedIndex = 0
                End If
            End If
        Catch ex As Exception
            If Debugger.IsAttached Then
                Throw
            End If
            WriteLog.ScriviLog(ex.Message() & ex.StackTrace())
            Dim m As New TalteLor(False)
            m.Messaggio("Si è verificato un'errore: " & ex.Message)
            m.ShowDialog()
            Application.DoEvents()
            Application.Exit()
        End Try
    End Sub
    ''' <summary>
    ''' After the base scroll, scrolling up at the top row moves TopIndex to the last item.
    ''' Scrolling down while the last item is the top row moves it back to 0. Only the scroll
    ''' position changes; the selection is left as it is, and a Delta of 0 changes nothing.
    ''' </summary>
    Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
        MyBase.OnMouseWheel(e)
        Try
            If e.Delta > 0 Then ' Rotella verso l'alto
                If Me.TopIndex = 0 Then
                    Me.TopIndex = Me.Items.Count - 1
                End If
            ElseIf e.Delta < 0 Then ' Rotella verso il basso
                If Me.TopIndex = Me.Items.Count - 1 Then
                    Me.TopIndex = 0
                End If
            End If
        Catch ex As Exception
            If Debugger.IsAttached Then
                Throw
            End If
            WriteLog.ScriviLog(ex.Message() & ex.StackTrace())
            Dim m As New TalteLor(False)
            m.Messaggio("Si è verificato un'errore: " & ex.Message)
            m.ShowDialog()
            Application.DoEvents()
            Application.Exit()
        End Try
    End Sub
    ''' <summary>
    ''' The framework calls this only when DrawMode is an owner-draw mode; the constructor leaves
    ''' DrawMode unchanged.
    ''' </summary>
    Protected Overrides Sub OnDrawItem(e As DrawItemEventArgs)
        MyBase.OnDrawItem(e)
        Try
            ' Index is -1 when an empty list is drawn, so only the base drawing happens then.
            If e.Index >= 0 AndAlso e.Index < Me.Items.Count Then
                ' The background and focus rectangle come first so the text is drawn over them;
                ' DrawBackground already uses the highlight color for the selected item.
                e.DrawBackground()
                e.DrawFocusRectangle()

                Dim fontToUse As Font = If(fontPersonalizzato IsNot Nothing, fontPersonalizzato, Me.Font)
                ' With no custom color set, e.ForeColor gives the framework's color for the item
                ' state, such as highlight text for the selected item. A custom color equal to
                ' DefaultForeColor is also treated as not set.
                Dim colorToUse As Color = If(coloreElementi <> Control.DefaultForeColor, coloreElementi, e.ForeColor)

                ' Using disposes the brush after each item is drawn.
                Using brush As New SolidBrush(colorToUse)
                    e.Graphics.DrawString(Me.Items.Item(e.Index).ToString(), fontToUse, brush, e.Bounds)
                End Using
            End If
        Catch ex As Exception
            If Debugger.IsAttached Then
                Throw
            End If
            WriteLog.ScriviLog(ex.Message() & ex.StackTrace())
            Dim m As New TalteLor(False)
            m.Messaggio("Si è verificato un'errore: " & ex.Message)
            m.ShowDialog()
            Application.DoEvents()
            Application.Exit()
        End Try
    End Sub
    ''' <summary>
    ''' Returns the character under the cursor, or ChrW(0) when nothing is selected or the position
    ''' lies outside the cached text.
    ''' </summary>
    Private Function caratterecorrente() As Char
        Try
            If SelectedIndex >= 0 AndAlso SelectedIndex < Items.Count Then
                If posizioneCarattere >= 0 AndAlso posizioneCarattere < elementoCorrente.Length Then
                    Return elementoCorrente(posizioneCarattere)
                End If
            End If
            Return ChrW(0)
        Catch ex As Exception
            If Debugger.IsAttached Then
                Throw
            End If
            WriteLog.ScriviLog(ex.Message() & ex.StackTrace())
            Dim m As New TalteLor(False)
            m.Messaggio("Si è verificato un'errore: " & ex.Message)
            m.ShowDialog()
            Application.DoEvents()
            Application.Exit()
            ' Reached when the error dialog returns; Application.Exit does not end this method, so
            ' a value is still needed.
            Return ChrW(0)
        End Try
    End Function
    ''' <summary>
    ''' The search starts from the top each time, so pressing the same letter again selects the same
    ''' first match rather than the next one. Setting SelectedItem raises OnSelectedIndexChanged,
    ''' which resets the character cursor.
    ''' </summary>
    Private Sub SelezionaVoceConLettera(lettera As Char)
        Try
            ' When called from another thread, the call is replayed on the control's UI thread
            ' with the same letter, and Invoke waits for it to finish.
            If Me.InvokeRequired Then
                Me.Invoke(New Action(Of Char)(AddressOf SelezionaVoceConLettera), lettera)
            Else
                For Each voce As String In Me.Items
                    ' With the items "Apri", "file" and "Fine", the letter "F" selects "file", the
                    ' first match in list order.
                    If voce.StartsWith(lettera, StringComparison.OrdinalIgnoreCase) Then
                        Me.SelectedItem = voce
                        Me.Focus()
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            If Debugger.IsAttached Then
                Throw
            End If
            WriteLog.ScriviLog(ex.Message() & ex.StackTrace())
            Dim m As New TalteLor(False)
            m.Messaggio("Si è verificato un'errore: " & ex.Message & ex.StackTrace)
            m.ShowDialog()
            Application.DoEvents()
            Application.Exit()
        End Try
    End Sub

    ''' <summary>
    ''' Removes only the first item equal to nomeElemento; a name that is not in the list is
    ''' ignored.
    ''' </summary>
    Public Sub RimuoviElemento(nomeElemento As String)
        Try
            Dim index As Integer = Me.Items.IndexOf(nomeElemento)
            If index <> -1 Then
                Me.Items.RemoveAt(index)
            End If
        Catch ex As Exception
            If Debugger.IsAttached Then
                Throw
            End If
            WriteLog.ScriviLog(ex.Message() & ex.StackTrace())
            Dim m As New TalteLor(False)
            m.Messaggio("Si è verificato un'errore: " & ex.Message)
            m.ShowDialog()
            Application.DoEvents()
            Application.Exit()
        End Try
    End Sub
End Class

''' <summary>
''' Speech and braille output that prefers JAWS and falls back to NVDA, with one instance reached
''' through GetInstance. The constructor makes sure the NVDA controller library is present before
''' both backends are built.
''' </summary>
Friend Class Output
    Dim jaws As JawsOutput
    Dim nvda As nvda
    Dim WriteLog As New Logger()
    ''' <summary>
    ''' GetInstance creates this on its first call and returns the same object afterwards.
    ''' </summary>
    Private Shared instance As Output
    Private Sub New()
        Try
            Dim nvdaDll As String = "nvdaControllerClient.dll"
            ' The library is looked for in the application base directory, which the Windows DLL
            ' search order checks first when the DllImport declarations in nvda are resolved.
            Dim appPath As String = System.AppDomain.CurrentDomain.BaseDirectory
            Dim nvdaDllPath As String = Path.Combine(appPath, nvdaDll)
            Dim url As String = "https://downloads.example/files/" & nvdaDll

            ' A missing file is downloaded into that folder. A WebException is swallowed, so
            ' construction carries on, and the NVDA calls later meet a DllNotFoundException that
            ' nvda.IsRunning turns into False. Other exceptions go to the outer handler, which
            ' logs them.
            If Not File.Exists(nvdaDllPath) Then
                Try
                    Using client As New WebClient()
                        client.DownloadFile(url, nvdaDllPath)
                    End Using
                Catch ex As WebException

                End Try
            End If


            ' Both backends are built even when the download failed, because nvda's constructor
            ' catches a missing library.
            jaws = New JawsOutput()
            nvda = New nvda()

        Catch ex As Exception
            If Debugger.IsAttached Then
                Throw
            End If
            WriteLog.ScriviLog("Errore durante l'inizializzazione: " & ex.Message)
        End Try
    End Sub
    Public Shared Function GetInstance() As Output
        If instance Is Nothing Then
            instance = New Output()
        End If
        Return instance
    End Function
    ''' <summary>
    ''' JAWS is used whenever IsAvailable reports it, even if NVDA is also running. Only without
    ''' JAWS is the text sent to NVDA, first as a braille message and then as speech, which by
    ''' default cancels speech already in progress. With neither reader present, the text is
    ''' dropped.
    ''' </summary>
    Public Sub Speak(text As String)
        Try
            If jaws.IsAvailable() Then
                jaws.Speak(text)
            ElseIf nvda.IsRunning Then
                nvda.Braille(text)
                nvda.Speak(text)
            Else
                Return
            End If
        Catch ex As Exception
            If Debugger.IsAttached Then
                Throw
            End If
            WriteLog.ScriviLog(ex.Message() & ex.StackTrace())
        End Try
    End Sub
    ''' <summary>
    ''' Follows the same order as Speak, so the reader that Speak would use is the one told to stop.
    ''' </summary>
    Public Sub StopSpeaking()
        Try
            If jaws.IsAvailable Then
                jaws.StopSpeaking()
            ElseIf nvda.IsRunning Then
                nvda.CancelSpeech()
            Else
                Return
            End If
        Catch ex As Exception
            If Debugger.IsAttached Then
                Throw
            End If
            WriteLog.ScriviLog(ex.Message() & ex.StackTrace())
        End Try
    End Sub
    Public Function IsJawsRunning() As Boolean
        Try
            Return jaws.IsAvailable
        Catch ex As Exception
            If Debugger.IsAttached Then
                Throw
            End If
            WriteLog.ScriviLog(ex.Message() & ex.StackTrace())
            Return False
        End Try
    End Function
    Public Function IsNvdaRunning() As Boolean
        Try
            Return nvda.IsRunning()
        Catch ex As Exception
            If Debugger.IsAttached Then
                Throw
            End If
            WriteLog.ScriviLog(ex.Message() & ex.StackTrace())
            Return False
        End Try
    End Function
End Class
''' <summary>
''' Wraps the JAWS API object from FSAPILib. available records only whether the object could be
''' created; IsAvailable checks on each call whether JAWS actually answers.
''' </summary>
Friend Class JawsOutput
    Dim api As IJawsApi
    Private WriteLog As New Logger
    Dim available As Boolean = False
    Public Sub New()
        Try
            api = New JawsApi()
            available = True
        Catch
            available = False
        End Try
    End Sub
    ''' <summary>
    ''' Each call probes JAWS with an empty SayString and returns its result, so Output.Speak makes
    ''' two SayString calls per text. Any exception gives False.
    ''' </summary>
    Public Function IsAvailable() As Boolean
        Try
            Return available AndAlso api.SayString(String.Empty, True)
        Catch
            Return False
        End Try
    End Function
    ''' <summary>
    ''' speech already catches its own exceptions, so this handler only sees failures outside that
    ''' call.
    ''' </summary>
    Public Sub Speak(text As String)
        Try
            speech(text)
        Catch ex As Exception
            If Debugger.IsAttached Then
                Throw
            End If
            WriteLog.ScriviLog(ex.Message() & ex.StackTrace())
        End Try

    End Sub
    Private Sub speech(text As String)
        Try
            ' The Boolean that SayString returns is not used here; only exceptions are logged.
            api.SayString(text, True)
        Catch ex As Exception
            If Debugger.IsAttached Then
                Throw
            End If
            WriteLog.ScriviLog(ex.Message() & ex.StackTrace())
        End Try

    End Sub
    Public Sub StopSpeaking()
        Try
            api.StopSpeech()
        Catch ex As Exception
            If Debugger.IsAttached Then
                Throw
            End If
            WriteLog.ScriviLog(ex.Message() & ex.StackTrace())
        End Try
    End Sub


End Class

''' <summary>
''' Calls the NVDA controller client library through P/Invoke. Each entry point returns 0 on
''' success. The public methods turn any other value into a Win32Exception carrying that code, which
''' is then logged, or rethrown under a debugger. They do nothing when NVDA is not running.
''' </summary>
Friend Class nvda
    Private WriteLog As New Logger
    ''' <summary>
    ''' CharSet.Unicode marshals the strings as UTF-16.
    ''' </summary>
    <DllImport("nvdaControllerClient.dll", CharSet:=CharSet.Unicode, EntryPoint:="nvdaController_brailleMessage")>
    Private Shared Function nvdaController_brailleMessage(message As String) As Integer
    End Function
    <DllImport("nvdaControllerClient.dll", EntryPoint:="nvdaController_cancelSpeech")>
    Private Shared Function nvdaController_cancelSpeech() As Integer
    End Function
    <DllImport("nvdaControllerClient.dll", CharSet:=CharSet.Unicode, EntryPoint:="nvdaController_speakText")>
    Private Shared Function nvdaController_speakText(text As String) As Integer
    End Function
    <DllImport("nvdaControllerClient.dll", EntryPoint:="nvdaController_testIfRunning")>
    Private Shared Function nvdaController_testIfRunning() As Integer
    End Function
    <DllImport("nvdaControllerClient.dll", CharSet:=CharSet.Unicode, EntryPoint:="nvdaController_getProcessId")>
    Private Shared Function nvdaController_getProcessId(ByRef processId As UInteger) As Integer
    End Function
    ''' <summary>
    ''' VB fills in the optional arguments at each call site, so SpeakSsml passes -1, 2 and True for
    ''' the symbol level, the priority and the asynchronous flag.
    ''' </summary>
    <DllImport("nvdaControllerClient.dll", CharSet:=CharSet.Unicode, EntryPoint:="nvdaController_speakSsml")>
    Private Shared Function nvdaController_speakSsml(ssml As String, Optional symbolLevel As Integer = -1, Optional priority As Integer = 2, Optional asynchronous As Boolean = True) As Integer
    End Function
    ''' <summary>
    ''' Delegate type for the SSML mark callback; the code below passes only Nothing where this type
    ''' is expected.
    ''' </summary>
    <UnmanagedFunctionPointer(Runtime.InteropServices.CallingConvention.Winapi, CharSet:=CharSet.Unicode)>
    Public Delegate Function OnSsmlMarkReached(mark As String) As Integer
    <DllImport("nvdaControllerClient.dll", CharSet:=CharSet.Unicode, EntryPoint:="nvdaController_setOnSsmlMarkReachedCallback")>
    Private Shared Function nvdaController_setOnSsmlMarkReachedCallback(callback As OnSsmlMarkReached) As Integer
    End Function

    ' The state at construction only: the calls below ask IsRunning each time, so NVDA started
    ' after this object was made is used too.
    Private available As Boolean = False
    ''' <summary>
    ''' A missing library and any other failure both leave available False, and nothing is thrown to
    ''' the caller.
    ''' </summary>
    Public Sub New()
        Try
            If nvdaController_testIfRunning() = 0 Then
                available = True

            End If
        Catch e As DllNotFoundException

            available = False
        Catch ex As Exception

            available = False
        End Try

    End Sub
    ''' <summary>
    ''' Being Shared, it can be read without an instance. It asks the library on every access, and a
    ''' missing library or any other exception reads as False.
    ''' </summary>
    Public Shared ReadOnly Property IsRunning() As Boolean
        Get
            Try
                Return nvdaController_testIfRunning() = 0
            Catch e As DllNotFoundException

                Return False
            Catch ex As Exception

                Return False
            End Try
        End Get
    End Property
    Public Sub Braille(message As String)
        Try
            If IsRunning Then
                Dim res As Integer = nvdaController_brailleMessage(message)
                If res <> 0 Then
                    Throw New Win32Exception(res)
                End If
            End If
        Catch ex As Exception
            If Debugger.IsAttached Then
                Throw
            End If
            WriteLog.ScriviLog(ex.Message() & ex.StackTrace())
        End Try
    End Sub

    Public Sub CancelSpeech()
        Try
            If IsRunning Then
                Dim res As Integer = nvdaController_cancelSpeech()
                If res <> 0 Then
                    Throw New Win32Exception(res)
                End If
            End If
        Catch ex As Exception
            If Debugger.IsAttached Then
                Throw
            End If
            WriteLog.ScriviLog(ex.Message() & ex.StackTrace())
        End Try
    End Sub

    ''' <summary>
    ''' interrupt defaults to True, so by default speech already in progress is cancelled before the
    ''' new text is spoken; Output.Speak relies on this default.
    ''' </summary>
    Public Sub Speak(text As String, Optional interrupt As Boolean = True)
        Try
            If IsRunning Then
                If interrupt Then
                    CancelSpeech()
                End If
                Dim res As Integer = nvdaController_speakText(text)
                If res <> 0 Then
                    Throw New Win32Exception(res)
                End If
            End If
        Catch ex As Exception
            If Debugger.IsAttached Then
                Throw
            End If
            WriteLog.ScriviLog(ex.Message() & ex.StackTrace())
        End Try

    End Sub

    ''' <summary>
    ''' The mark callback is cleared before and after speaking, so no mark in the SSML reaches
    ''' managed code. A nonzero code at any of the three steps skips the steps after it.
    ''' </summary>
    Public Sub SpeakSsml(ssml As String)
        Try
            If IsRunning Then
                Dim res As Integer = nvdaController_setOnSsmlMarkReachedCallback(Nothing)
                If res <> 0 Then
                    Throw New Win32Exception(res)
                End If
                res = nvdaController_speakSsml(ssml)
                If res <> 0 Then
                    Throw New Win32Exception(res)
                End If
                res = nvdaController_setOnSsmlMarkReachedCallback(Nothing)
                If res <> 0 Then
                    Throw New Win32Exception(res)
                End If
            End If
        Catch ex As Exception
            If Debugger.IsAttached Then
                Throw
            End If
            WriteLog.ScriviLog(ex.Message() & ex.StackTrace())
        End Try
    End Sub

    ''' <summary>
    ''' processId receives NVDA's process id through the ByRef argument. 0 is returned both when
    ''' NVDA is not running and when the call fails, so the result alone does not tell these cases
    ''' apart.
    ''' </summary>
    Public Function GetProcessId() As UInteger
        Try
            If IsRunning Then
                Dim processId As UInteger
                Dim res As Integer = nvdaController_getProcessId(processId)
                If res <> 0 Then
                    Throw New Win32Exception(res)
                End If
                Return processId
            End If
            Return 0

        Catch ex As Exception
            If Debugger.IsAttached Then
                Throw
            End If
            WriteLog.ScriviLog(ex.Message() & ex.StackTrace())
            Return 0
        End Try

    End Function
End Class
