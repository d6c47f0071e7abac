' Part of the stand-in for the maker's shared library GaldeLio.Common6 (not served by any
' registry): debug modes and trace output, written from BootStuff 6's callers.
Imports System.Runtime.CompilerServices
Imports System.Windows

''' <summary>Kinds of debug output; any mix can be switched on from the command line.</summary>
<Flags>
Public Enum DebugMode
    None = 0
    Trace = 1
    Log = 2
    Verbose = 4
    AutoRestart = 8
End Enum

''' <summary>
''' The program's debug output. InitDebug reads the modes from the command line, as
''' "/debug:trace,log" (or "-debug=verbose"); a bare "/debug" switches every mode on. Output goes to
''' System.Diagnostics.Trace, only for the modes that are on.
''' </summary>
Public Module ___BRDebug

    Public Property DebugMode As DebugMode

    ''' <summary>The settings that the shared code (CommonShared) takes over.</summary>
    Public ReadOnly Property SharedConfig As DebugMode
        Get
            Return DebugMode
        End Get
    End Property

    Public Sub InitDebug(args As IEnumerable(Of String))
        DebugMode = DebugMode.None
        For Each arg In If(args, Enumerable.Empty(Of String)())
            Dim word = arg.TrimStart("/"c, "-"c)
            If Not word.StartsWith("debug", StringComparison.OrdinalIgnoreCase) Then Continue For
            Dim rest = word.Substring(5).TrimStart(":"c, "="c)
            If rest = "" Then
                DebugMode = DebugMode.Trace Or DebugMode.Log Or DebugMode.Verbose Or DebugMode.AutoRestart
            Else
                For Each name In rest.Split(","c)
                    Dim mode As DebugMode
                    If [Enum].TryParse(name.Trim(), True, mode) Then DebugMode = DebugMode Or mode
                Next
            End If
        Next
    End Sub

    Friend Sub Write(mode As DebugMode, text As String)
        If (DebugMode And mode) <> 0 Then System.Diagnostics.Trace.WriteLine($"{Date.Now:HH:mm:ss.fff} [{mode}] {text}")
    End Sub

    Public Sub EnterMethod(Optional text As String = "", <CallerMemberName> Optional caller As String = "")
        Write(DebugMode.Trace, $"> {caller} {text}")
    End Sub

    Public Sub EnterMethod2(mode As DebugMode, text As String, <CallerMemberName> Optional caller As String = "")
        Write(mode, $"> {caller} {text}")
    End Sub

    Public Sub ExitMethod(Optional text As String = "", <CallerMemberName> Optional caller As String = "")
        Write(DebugMode.Trace, $"< {caller} {text}")
    End Sub

    Public Sub ExitMethod2(mode As DebugMode, text As String, <CallerMemberName> Optional caller As String = "")
        Write(mode, $"< {caller} {text}")
    End Sub

    Public Sub Append(text As String)
        Write(DebugMode.Trace, text)
    End Sub

    Public Sub Append2(mode As DebugMode, text As String)
        Write(mode, text)
    End Sub

    ''' <summary>Traces an exception in every mode that is on.</summary>
    Public Sub AppendException2(ex As Exception)
        Write(DebugMode.Trace Or DebugMode.Log Or DebugMode.Verbose Or DebugMode.AutoRestart, ex.ToString())
    End Sub

    <Extension>
    Public Sub AppendException(ex As Exception)
        AppendException2(ex)
    End Sub

    ''' <summary>Reports an error on the UI thread (see ReportError) without waiting for it.</summary>
    Public Function ReportErrorAsync(what As String, ex As Exception, silent As Boolean) As Task
        Return DispatchService.InvokeAsync(Sub() ReportError(what, ex, silent))
    End Function
End Module

''' <summary>Debug output for the shared code, in the modes that CommonShared was given.</summary>
Public Class Dbg
    Public Shared Sub Append(mode As DebugMode, text As String)
        If (CommonShared.DebugMode And mode) <> 0 Then System.Diagnostics.Trace.WriteLine($"{Date.Now:HH:mm:ss.fff} [{mode}] {text}")
    End Sub
End Class

Public Class CommonShared
    Public Shared ReadOnly Property DebugMode As DebugMode

    Public Shared Sub SetDebugMode(config As DebugMode)
        _DebugMode = config
    End Sub
End Class
