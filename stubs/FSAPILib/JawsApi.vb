' Stand-in for FSAPILib, the screen reader's API (JAWS). It is not the real screen reader: every
' non-empty text it is asked to say is written to standard output, one line each, so a run shows
' what the program speaks.
Namespace FSAPILib

    Public Interface IJawsApi
        Function SayString(testo As String, interrompi As Boolean) As Boolean
        Function StopSpeech() As Boolean
    End Interface

    Public Class JawsApi
        Implements IJawsApi

        Public Function SayString(testo As String, interrompi As Boolean) As Boolean Implements IJawsApi.SayString
            If Not String.IsNullOrEmpty(testo) Then
                System.Console.Out.WriteLine(testo.Replace(vbCr, " ").Replace(vbLf, " "))
                System.Console.Out.Flush()
            End If
            Return True
        End Function

        Public Function StopSpeech() As Boolean Implements IJawsApi.StopSpeech
            Return True
        End Function
    End Class

End Namespace
