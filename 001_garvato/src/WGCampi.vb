''' <summary>
''' Declares an empty friend class with no members of its own.
''' </summary>
Friend Class WGCampi

End Class
