' Declares Ghostscript's exported C functions from gsdll32.dll for calling from .NET, along with a
' callback for its standard input and output. The Ghostscript API expects a fixed order of calls:
' create an instance, optionally register stdio callbacks, initialise it with command-line
' arguments, call exit, then delete the instance. Every declaration here is Private, so only code
' inside this module can reach them.
Option Explicit On
Option Compare Binary
Imports DraviVo
Imports System.Runtime.InteropServices

'https://ghostscript.readthedocs.io/en/gs9_04/API.html

Namespace Global.A
Module LibGhostScript
    ''' <summary>
    ''' Matches the StdioCallback signature, so it can be given to gsapi_set_stdio; it ignores the
    ''' buffer and always returns 0.
    ''' </summary>
    Private Function GhostscriptStdio(ByVal callerHandle As IntPtr, ByVal buffer As IntPtr, ByVal length As Integer) As Integer
        Return 0
    End Function
    ''' <summary>
    ''' pinstance receives the new instance handle, and callerHandle is handed back unchanged to
    ''' each stdio callback.
    ''' </summary>
    <DllImport("gsdll32.dll", EntryPoint:="gsapi_new_instance", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Private Function gsapi_new_instance(ByRef pinstance As IntPtr, ByVal callerHandle As IntPtr) As Integer
    End Function
    ''' <summary>
    ''' A delegate passed to native code must stay referenced for as long as Ghostscript may call
    ''' it, or the garbage collector can reclaim it.
    ''' </summary>
    Private Delegate Function StdioCallback(ByVal p0 As IntPtr, ByVal p1 As IntPtr, ByVal p2 As Integer) As Integer
    <DllImport("gsdll32.dll", EntryPoint:="gsapi_set_stdio", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Private Function gsapi_set_stdio(ByVal instance As IntPtr, ByVal stdin_fn As StdioCallback, ByVal stdout_fn As StdioCallback, ByVal stderr_fn As StdioCallback) As Integer
    End Function
    ''' <summary>
    ''' argv is marshalled as an array of ANSI C strings, and argc must match its length;
    ''' Ghostscript ignores the first element, as a C program would.
    ''' </summary>
    <DllImport("gsdll32.dll", EntryPoint:="gsapi_init_with_args", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Private Function gsapi_init_with_args(
        ByVal instance As IntPtr,
        ByVal argc As Integer,
        <MarshalAs(UnmanagedType.LPArray, ArraySubType:=UnmanagedType.LPStr)> ByVal argv As String()
    ) As Integer
    End Function

    ''' <summary>
    ''' Must be called before gsapi_delete_instance on the same handle.
    ''' </summary>
    <DllImport("gsdll32.dll", EntryPoint:="gsapi_exit", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Private Function gsapi_exit(ByVal p0 As IntPtr) As Integer
    End Function
    <DllImport("gsdll32.dll", EntryPoint:="gsapi_delete_instance", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Private Sub gsapi_delete_instance(ByVal p0 As IntPtr)
    End Sub
End Module
End Namespace
