''' <summary>
''' Plain data holder pairing a numeric Id with a title and text.
''' </summary>
Public Class Nota

#Region "Proprieta'"
    Public Property Id As Integer
    Public Property Titolo As String
    Public Property Testo As String

#End Region
End Class
