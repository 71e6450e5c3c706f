Partial Class Campi
    Inherits System.Windows.Forms.Form

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing AndAlso _hookID <> IntPtr.Zero Then
            UnhookWindowsHookEx(_hookID)
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
