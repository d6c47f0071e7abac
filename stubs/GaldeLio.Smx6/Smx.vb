' Stand-in for the maker's audio library GaldeLio.Smx6, a device host that no registry serves. It
' hosts no audio: it only lists the machine's wave-in and wave-out devices through winmm, and lists
' none where winmm is absent (as on Linux).
Imports System.Runtime.InteropServices

''' <summary>Starts and stops the audio library.</summary>
Public Class Smx

    Public Enum DeviceTypeEnum
        Capture
        Render
    End Enum

    Public Shared Sub InitialiseLibrary(mode As DebugMode, sampleRate As UInteger)
        Dbg.Append(mode, $"Smx: library initialised at {sampleRate} Hz")
    End Sub

    Public Shared Sub TerminateLibrary()
        Dbg.Append(DebugMode.Verbose, "Smx: library terminated")
    End Sub
End Class

''' <summary>An audio device: its display name and its id.</summary>
Public Class SmxDeviceInfo
    Public Property Name As String
    Public Property Id As String
End Class

''' <summary>Lists the machine's audio devices of one type.</summary>
Public Class SmxDeviceEnumerator

    ' Only EnumerateDevices sets them, through their backing fields: it puts a new list in place of
    ' the old one, so a list already handed out never changes.
    Public Shared ReadOnly Property CaptureDevices As New List(Of SmxDeviceInfo)
    Public Shared ReadOnly Property RenderDevices As New List(Of SmxDeviceInfo)

    Public Shared Sub EnumerateDevices(type As Smx.DeviceTypeEnum)
        Dim found As New List(Of SmxDeviceInfo)
        Try
            If type = Smx.DeviceTypeEnum.Capture Then
                For i As Integer = 0 To NativeMethods.waveInGetNumDevs() - 1
                    Dim caps As New NativeMethods.WAVEINCAPS
                    If NativeMethods.waveInGetDevCaps(New IntPtr(i), caps, Marshal.SizeOf(caps)) = 0 Then
                        found.Add(New SmxDeviceInfo With {.Name = caps.szPname, .Id = $"wavein:{i}:{caps.wMid}:{caps.wPid}"})
                    End If
                Next
            Else
                For i As Integer = 0 To NativeMethods.waveOutGetNumDevs() - 1
                    Dim caps As New NativeMethods.WAVEOUTCAPS
                    If NativeMethods.waveOutGetDevCaps(New IntPtr(i), caps, Marshal.SizeOf(caps)) = 0 Then
                        found.Add(New SmxDeviceInfo With {.Name = caps.szPname, .Id = $"waveout:{i}:{caps.wMid}:{caps.wPid}"})
                    End If
                Next
            End If
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
            found.Clear()
        End Try
        If type = Smx.DeviceTypeEnum.Capture Then
            _CaptureDevices = found
        Else
            _RenderDevices = found
        End If
    End Sub

    Private Class NativeMethods
        <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
        Public Structure WAVEINCAPS
            Public wMid As UShort
            Public wPid As UShort
            Public vDriverVersion As UInteger
            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> Public szPname As String
            Public dwFormats As UInteger
            Public wChannels As UShort
            Public wReserved1 As UShort
        End Structure

        <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
        Public Structure WAVEOUTCAPS
            Public wMid As UShort
            Public wPid As UShort
            Public vDriverVersion As UInteger
            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> Public szPname As String
            Public dwFormats As UInteger
            Public wChannels As UShort
            Public wReserved1 As UShort
            Public dwSupport As UInteger
        End Structure

        <DllImport("winmm.dll")> Public Shared Function waveInGetNumDevs() As Integer
        End Function
        <DllImport("winmm.dll", EntryPoint:="waveInGetDevCapsW", CharSet:=CharSet.Unicode)>
        Public Shared Function waveInGetDevCaps(deviceId As IntPtr, ByRef caps As WAVEINCAPS, size As Integer) As Integer
        End Function
        <DllImport("winmm.dll")> Public Shared Function waveOutGetNumDevs() As Integer
        End Function
        <DllImport("winmm.dll", EntryPoint:="waveOutGetDevCapsW", CharSet:=CharSet.Unicode)>
        Public Shared Function waveOutGetDevCaps(deviceId As IntPtr, ByRef caps As WAVEOUTCAPS, size As Integer) As Integer
        End Function
    End Class
End Class
