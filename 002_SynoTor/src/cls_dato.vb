''' <summary>
''' Field-only data classes: Dato holds Id, Nome and a Valore list; elencodato holds Id and Nome.
''' </summary>
Public Class Valore
    Public Nome As String
    Public t As String


End Class

Public Class Dato
    Public Id As Integer
    Public Nome As String
    Public Valori As New List(Of Valore)()

End Class

Public Class elencodato
    Public Id As Integer
    Public Nome As String
End Class
