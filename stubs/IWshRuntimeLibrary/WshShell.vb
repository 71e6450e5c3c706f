' Stand-in for IWshRuntimeLibrary (Windows Script Host), not the Windows library: a shortcut is a
' small text file holding its target, working folder and description.
Namespace IWshRuntimeLibrary

    Public Interface IWshShortcut
        Property TargetPath As String
        Property WorkingDirectory As String
        Property Description As String
        Sub Save()
    End Interface

    Public Class WshShell
        ''' <summary>
        ''' Unlike Windows Script Host, which loads the properties of a shortcut already at that
        ''' path, this stub always starts with empty ones.
        ''' </summary>
        Public Function CreateShortcut(percorso As String) As Object
            Return New WshShortcut(percorso)
        End Function
    End Class

    Friend Class WshShortcut
        Implements IWshShortcut

        Private ReadOnly percorso As String

        Public Sub New(percorso As String)
            Me.percorso = percorso
        End Sub

        Public Property TargetPath As String Implements IWshShortcut.TargetPath
        Public Property WorkingDirectory As String Implements IWshShortcut.WorkingDirectory
        Public Property Description As String Implements IWshShortcut.Description

        Public Sub Save() Implements IWshShortcut.Save
            System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(percorso))
            System.IO.File.WriteAllLines(percorso, {"[Shortcut]", "TargetPath=" & TargetPath,
                                                    "WorkingDirectory=" & WorkingDirectory,
                                                    "Description=" & Description})
        End Sub
    End Class

End Namespace
