Imports System.Runtime.InteropServices

''' <summary>
''' Reads and writes one INI file through the Windows private-profile API, converting strings,
''' integers and booleans to and from the text stored under a section and key. Each write calls the
''' API, passes its return value and last error to ___BRDebug, then flushes the Windows cache so the
''' file on disk is current. Whole sections can be written raw, or read back as one string or as an
''' array of entries.
''' </summary>
Public Class cINIFile
    ''' <summary>
    ''' Path handed to every profile API call; set once in the constructor.
    ''' </summary>
    Dim _Filename As String

    ''' <summary>
    ''' Replaces the whole section with Data, a run of key=value strings each ended by a null
    ''' character; a nonzero API result becomes True.
    ''' </summary>
    Public Function WriteSection(ByRef SectionName As String, ByRef Data As String) As Boolean
        Dim nl As Integer = 0
        ' Null characters in the name are passed on as ".....".
        ___BRDebug.EnterMethod(SectionName.Replace("" & vbNullChar, "....."))
        nl = NativeMethods.WritePrivateProfileSection(SectionName, Data, _Filename)
        ___BRDebug.Append("Return value : " & nl.ToString & ",error code : " & NativeMethods.GetLastError.ToString)
        Flush()
        ___BRDebug.ExitMethod()
        Return CBool(nl)
    End Function

    Public Function WriteString(ByRef Section As String, ByRef Key As String, ByRef Value As String) As Boolean
        Dim nl As Integer = 0
        ___BRDebug.EnterMethod(Section & "," & Key & "," & Value)
        nl = NativeMethods.WritePrivateProfileString(Section, Key, Value, _Filename)
        ___BRDebug.Append("Return value : " & nl.ToString & ",error code : " & NativeMethods.GetLastError.ToString)
        Flush()
        ___BRDebug.ExitMethod()
        Return CBool(nl)
    End Function

    ''' <summary>
    ''' Returns the key's text, or Default when the key is missing; the API's character count trims
    ''' the buffer, so a count of 0 gives an empty string.
    ''' </summary>
    Public Function ReadString(ByRef Section As String, ByRef Key As String, ByRef [Default] As String) As String
        Dim value As String = ""
        ___BRDebug.EnterMethod(Section & "," & Key & "," & [Default])
        Dim nl As Integer = 0
        ' Room for a value as long as a command line can be (32767 characters).
        Dim sb As New System.Text.StringBuilder(32767)
        nl = NativeMethods.GetPrivateProfileString(Section, Key, [Default], sb, sb.Capacity, _Filename)
        ___BRDebug.Append("Read " & nl.ToString & " chars, error code : " & NativeMethods.GetLastError.ToString)
        If nl > 0 Then
            value = Left(sb.ToString, nl)
        End If
        ___BRDebug.ExitMethod(value)
        Return value
    End Function

    Public Function WriteInteger(ByRef Section As String, ByRef Key As String, ByRef Value As Integer) As Boolean
        Dim nl As Integer = 0
        ___BRDebug.EnterMethod(Section & "," & Key & "," & CStr(Value))
        nl = NativeMethods.WritePrivateProfileString(Section, Key, Value.ToString, _Filename)
        ___BRDebug.Append("Return value : " & nl.ToString & ",error code : " & NativeMethods.GetLastError.ToString)
        Flush()
        ___BRDebug.ExitMethod()
        Return CBool(nl)
    End Function

    Public Function ReadInteger(ByRef Section As String, ByRef Key As String, ByRef [Default] As Integer) As Integer
        ' Unlike the other members, this one passes nothing to ___BRDebug.
        Return NativeMethods.GetPrivateProfileInt(Section, Key, [Default], _Filename)
    End Function

    Public Function WriteBoolean(ByRef Section As String, ByRef Key As String, ByRef Value As Boolean) As Boolean
        Dim nl As Integer = 0
        ___BRDebug.EnterMethod(Section & "," & Key & "," & CStr(Value))
        ' Stored as 1 or 0, so ReadBoolean's test for exactly 1 reads it back.
        nl = NativeMethods.WritePrivateProfileString(Section, Key, CStr(If(Value, 1, 0)), _Filename)
        ___BRDebug.Append("Return value : " & nl.ToString & ",error code : " & NativeMethods.GetLastError.ToString)
        Flush()
        ___BRDebug.ExitMethod()
        Return CBool(nl)
    End Function
    Public Function ReadBoolean(ByRef Section As String, ByRef Key As String, ByRef [Default] As Boolean) As Boolean
        ___BRDebug.EnterMethod(Section & "," & Key & "," & CStr([Default]))
        Dim def As Integer = If([Default], 1, 0)
        Dim value As Integer
        value = NativeMethods.GetPrivateProfileInt(Section, Key, def, _Filename)
        ___BRDebug.ExitMethod()
        ' Only a stored 1 is True; a stored 2 reads as False.
        Return value = 1
    End Function
    Public Function ReadSectionAsStringArray(ByRef Section As String) As String()
        Dim s As String
        ' The section comes back as key=value entries separated by null characters; double nulls
        ' are removed before splitting on single nulls, so each element is one entry, such as a=1
        ' or b=2.
        s = ReadSectionAsString(Section).Replace("" & vbNullChar & vbNullChar, "")
        Return Split(s, "" & vbNullChar)
    End Function
    Public Function ReadSectionAsString(ByRef Section As String) As String
        Dim value As String = ""
        Dim lpReturnedString As IntPtr
        Const asize As Integer = 10000
        ' The wide API writes two bytes a character (Marshal.SizeOf of a Char gives 1).
        lpReturnedString = Marshal.AllocHGlobal(asize * 2)
        Dim i As Integer
        ' The API returns the number of characters copied; doubling it gives the byte count, and
        ' each byte is appended as one character.
        For i = 0 To NativeMethods.GetPrivateProfileSection(Section, lpReturnedString, asize, _Filename) * 2 - 1
            value &= Convert.ToChar(Marshal.ReadByte(lpReturnedString, i))
        Next
        ' The byte-per-character string is read back as UTF-16 and converted to ASCII, turning
        ' each two-byte pair into one character.
        Dim ba As Byte() = System.Text.Encoding.Convert(System.Text.Encoding.Unicode, System.Text.Encoding.ASCII, System.Text.Encoding.Default.GetBytes(value))
        value = System.Text.Encoding.Default.GetString(ba)
        ' Freed once the conversion no longer needs the buffer.
        Marshal.FreeHGlobal(lpReturnedString)
        Return value
    End Function
    ''' <summary>
    ''' Calling WritePrivateProfileString with section, key and value all null flushes Windows'
    ''' cached copy of the file to disk; each write method calls it.
    ''' </summary>
    Private Sub Flush()
        NativeMethods.WritePrivateProfileString(Nothing, Nothing, Nothing, _Filename)
    End Sub
    Sub New(ByVal Filename As String)
        _Filename = Filename
    End Sub
    Public ReadOnly Property FileName() As String
        Get
            Return _Filename
        End Get
    End Property
    ''' <summary>
    ''' Declare Auto picks the wide or ANSI export by platform; GetPrivateProfileString's buffer is
    ''' marshalled as a wide string.
    ''' </summary>
    Private Class NativeMethods
        Public Declare Auto Function GetPrivateProfileString Lib "kernel32.dll" _
           (ByVal lpApplicationName As String, _
           ByVal lpKeyName As String, _
           ByVal lpDefault As String, _
           <MarshalAs(UnmanagedType.LPWStr)> ByVal lpReturnedString As System.Text.StringBuilder, _
           ByVal nSize As Integer, _
           ByVal lpFileName As String) _
           As Integer
        Public Declare Auto Function WritePrivateProfileString Lib "kernel32.dll" _
           (ByVal lpApplicationName As String, _
           ByVal lpKeyName As String, _
           ByVal lpString As String, _
           ByVal lpFileName As String) _
           As Integer
        Public Declare Auto Function GetPrivateProfileInt Lib "kernel32.dll" _
           (ByVal lpApplicationName As String, _
           ByVal lpKeyName As String, _
           ByVal nDefault As Integer, _
           ByVal lpFileName As String) _
           As Integer
        Public Declare Auto Function GetPrivateProfileSection Lib "kernel32.dll" _
           (ByVal lpAppName As String, _
           ByVal lpReturnedString As IntPtr, _
           ByVal nSize As Integer, _
           ByVal lpFilename As String) _
           As Integer
        Public Declare Auto Function WritePrivateProfileSection Lib "kernel32.dll" _
           (ByVal lpAppName As String, _
           ByVal lpString As String, _
           ByVal lpFileName As String) _
           As Integer
        Public Declare Function GetLastError Lib "kernel32" () As Integer
    End Class
End Class
