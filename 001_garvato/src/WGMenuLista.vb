Imports System.ComponentModel

''' <summary>
''' Form that hosts a WGLista with a title and an options list opened with Alt, as in TalteLor.
''' Enter raises ElementoSelezionato with the id of the entry under the cursor, or
''' ElementiSelezionati when entries are marked with Space (multiselezioneconsentita); Esc closes
''' the options list or raises escpremuto. Every member can be called from any thread.
''' </summary>
<Designer(GetType(MyFormDesigner))>
Public Class WGMenuLista
    Inherits Form

    Public Event ElementoSelezionato(ByVal id As String)
    Public Event ElementiSelezionati(ByVal ids As List(Of String))
    Public Event escpremuto As EventHandler

    ''' <summary>
    ''' With this set, Enter raises nothing: the list is only read.
    ''' </summary>
    Public inviononconsentito As Boolean = False

    Private WithEvents lista As New WGLista
    Private WithEvents menuopzioni As New MenuObject
    Private titololb As New Label
    Private eventiOpzioni As New Dictionary(Of String, EventHandler)
    Private MenuOpzioniAperto As Boolean = False
    Private multiselezione As Boolean = False
    ''' <summary>
    ''' Texts of the entries marked with Space, in the order they were marked.
    ''' </summary>
    Private marcati As New List(Of String)
    Private lettura As sintesivocale = sintesivocale.GetInstance
    Private WriteLog As New Logger

    Public Sub New()
        Try
            WGFormUtils.PreparaFinestra(Me, titololb)
            lista.Dock = DockStyle.Fill
            menuopzioni.Dock = DockStyle.Fill
            menuopzioni.Visible = False
            Me.Controls.Add(lista)
            Me.Controls.Add(menuopzioni)
            Me.Controls.Add(titololb)
        Catch ex As Exception
            If Debugger.IsAttached Then Throw
            WriteLog.ScriviLog(ex.Message & ex.StackTrace)
            Dim messaggio As New TalteLor(False)
            messaggio.Messaggio("Si è verificato un errore: " & ex.Message)
            messaggio.ShowDialog()
            Application.DoEvents()
            Application.Exit()
        End Try
    End Sub

    ''' <summary>
    ''' Sets the title; once the list is shown, the new title is spoken.
    ''' </summary>
    Public Sub ImpostaTitolo(ByVal titolo As String)
        If Me.InvokeRequired Then
            Me.Invoke(New MethodInvoker(Sub() ImpostaTitolo(titolo)))
        Else
            titololb.Text = titolo
            lista.AccessibleName = titolo
            If Me.Visible Then lettura.LeggiTesto(titolo)
        End If
    End Sub

    Public Sub AggiungiElemento(ByVal testo As String, Optional ByVal id As String = "")
        lista.AggiungiElemento(testo, id)
    End Sub

    Public Sub pulisci()
        marcati.Clear()
        lista.pulisci()
    End Sub

    Public Sub aggiungiopzione(ByVal testo As String, ByVal evento As EventHandler)
        If Me.InvokeRequired Then
            Me.Invoke(New MethodInvoker(Sub() aggiungiopzione(testo, evento)))
        Else
            If Not eventiOpzioni.ContainsKey(testo) Then menuopzioni.Items.Add(testo)
            eventiOpzioni(testo) = evento
        End If
    End Sub

    Public Sub opzionipulisci()
        If Me.InvokeRequired Then
            Me.Invoke(New MethodInvoker(AddressOf opzionipulisci))
        Else
            menuopzioni.Items.Clear()
            eventiOpzioni.Clear()
        End If
    End Sub

    ''' <summary>
    ''' With multi-selection on, Space marks or unmarks the entry under the cursor.
    ''' </summary>
    Public Property multiselezioneconsentita As Boolean
        Get
            Return multiselezione
        End Get
        Set(value As Boolean)
            multiselezione = value
            If Not value Then marcati.Clear()
        End Set
    End Property

    ''' <summary>
    ''' Id of the entry under the cursor, or an empty string.
    ''' </summary>
    Public Function OttieniElemento() As String
        Return lista.OttieniIdElementoSelezionato()
    End Function

    ''' <summary>
    ''' Ids of the marked entries; with none marked, the id of the entry under the cursor.
    ''' </summary>
    Public Function ottienielementi() As List(Of String)
        If marcati.Count = 0 Then Return lista.OttieniElementiSelezionati()
        Return marcati.Where(Function(testo) lista.IdElementi.ContainsKey(testo)).Select(Function(testo) lista.IdElementi(testo)).ToList()
    End Function

    Public Function ottieniindice() As Integer
        Return lista.ultimoelementoselezionato()
    End Function

    Public Sub SelezionaElemento(ByVal indice As Integer)
        lista.selezionaitem(indice)
    End Sub

    ''' <summary>
    ''' Shows the list, modal when dialog is True, and speaks its title.
    ''' </summary>
    Public Sub avvia(Optional ByVal dialog As Boolean = False)
        If Me.InvokeRequired Then
            Me.Invoke(New MethodInvoker(Sub() avvia(dialog)))
        Else
            Try
                If lettura.nvdarunning = False Then lettura.LeggiTesto(titololb.Text)
                lista.Focus()
                If dialog Then
                    WGFormUtils.MostraModale(Me)
                Else
                    Me.Show()
                    Me.Activate()
                    lista.Focus()
                End If
            Catch ex As Exception
                If Debugger.IsAttached Then Throw
                WriteLog.ScriviLog(ex.Message & ex.StackTrace)
                Dim messaggio As New TalteLor(False)
                messaggio.Messaggio("Si è verificato un errore: " & ex.Message)
                messaggio.ShowDialog()
            End Try
        End If
    End Sub

    Public Sub avviaDialog()
        avvia(True)
    End Sub

    ''' <summary>
    ''' Closes the list: a modal one returns from avvia, any other is disposed.
    ''' </summary>
    Public Sub abbandona()
        If Me.IsDisposed Then Return
        If Me.InvokeRequired Then
            Me.Invoke(New MethodInvoker(AddressOf abbandona))
        Else
            ' Mono ignores Close on a window while another dialog is active: a dialog then ends
            ' through its DialogResult, as on Windows, and any other list is disposed.
            If Me.Modal Then Me.DialogResult = DialogResult.Cancel
            Me.Close()
            If Not Me.Modal AndAlso Not Me.IsDisposed Then Me.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Coming back to the list puts the cursor back on it, or on the options when they are open.
    ''' </summary>
    Protected Overrides Sub OnActivated(e As EventArgs)
        MyBase.OnActivated(e)
        If MenuOpzioniAperto Then menuopzioni.Focus() Else lista.Focus()
    End Sub

    Private Sub apriopzioni()
        If MenuOpzioniAperto Then Return
        If menuopzioni.Items.Count = 0 Then
            Dim messaggio As New TalteLor(False)
            messaggio.Messaggio("Non sono presenti opzioni per questa funzionalità")
            messaggio.Show()
            Return
        End If
        MenuOpzioniAperto = True
        lista.Visible = False
        menuopzioni.Visible = True
        menuopzioni.Focus()
        menuopzioni.SelectedIndex = 0
        lettura.LeggiTesto("Menù opzioni")
    End Sub

    Private Sub chiudiopzioni()
        MenuOpzioniAperto = False
        menuopzioni.Visible = False
        lista.Visible = True
        lista.Focus()
    End Sub

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
        Try
            If My.Computer.Keyboard.AltKeyDown Then
                apriopzioni()
                Return True
            End If
            If keyData = Keys.Enter Then
                If MenuOpzioniAperto Then
                    Dim testo As String = menuopzioni.SelectedItem.ToString()
                    chiudiopzioni()
                    eventiOpzioni(testo).Invoke(Me, EventArgs.Empty)
                ElseIf inviononconsentito Then
                ElseIf marcati.Count > 0 Then
                    RaiseEvent ElementiSelezionati(ottienielementi())
                Else
                    RaiseEvent ElementoSelezionato(OttieniElemento())
                End If
                Return True
            ElseIf keyData = Keys.Escape Then
                If MenuOpzioniAperto Then
                    chiudiopzioni()
                Else
                    RaiseEvent escpremuto(Me, EventArgs.Empty)
                End If
                Return True
            ElseIf keyData = Keys.Space AndAlso multiselezione AndAlso Not MenuOpzioniAperto AndAlso lista.SelectedItem IsNot Nothing Then
                Dim testo As String = lista.SelectedItem.ToString()
                If marcati.Remove(testo) Then
                    lettura.LeggiTesto("Non selezionato " & testo)
                Else
                    marcati.Add(testo)
                    lettura.LeggiTesto("Selezionato " & testo)
                End If
                Return True
            End If
            Return MyBase.ProcessCmdKey(msg, keyData)
        Catch ex As Exception
            If Debugger.IsAttached Then Throw
            WriteLog.ScriviLog(ex.Message & ex.StackTrace)
            Dim messaggio As New TalteLor(False)
            messaggio.Messaggio("Si è verificato un errore: " & ex.Message)
            messaggio.ShowDialog()
            Return True
        End Try
    End Function
End Class
