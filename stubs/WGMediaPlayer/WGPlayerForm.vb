' Stand-in for WGMediaPlayer.dll, the maker's media player, not the player itself: a form that lists
' the queued media and plays nothing. Esc closes it; closing raises chiudiplayer and chiusura.

Namespace WGMediaPlayer

    Public Enum ElementType
        Files
        Path
    End Enum

    Public Class WGPlayerForm
        Inherits Form

        Public Event chiudiplayer As EventHandler
        Public Event chiusura As EventHandler

        Private ReadOnly elenco As New ListBox With {.Dock = DockStyle.Fill}

        Public Sub New()
            Controls.Add(elenco)
            KeyPreview = True
        End Sub

        Public Sub CaricaElemento(percorso As String, tipo As ElementType)
            elenco.Items.Add(percorso)
        End Sub

        Public Sub avvia(titolo As String, dialog As Boolean)
            Text = titolo
            Console.Out.WriteLine(titolo & ": " & elenco.Items.Count & " elementi")
            If elenco.Items.Count > 0 Then elenco.SelectedIndex = 0
            ' Under Mono a modal window on screen keeps the focus from any other, so the player then
            ' runs as a dialog too, to be usable from the keyboard.
            If dialog OrElse Application.OpenForms.Cast(Of Form)().Any(Function(f) f.Modal) Then ShowDialog() Else Show()
        End Sub

        Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
            MyBase.OnKeyDown(e)
            If e.KeyCode = Keys.Escape Then Close()
        End Sub

        Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
            MyBase.OnFormClosed(e)
            RaiseEvent chiudiplayer(Me, EventArgs.Empty)
            RaiseEvent chiusura(Me, EventArgs.Empty)
        End Sub
    End Class

End Namespace
