' Checks connectivity by pinging the host named in the SYNOTOR_PING environment variable, or a
' fixed fallback host when it is unset, and gives True only on a successful reply; any exception
' gives False.
Imports System.Net.NetworkInformation

Public Class connessione
    Public Function VerificaConnessione() As Boolean
        Try
            Using ping As New Ping()
                Dim reply As PingReply = ping.Send(If(Environment.GetEnvironmentVariable("SYNOTOR_PING"), "www.google.com"))
                Return reply.Status = IPStatus.Success
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
