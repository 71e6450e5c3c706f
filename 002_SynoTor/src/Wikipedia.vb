''' <summary>
''' Two plain data holders, each carrying only a title and an identifier.
''' </summary>
Public Class Wikipedia
    Public Property Title As String
    Public Property Id As String

End Class
Public Class WikipediaSection
    Public Property Title As String
    Public Property Id As String
End Class
