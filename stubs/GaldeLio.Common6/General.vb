' Part of the stand-in for the maker's shared library GaldeLio.Common6 (not served by any
' registry): general helpers, written from BootStuff 6's callers.
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Imports System.Windows

Public Module ___BRGeneral

    ''' <summary>True when another process of this program (same executable name) is running.</summary>
    Public Function IsApplicationAlreadyRunning(matchPath As Boolean) As Boolean
        Using current = Process.GetCurrentProcess()
            Dim others = Process.GetProcessesByName(current.ProcessName).Where(Function(p) p.Id <> current.Id).ToList()
            Try
                If Not matchPath Then Return others.Any()
                Dim myPath = current.MainModule.FileName
                Return others.Any(Function(p)
                                      Try
                                          Return String.Equals(p.MainModule.FileName, myPath, StringComparison.OrdinalIgnoreCase)
                                      Catch ex As Exception
                                          Return False
                                      End Try
                                  End Function)
            Finally
                others.ForEach(Sub(p) p.Dispose())
            End Try
        End Using
    End Function

    ''' <summary>The entry assembly's title, else its name.</summary>
    Public Function GetApplicationTitle() As String
        Dim entry = If(Assembly.GetEntryAssembly(), Assembly.GetExecutingAssembly())
        Dim title = entry.GetCustomAttribute(Of AssemblyTitleAttribute)()?.Title
        Return If(String.IsNullOrWhiteSpace(title), entry.GetName().Name, title)
    End Function

    ''' <summary>True when the file exists; False, not a throw, for a blank or bad path.</summary>
    Public Function CheckFileExists(path As String) As Boolean
        Try
            Return Not String.IsNullOrWhiteSpace(path) AndAlso File.Exists(path)
        Catch ex As Exception
            Return False
        End Try
    End Function
End Module

Public Module ModGeneral

    ''' <summary>Tells the user what failed, in a message box (unless silent), and traces it.</summary>
    Public Sub ReportError(what As String, ex As Exception, silent As Boolean)
        AppendException2(ex)
        ReportError(what, ex.Message, silent)
    End Sub

    Public Sub ReportError(what As String, message As String, silent As Boolean)
        Dim text = $"An error occurred while {what}:{vbLf}{vbLf}{message}"
        Append2(DebugMode.Trace Or DebugMode.Log, text)
        If Not silent Then MessageBox.Show(text, GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Error)
    End Sub

    ''' <summary>The data folder of one profile, under the user's local application data.</summary>
    Public Function GetLocalFilesDirectory(profile As String) As String
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "GaldeLio", "Profiles", profile)
    End Function

    ''' <summary>The MD5 hash of the text's UTF-8 bytes, as lower-case hex.</summary>
    Public Function GetMD5CheckSum(text As String) As String
        Using hasher = MD5.Create()
            Return String.Concat(hasher.ComputeHash(Encoding.UTF8.GetBytes(If(text, ""))).Select(Function(b) b.ToString("x2")))
        End Using
    End Function

    Public Function ToInvariantString(value As Integer) As String
        Return value.ToString(CultureInfo.InvariantCulture)
    End Function
End Module

Public Module EnumFunctions

    ''' <summary>The enum member's Description attribute, else its name.</summary>
    Public Function EnumDescription(value As [Enum]) As String
        Dim name = value.ToString()
        Dim field = value.GetType().GetField(name)
        Dim description = field?.GetCustomAttribute(Of DescriptionAttribute)()
        Return If(description Is Nothing, name, description.Description)
    End Function
End Module

Public Class SharedMethods

    ''' <summary>Creates the folder (and its parents); on failure reports it when asked, and returns False.</summary>
    Public Shared Function CreateDirectory(path As String, reportErrors As Boolean) As Boolean
        Try
            Directory.CreateDirectory(path)
            Return True
        Catch ex As Exception
            ReportError($"creating the folder '{path}'", ex, Not reportErrors)
            Return False
        End Try
    End Function
End Class
