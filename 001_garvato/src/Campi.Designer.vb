Partial Class Campi
    Inherits System.Windows.Forms.Form

    Protected Overrides Sub Dispose(disposing As Boolean)
        If WGFormUtils.RinviaDispose(Me, disposing) Then Return
        If disposing AndAlso _hookID <> IntPtr.Zero Then
            UnhookWindowsHookEx(_hookID)
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
