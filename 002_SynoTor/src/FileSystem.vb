Imports System.Runtime.InteropServices

Public Class FileSystem

    ''' <summary>
    ''' Builds the double-null-terminated list that the shell reads from pFrom and pTo. Each path is
    ''' followed by a null char, and one more null closes the list, so {"a", "b"} becomes
    ''' "a\0b\0\0". A Nothing array yields an empty string.
    ''' </summary>
    Private Shared Function StringArrayToMultiString(ByVal stringArray As String()) As String
        Dim risultato As String = ""
        If stringArray Is Nothing Then
            Return ""
        Else
            For Each elemento As String In stringArray
                risultato = risultato & elemento & vbNullChar
            Next
            risultato &= vbNullChar
            Return risultato
        End If
    End Function

    ''' <summary>
    ''' Wraps both paths in one-element arrays and hands them to the array overload. The result is
    ''' True only when SHFileOperation returns zero.
    ''' </summary>
    Public Function Copy(ByVal source As String, ByVal dest As String) As Boolean
        Return Copy(New String() {source}, New String() {dest})
    End Function

    ''' <summary>
    ''' The shell reads the paths through raw pointers, so the list strings are copied into
    ''' unmanaged UTF-16 buffers first. Both buffers are freed right after the call returns. Any
    ''' nonzero result from the shell is reported as False.
    ''' </summary>
    Private Function Copy(ByVal source As String(), ByVal dest As String()) As Boolean
        Dim operazione As Win32.SHFILEOPSTRUCT
        operazione = New Win32.SHFILEOPSTRUCT()
        ' A zero handle gives the shell no owner window for any dialog it shows.
        operazione.hwnd = IntPtr.Zero
        operazione.wFunc = Win32.FO_COPY
        Dim origine As String = StringArrayToMultiString(source)
        Dim destinazione As String = StringArrayToMultiString(dest)
        operazione.pFrom = Marshal.StringToHGlobalUni(origine)
        operazione.pTo = Marshal.StringToHGlobalUni(destinazione)
        ' Only confirmation prompts are suppressed here, so the shell may still show progress and
        ' error dialogs. Existing targets are overwritten without asking.
        operazione.fFlags = CUShort(Win32.ShellFileOperationFlags.FOF_NOCONFIRMATION)
        operazione.lpszProgressTitle = ""
        operazione.fAnyOperationsAborted = 0
        operazione.hNameMappings = IntPtr.Zero
        ' The structure is passed ByRef, so the shell can write fields such as
        ' fAnyOperationsAborted back into it.
        Dim esito As Integer = Win32.SHFileOperation(operazione)
        Marshal.FreeHGlobal(operazione.pFrom)
        Marshal.FreeHGlobal(operazione.pTo)
        If esito <> 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    Public Function Move(ByVal source As String, ByVal dest As String) As Boolean
        Return Move(New String() {source}, New String() {dest})
    End Function

    ''' <summary>
    ''' Deletes one path through the shell with prompts, error boxes and the progress window all
    ''' suppressed, so a failure shows only as a False return. FOF_ALLOWUNDO is not among the flags,
    ''' so the item is removed permanently instead of going to the Recycle Bin.
    ''' </summary>
    Public Function Delete(ByVal file As String) As Boolean
        Dim operazione As Win32.SHFILEOPSTRUCT
        operazione = New Win32.SHFILEOPSTRUCT()
        operazione.hwnd = IntPtr.Zero
        operazione.wFunc = Win32.FO_DELETE
        Dim origine As String = StringArrayToMultiString(New String() {file})
        operazione.pFrom = Marshal.StringToHGlobalUni(origine)
        ' A delete has no destination, so pTo stays null and only the pFrom buffer needs freeing
        ' afterwards.
        operazione.pTo = IntPtr.Zero
        operazione.fFlags = CUShort(Win32.ShellFileOperationFlags.FOF_NOERRORUI Or
                                    Win32.ShellFileOperationFlags.FOF_NOCONFIRMMKDIR Or
                                    Win32.ShellFileOperationFlags.FOF_NOCONFIRMATION Or
                                    Win32.ShellFileOperationFlags.FOF_SILENT)
        operazione.lpszProgressTitle = ""
        operazione.fAnyOperationsAborted = 0
        operazione.hNameMappings = IntPtr.Zero
        Dim esito As Integer = Win32.SHFileOperation(operazione)
        Marshal.FreeHGlobal(operazione.pFrom)
        If esito <> 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Follows the same steps as the array Copy, differing only in FO_MOVE. Both unmanaged buffers
    ''' are released after the call.
    ''' </summary>
    Private Function Move(ByVal source As String(), ByVal dest As String()) As Boolean
        Dim operazione As Win32.SHFILEOPSTRUCT
        operazione = New Win32.SHFILEOPSTRUCT()
        operazione.hwnd = IntPtr.Zero
        operazione.wFunc = Win32.FO_MOVE
        Dim origine As String = StringArrayToMultiString(source)
        Dim destinazione As String = StringArrayToMultiString(dest)
        operazione.pFrom = Marshal.StringToHGlobalUni(origine)
        operazione.pTo = Marshal.StringToHGlobalUni(destinazione)
        operazione.fFlags = CUShort(Win32.ShellFileOperationFlags.FOF_NOCONFIRMATION)
        operazione.lpszProgressTitle = ""
        operazione.fAnyOperationsAborted = 0
        operazione.hNameMappings = IntPtr.Zero
        Dim esito As Integer = Win32.SHFileOperation(operazione)
        Marshal.FreeHGlobal(operazione.pFrom)
        Marshal.FreeHGlobal(operazione.pTo)
        If esito <> 0 Then
            Return False
        Else
            Return True
        End If
    End Function
End Class

''' <summary>
''' P/Invoke declarations for the shell file-operation API, with the operation and flag codes it
''' defines.
''' </summary>
Friend Class Win32
    Public Const FO_COPY As Integer = 2
    Public Const FO_DELETE As Integer = 3
    Public Const FO_MOVE As Integer = 1

    ''' <summary>
    ''' CharSet.Auto binds to the Unicode entry point on NT-based Windows, which matches the UTF-16
    ''' buffers built with StringToHGlobalUni.
    ''' </summary>
    <DllImport("shell32.dll", EntryPoint:="SHFileOperation", CharSet:=CharSet.Auto)>
    Public Shared Function SHFileOperation(ByRef FileOp As SHFILEOPSTRUCT) As Integer
    End Function

    ''' <summary>
    ''' Marshalled sequentially, so field order and types must mirror the native structure exactly.
    ''' wFunc takes the operation code and fFlags the combined flags.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
    Public Structure SHFILEOPSTRUCT
        Public hwnd As IntPtr
        Public wFunc As UInteger
        Public pFrom As IntPtr
        Public pTo As IntPtr
        Public fFlags As UShort
        Public fAnyOperationsAborted As Integer
        Public hNameMappings As IntPtr
        Public lpszProgressTitle As String
    End Structure

    ''' <summary>
    ''' The Flags attribute allows the values to be Or-combined, as Delete does. The combined value
    ''' is cast to UShort to fit fFlags.
    ''' </summary>
    <Flags>
    Public Enum ShellFileOperationFlags As UShort
        FOF_SILENT = 4
        FOF_NOCONFIRMATION = 16
        FOF_NOERRORUI = 1024
        FOF_NOCONFIRMMKDIR = 512
    End Enum
End Class
