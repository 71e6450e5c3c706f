Partial Class Campi
    Inherits System.Windows.Forms.Form

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' The hook goes at once, so a window that the Fine handler opens before the put-off
        ' dispose gets its own Tab and Alt.
        If disposing AndAlso _hookID <> IntPtr.Zero Then
            UnhookWindowsHookEx(_hookID)
            _hookID = IntPtr.Zero
        End If
        If WGFormUtils.RinviaDispose(Me, disposing) Then Return
        MyBase.Dispose(disposing)
    End Sub

End Class
