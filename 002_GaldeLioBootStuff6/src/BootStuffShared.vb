Imports GaldeLio.Common6
Imports GaldeLio.Smx6

''' <summary>
''' Product-wide constants and helpers shared by the boot tests.
''' </summary>
Public Class BootStuffShared
    ''' <summary>
    ''' Registry key for product-wide settings.
    ''' </summary>
    Public Const APP_REG_BOOTSTUFF_KEY As String = "SOFTWARE\GaldeLio\BootStuff v1"
    Public Const APP_TRANSPARENT_LOGO As Boolean = True

    Public Shared ReadOnly SharedHkcuRegistryKey As String = "SOFTWARE\GaldeLio\Profiles\(Shared)\Myriad v6\BootStuff"

    Public Const BS_RAYGUN_ID As String = "YOUR_RAYGUN_API_KEY"
    Public Const BS_APPINSIGHTS_CONNSTRING As String = "InstrumentationKey=YOUR_INSTRUMENTATION_KEY;IngestionEndpoint=https://uksouth-1.in.applicationinsights.azure.com/;LiveEndpoint=https://uksouth.livediagnostics.monitor.azure.com/"


    Public Const BOOTSTUFF_APPUPDATE_ID As String = "YOUR_APP_UPDATE_ID"

    Public Const BS_MAX_ACTIONS As Integer = 99

    Public Const BS_CONFIG_URI As String = "https://updates.example/BootStuff6Cfg"

    Public Const BS_PRODUCTS_JSON_FILENAME As String = "BootStuffProducts.json"
    Public Const BS_PREVIEW_PRODUCTS_JSON_FILENAME As String = "BootStuffPreviewProducts.json"

    Public Const BS_XML_FILENAME As String = "BootStuffv6.xml"
    Public Const BS_LEGACY_INI_FILENAME As String = "Settings.ini"

    ''' <summary>
    ''' Timeout in milliseconds for each ping attempt made by a Ping test.
    ''' </summary>
    Public Const BS_PING_TIMEOUT As Integer = 500

    Public Const BS_VERSION_HISTORY_FILENAME As String = "BootStuff6VersionHistory.html"

    ''' <summary>
    ''' Returns the first running process with this image name whose command line ends with args,
    ''' ignoring case. An empty args matches any command line, and also a process whose command line
    ''' cannot be read. Returns Nothing when nothing matches or the process cannot be opened.
    ''' </summary>
    Friend Shared Function FindFirstRunningProcessWithArgs(ByVal imageName As String, ByVal args As String) As Process

        If String.IsNullOrWhiteSpace(imageName) Then Throw New ArgumentNullException(NameOf(imageName))
        If IsNothing(args) Then args = ""

        Dim proc As Process = Nothing

        imageName = imageName.ToLower
        ' The WMI Name property includes the extension, so "notepad" is looked up as
        ' "notepad.exe".
        If Not imageName.EndsWith(".exe", StringComparison.InvariantCultureIgnoreCase) Then imageName &= ".exe"

        ' Backslashes and single quotes are escaped so the name can sit inside the quoted WQL
        ' string literal.
        Dim wqlName As String = imageName.Replace("\", "\\").Replace("'", "\'")

        Dim procId As Integer
        Using searcher As Management.ManagementObjectSearcher = New Management.ManagementObjectSearcher(String.Format("SELECT CommandLine,ProcessId FROM Win32_Process WHERE Name = '{0}'", wqlName))
            Using col As Management.ManagementObjectCollection = searcher.Get
                For Each keyValue As Management.ManagementBaseObject In col
                    Dim cli = keyValue("CommandLine")
                    ' CommandLine is null when it cannot be read. Such a process matches only when
                    ' no args were given.
                    If (IsNothing(cli) AndAlso String.IsNullOrWhiteSpace(args)) OrElse
                        (cli IsNot Nothing AndAlso cli.ToString.EndsWith(args, StringComparison.InvariantCultureIgnoreCase)) Then
                        procId = keyValue("ProcessId")
                        Exit For
                    End If
                Next
            End Using
        End Using

        ' procId stays 0 when no process matched.
        If procId > 0 Then
            ' The process can exit between the query and this call. GetProcessById then throws,
            ' and Nothing is returned.
            Try
                proc = Process.GetProcessById(procId)
            Catch ex As Exception

            End Try
        End If

        Return proc

    End Function

    Public Class NativeMethods
        ''' <summary>Extracts large and small icon handles from a binary file.
        ''' </summary>
        ''' <remarks>To determine the number of icons in a binary file, specify -1 as the value of <i>iconIndex</i>.  The return value will contain the total number of icons in the binary file.
        ''' </remarks>
        ''' <param name="lpszFile">Path to the binary file to be queried.  The binary file can contain resources such as icons and bitmaps, and also executable code.</param>
        ''' <param name="nIconIndex">Number of the requested icon.  This indexing starts at zero.  To determine the number of icons present in a binary file, specify -1.</param>
        ''' <param name="phiconLarge">Pointer to a variable that consists of, or points to, a 32x32 icon handle.  These icons are best used on 32-bit graphic subsystems; though 16-bit graphic subsystems can revert to 16x16 icons.</param>
        ''' <param name="phiconSmall">Pointer to a variable that consists of, or points to, a 16x16 icon handle.  These icons are best used on 16-bit graphic subsystems; though 32-bit graphic subsystems can scale up 16x16 icons.</param>
        ''' <param name="nIcons">Number of icons to be extracted, at maximum.</param>
        ''' <returns>If nIconIndex = -1 then the return value is the count of icons in the specified binary file.  If the <c>nIconIndex</c> value >= 0, and this function is successful, the return value is the icon handle that was extracted. If the function fails, the return value is zero and won't provide any useful handles for icons.</returns>
        Public Declare Ansi Function ExtractIcon Lib "shell32.dll" Alias "ExtractIconExA" (ByVal lpszFile As String, ByVal nIconIndex As Integer, ByRef phiconLarge As IntPtr, ByRef phiconSmall As IntPtr, ByVal nIcons As Integer) As Integer
        ''' <summary>Frees an icon handle that ExtractIcon gave.</summary>
        Public Declare Function DestroyIcon Lib "user32.dll" (ByVal hIcon As IntPtr) As Boolean
    End Class

End Class
