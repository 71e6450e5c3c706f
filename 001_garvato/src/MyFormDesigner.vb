' Hides every property of the designed component at design time by emptying the property
' dictionary before base filtering; failures are rethrown under a debugger, otherwise logged,
' shown and followed by application exit.
Option Strict Off
Option Explicit On


Imports Microsoft.VisualBasic
Imports System.ComponentModel.Design
Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports System.Linq
Imports System.Diagnostics.Debug


Friend Class MyFormDesigner
    Inherits ComponentDesigner
    Private WriteLog As New Logger()


    Protected Overrides Sub PostFilterProperties(ByVal properties As IDictionary)
        Try
            ' Keys are copied first because removing entries while enumerating the dictionary's
            ' own Keys would break the enumeration.
            Dim propsToRemove As New List(Of String)(properties.Keys.Cast(Of String)())

            For Each stringa As String In propsToRemove
                properties.Remove(stringa)
            Next

            Call MyBase.PostFilterProperties(properties)
        Catch ex As Exception
            If Diagnostics.Debugger.IsAttached Then
                Throw
            Else
                WriteLog.ScriviLog(ex.Message & ex.StackTrace)
                Dim messaggi As New TalteLor(False)
                messaggi.Messaggio("Si è verificato un'errore: " & ex.Message)
                messaggi.Show()
                ' Lets the non-modal message window paint before Exit closes every window.
                Application.DoEvents()
                Application.Exit()
            End If
        End Try

    End Sub


End Class
