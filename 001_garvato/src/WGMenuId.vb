' Full-screen, topmost, keyboard-driven menu form. The caller adds entries with AggiungiVoce,
' which keeps each display text and its id at the same position in two parallel lists. The caller
' then calls AvviaSincrono with a title, which lays out the title label above the list, announces
' the title and hands the form to WGFormUtils.MostraModale. Enter raises sceltaeseguita with the
' id of the selected entry, and Escape or Backspace raise chiuso and dispose the form. Errors are
' rethrown under a debugger; otherwise they are logged and shown in a TalteLor dialog, and every
' handler except AvviaSincrono then exits the application.
Imports System.Windows.Forms.Form
Imports System.Diagnostics
Imports System.ComponentModel
Imports System.Runtime.InteropServices
<Designer(GetType(MyFormDesigner))> Public Class WGMenuId
    Inherits Form
    ''' <summary>
    ''' Raised only from ProcessCmdKey on Enter, carrying the id stored at the selected entry's
    ''' index.
    ''' </summary>
    Public Shadows Event sceltaeseguita(ByVal id As String)
    ''' <summary>
    ''' Raised with Nothing as the event arguments, just before the form disposes itself on Escape
    ''' or Backspace.
    ''' </summary>
    Public Shadows Event chiuso As EventHandler
    'ereditazione form
    <Browsable(False)>
    Public Overloads Property AcceptButton As IButtonControl
    ''' <summary>
    ''' Each of these auto-properties has its own backing value and hides the inherited Form member
    ''' of the same name, both from code holding a WGMenuId reference and from the designer's
    ''' property grid.
    ''' </summary>
    <Browsable(False)>
    Public Overloads Property AutoScaleMode As AutoScaleMode
    <Browsable(False)>
    Public Overloads Property AutoScroll As Boolean
    <Browsable(False)>
    Public Overloads Property AutoScrollMargin As Size
    <Browsable(False)>
    Public Overloads Property AutoScrollMinSize As Size
    <Browsable(False)>
    Public Overloads Property BackColor As Color
    <Browsable(False)>
    Public Overloads Property BackgroundImage As Image
    <Browsable(False)>
    Public Overloads Property BackgroundImageLayout As ImageLayout
    <Browsable(False)>
    Public Overloads Property CancelButton As IButtonControl
    <Browsable(False)>
    Public Overloads Property ControlBox As Boolean = False
    <Browsable(False)>
    Public Overloads Property FormBorderStyle As FormBorderStyle
    <Browsable(False)>
    Public Overloads Property HelpButton As Boolean
    <Browsable(False)>
    Public Overloads Property Icon As Icon
    <Browsable(False)>
    Public Overloads Property IsMdiContainer As Boolean
    <Browsable(False)>
    Public Overloads Property KeyPreview As Boolean = False
    <Browsable(False)>
    Public Overloads Property MaximizeBox As Boolean
    <Browsable(False)>
    Public Overloads Property MinimizeBox As Boolean
    <Browsable(False)>
    Public Overloads Property Opacity As Double
    <Browsable(False)>
    Public Overloads Property ShowIcon As Boolean
    <Browsable(False)>
    Public Overloads Property ShowInTaskbar As Boolean
    <Browsable(False)>
    Public Overloads Property SizeGripStyle As SizeGripStyle
    <Browsable(False)>
    Public Overloads Property StartPosition As FormStartPosition
    <Browsable(False)>
    Public Overloads Property TransparencyKey As Color
    <Browsable(False)>
    Public Overloads Property WindowState As FormWindowState = FormWindowState.Maximized
    Private WriteLog As New Logger
    ''' <summary>
    ''' Its Items must stay index-aligned with listaId, because an index selected here is read back
    ''' from that list.
    ''' </summary>
    Private WithEvents menuvoci As New MenuObject
    ''' <summary>
    ''' Ids in the same order as the menu entries, so the id for the entry at SelectedIndex n is
    ''' item n.
    ''' </summary>
    Private listaId As New List(Of String)
    ''' <summary>
    ''' Shared speech instance; its nvdarunning flag decides whether the title is spoken directly or
    ''' exposed only through accessibility properties.
    ''' </summary>
    Private lettura As sintesivocale = sintesivocale.GetInstance
    Private WithEvents titololb As New Label
    ''' <summary>
    ''' Set only by AvviaSincrono; the Load handler disposes the form if this is still empty or
    ''' Nothing.
    ''' </summary>
    Dim titolo As String
    Dim scelta As String
    ''' <summary>
    ''' Win32 values: the style index and its system-menu bit are used in OnLoad, and WM_SYSCOMMAND
    ''' with SC_KEYMENU is the message that Alt or F10 sends to open the window menu.
    ''' </summary>
    Const GWL_STYLE As Integer = (-16)
    Const WS_SYSMENU As Integer = &H80000
    Const SW_MAXIMIZE As Integer = 3
    Const WM_SYSCOMMAND As Integer = &H112
    Const SC_KEYMENU As Integer = &HF100
    <DllImport("user32.dll", EntryPoint:="SetWindowLong", SetLastError:=True)>
    Private Shared Function SetWindowLong(ByVal hWnd As IntPtr,
                                          ByVal nIndex As Integer,
                                          ByVal dwNewLong As Integer) As Integer
    End Function
    <DllImport("user32.dll", EntryPoint:="GetWindowLong", SetLastError:=True)>
    Private Shared Function GetWindowLong(ByVal hWnd As IntPtr,
                                          ByVal nIndex As Integer) As Integer
    End Function
    <DllImport("user32.dll", EntryPoint:="ShowWindow")>
    Private Shared Function ShowWindow(ByVal hWnd As IntPtr,
                                       ByVal nCmdShow As Integer) As Boolean
    End Function

    ''' <summary>
    ''' Marshals to the UI thread, then calls the base OnLoad, which raises Load and runs
    ''' WGMenuId_Load. It then clears WS_SYSMENU from the native style, for example &amp;H00CF0000
    ''' And Not &amp;H80000 gives &amp;H00C70000, removing the system menu and caption buttons
    ''' before maximizing natively.
    ''' </summary>
    Protected Overrides Sub OnLoad(e As EventArgs)
        If Me.InvokeRequired Then
            Me.Invoke(New MethodInvoker(Sub() OnLoad(e)))
        Else
            MyBase.OnLoad(e)
            Dim fHandle As IntPtr = Me.Handle
            Dim fFlags As Integer = GetWindowLong(fHandle, GWL_STYLE)
            SetWindowLong(fHandle, GWL_STYLE, fFlags And Not WS_SYSMENU)
            ShowWindow(fHandle, SW_MAXIMIZE)
        End If
    End Sub
    Protected Overrides Sub Dispose(disposing As Boolean)
        ' When RinviaDispose returns True, this call returns without running base disposal.
        If WGFormUtils.RinviaDispose(Me, disposing) Then Return
        MyBase.Dispose(disposing)
    End Sub
    Protected Overrides Sub WndProc(ByRef m As Message)
        ' Dropping this message keeps Alt or F10 from activating the window menu and taking focus
        ' from the list; every other message goes to the base handler.
        If m.Msg = WM_SYSCOMMAND AndAlso m.WParam.ToInt32 = SC_KEYMENU Then
            Return
        End If
        MyBase.WndProc(m)
    End Sub
    Sub New()
        Try
            ' Not docked: AvviaSincrono places the list below the title.
            menuvoci.Dock = DockStyle.None
            ' Adding the controls only creates them; their size, font and position are set later
            ' in AvviaSincrono.
            Me.Controls.Add(menuvoci)
            Me.Controls.Add(titololb)
            Me.TopMost = True
        Catch ex As Exception
            ' This error pattern recurs below: rethrow when debugging; otherwise log the message
            ' and stack trace, show the dialog, pump pending messages and exit the application.
            If Debugger.IsAttached Then
                Throw
            Else
                WriteLog.ScriviLog(ex.Message & ex.StackTrace)
                Dim RelazErr As New TalteLor(False)
                RelazErr.Messaggio("Si è verificato un errore: " & ex.Message)
                RelazErr.ShowDialog()
                Application.DoEvents()
                Application.Exit()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' aggiunge voci al menù
    ''' </summary>
    ''' <param name="voce"></param>
    ''' <param name="id"></param>
    Public Sub AggiungiVoce(ByVal voce As String, ByVal id As String)
        If Me.InvokeRequired Then
            Me.Invoke(New MethodInvoker(Sub() AggiungiVoce(voce, id)))
        Else
            Try
                ' The entry is added before its id, so if Items.Add throws, no id is added and the
                ' two lists stay aligned. Ids are not checked for duplicates. For example,
                ' ("Apri","A1") then ("Esci","X") sit at indexes 0 and 1, and Enter on index 1
                ' raises "X".
                menuvoci.Items.Add(voce)
                listaId.Add(id)
            Catch ex As Exception
                If Debugger.IsAttached Then
                    Throw
                Else
                    WriteLog.ScriviLog(ex.Message & ex.StackTrace)
                    Dim RelazErr As New TalteLor(False)
                    RelazErr.Messaggio("Si è verificato un errore: " & ex.Message)
                    RelazErr.ShowDialog()
                    Application.DoEvents()
                    Application.Exit()
                End If
            End Try

        End If

    End Sub
    ''' <summary>
    ''' visualizza il menù in modalità sincrona con focus
    ''' </summary>
    ''' <param name="titolomenu">stringa da mostrare sopra le voci del menù</param>
    Public Sub AvviaSincrono(ByVal titolomenu As String)
        If Me.InvokeRequired Then
            Me.Invoke(New MethodInvoker(Sub() AvviaSincrono(titolomenu)))
        Else
            Try
                Me.Text = "SynoTor"
                titolo = titolomenu
                titololb.AutoSize = True
                titololb.Font = New Font("arial", 30, FontStyle.Bold)
                titololb.Text = titolomenu
                ' With a screen reader running, the title is exposed as the list's accessible name
                ' for the reader to announce. Otherwise the list gets no accessible role and the
                ' title is spoken directly.
                If lettura.nvdarunning Then
                    menuvoci.AccessibleName = titolomenu
                    menuvoci.AccessibleDefaultActionDescription = titolomenu
                Else
                    menuvoci.AccessibleRole = AccessibleRole.None
                    lettura.LeggiTesto(titolomenu)
                End If
                menuvoci.Width = 800
                menuvoci.Height = 800
                ' Only X = 10 survives here, because the next line overrides Top. For example, a
                ' label with Top 0 and Height 46 places the list at Top 51.
                menuvoci.Location = New Point(10, 140)
                menuvoci.Top = titololb.Top + titololb.Height + 5
                menuvoci.Font = New Font("Arial", 30, FontStyle.Italic)
                ' Index 0 exists only if AggiungiVoce has been called before this method.
                menuvoci.SelectedIndex = 0
                WGFormUtils.MostraModale(Me)
            Catch ex As Exception
                If Debugger.IsAttached Then
                    Throw
                Else
                    WriteLog.ScriviLog(ex.Message & ex.StackTrace)
                    Dim RelazErr As New TalteLor(False)
                    RelazErr.Messaggio("Si è verificato un errore: " & ex.Message)
                    RelazErr.ShowDialog()
                End If
            End Try

        End If

    End Sub

    Private Sub WGMenuId_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        If Me.InvokeRequired Then
            Me.Invoke(New MethodInvoker(Sub() WGMenuId_Load(sender, e)))
        Else
            Try
                ' In VB, Nothing compares equal to "", so this check also catches a form loaded
                ' without AvviaSincrono ever being called.
                If titolo = "" Then
                    Dim RelazErr As New TalteLor(False)
                    RelazErr.Messaggio("Si è verificato un errore imprevisto: Titolo del menù non presente")
                    RelazErr.ShowDialog()
                    Me.Dispose()
                    Return
                End If
                Me.ControlBox = False

                Me.WindowState = FormWindowState.Maximized


                ' Focus goes to the list, and the first entry is selected again so keyboard input
                ' starts at the top.
                Me.Focus()
                menuvoci.Focus()
                menuvoci.SelectedIndex = 0
            Catch ex As Exception
                If Debugger.IsAttached Then
                    Throw
                Else
                    WriteLog.ScriviLog(ex.Message & ex.StackTrace)
                    Dim RelazErr As New TalteLor(False)
                    RelazErr.Messaggio("Si è verificato un errore: " & ex.Message)
                    RelazErr.ShowDialog()
                    Application.DoEvents()
                    Application.Exit()
                End If
            End Try

        End If

    End Sub

    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, keyData As System.Windows.Forms.Keys) As Boolean
        Try
            ' Returning True consumes Enter so the list never handles it. If nothing is selected,
            ' Item(-1) throws and the catch below handles it.
            If keyData = Keys.Enter Then
                scelta = listaId.Item(menuvoci.SelectedIndex)
                RaiseEvent sceltaeseguita(scelta)
                Return True

            ElseIf keyData = Keys.Alt Then
                Dim report As New TalteLor(False)
                report.Messaggio("Non sono presenti opzioni da mostrare")
                report.ShowDialog()
            ElseIf My.Computer.Keyboard.AltKeyDown Then
                Dim report As New TalteLor(False)
                report.Messaggio("Non ci sono opzioni da mostrare")
                report.ShowDialog()
            ElseIf keyData = Keys.Escape Then
                ' Escape and Backspace behave the same way: listeners get chiuso first, then the
                ' form is disposed.
                RaiseEvent chiuso(Me, Nothing)
                Me.Dispose()
            ElseIf keyData = Keys.Back Then
                RaiseEvent chiuso(Me, Nothing)
                Me.Dispose()
            End If
            Return MyBase.ProcessCmdKey(msg, keyData)
        Catch ex As Exception
            If Debugger.IsAttached Then
                Throw
            Else
                WriteLog.ScriviLog(ex.Message & ex.StackTrace)
                Dim RelazErr As New TalteLor(False)
                RelazErr.Messaggio("Si è verificato un errore: " & ex.Message)
                RelazErr.ShowDialog()
                Application.DoEvents()
                Application.Exit()
            End If
        End Try

    End Function
End Class
