''' <summary>
''' Wraps the Microsoft.Win32 registry API in shared functions that read, write, test and delete
''' keys and values under a hive chosen by HiveConstants. Two families sit side by side. One
''' resolves the hive through the static Registry root keys, via GetRegistryHive or an inline
''' Select. The other opens the base key through RegistryKey.OpenBaseKey with an explicit
''' RegistryView. Readers swallow every exception and return the caller's default, writers report
''' success as a Boolean, and the key and delete helpers map exception types onto ReturnCode or
''' KeyExistsReturnCode. Writing a value equal to its default deletes it, so a later read with the
''' same default sees that default.
''' </summary>
Friend NotInheritable Class BRRegistry

    ''' <summary>
    ''' Outcome of DeleteKey and DeleteValue; OK is 0 and each error member counts up from 1 in
    ''' declaration order.
    ''' </summary>
    Enum ReturnCode
        OK
        InvalidRootHive
        ArgumentNull
        ArgumentInvalid
        IOError
        SecurityError
        Unauthorised
        OtherError
    End Enum

    ''' <summary>
    ''' Result of KeyExists; Exists is -1 and DoesNotExist is 0, so the error members after them
    ''' take 1 through 7 and never collide with either.
    ''' </summary>
    Enum KeyExistsReturnCode
        Exists = -1
        DoesNotExist = 0
        InvalidRootHive
        ArgumentNull
        ArgumentInvalid
        IOError
        SecurityError
        Unauthorised
        OtherError
    End Enum

    ''' <summary>
    ''' The values match the Win32 predefined HKEY handles, which are also the numeric values of
    ''' Microsoft.Win32.RegistryHive, so the view-based methods can CType a member straight to
    ''' RegistryHive. Being an Integer enum, any number can still be passed, and each method handles
    ''' an unlisted one in its own way.
    ''' </summary>
    Enum HiveConstants As Integer
        HKEY_CLASSES_ROOT = &H80000000
        HKEY_CURRENT_USER = &H80000001
        HKEY_LOCAL_MACHINE = &H80000002
        HKEY_USERS = &H80000003
        HKEY_PERFORMANCE_DATA = &H80000004
    End Enum

    ''' <summary>
    ''' Subkey paths under SOFTWARE for the application's settings; this class does not use them
    ''' itself.
    ''' </summary>
    Public Const APP_REG_LEGACY_PS_KEY As String = "SOFTWARE\PrinoVik"
    Public Const APP_REG_BR_KEY As String = "SOFTWARE\GaldeLio"


    ''' <summary>
    ''' Maps a hive constant to the matching static Registry root key, or Nothing for any number
    ''' outside the five members; callers test for Nothing and give up. The returned root keys are
    ''' shared and are not disposed here.
    ''' </summary>
    Private Shared Function GetRegistryHive(root As HiveConstants) As Microsoft.Win32.RegistryKey
        Dim hive As Microsoft.Win32.RegistryKey = Nothing
        Select Case root
            Case HiveConstants.HKEY_CLASSES_ROOT : hive = Microsoft.Win32.Registry.ClassesRoot
            Case HiveConstants.HKEY_CURRENT_USER : hive = Microsoft.Win32.Registry.CurrentUser
            Case HiveConstants.HKEY_LOCAL_MACHINE : hive = Microsoft.Win32.Registry.LocalMachine
            Case HiveConstants.HKEY_PERFORMANCE_DATA : hive = Microsoft.Win32.Registry.PerformanceData
            Case HiveConstants.HKEY_USERS : hive = Microsoft.Win32.Registry.Users
        End Select
        Return hive
    End Function


    ''' <summary>
    ''' Reads a value without choosing a registry view, so the process's own view applies. A missing
    ''' key, a missing value or any exception yields [default]. CStr converts non-string data, so a
    ''' DWORD 5 comes back as "5", while data CStr cannot convert throws and also yields [default].
    ''' </summary>
    Public Shared Function ReadString(root As HiveConstants, subKey As String, valueName As String, Optional [default] As String = "") As String
        Try
            Dim hive As Microsoft.Win32.RegistryKey = GetRegistryHive(root)
            If hive Is Nothing Then Return [default]
            Using key As Microsoft.Win32.RegistryKey = hive.OpenSubKey(subKey)
                If key Is Nothing Then Return [default]
                Return CStr(key.GetValue(valueName, [default]))
            End Using
        Catch ex As Exception
            Return [default]
        End Try
    End Function


    ''' <summary>
    ''' Same as the overload above, but opens the base key in the given RegistryView, e.g.
    ''' Registry64 to reach the 64-bit view from a 32-bit process. The hive is mapped explicitly,
    ''' and an unlisted HiveConstants value returns [default] before any key is opened.
    ''' </summary>
    Public Shared Function ReadString(root As HiveConstants, subKey As String, valueName As String, [default] As String, view As Microsoft.Win32.RegistryView) As String
        Try
            Dim baseHive As Microsoft.Win32.RegistryHive
            Select Case root
                Case HiveConstants.HKEY_CLASSES_ROOT : baseHive = Microsoft.Win32.RegistryHive.ClassesRoot
                Case HiveConstants.HKEY_CURRENT_USER : baseHive = Microsoft.Win32.RegistryHive.CurrentUser
                Case HiveConstants.HKEY_LOCAL_MACHINE : baseHive = Microsoft.Win32.RegistryHive.LocalMachine
                Case HiveConstants.HKEY_USERS : baseHive = Microsoft.Win32.RegistryHive.Users
                Case HiveConstants.HKEY_PERFORMANCE_DATA : baseHive = Microsoft.Win32.RegistryHive.PerformanceData
                Case Else : Return [default]
            End Select

            ' Both the base key and the subkey are disposed on every return path, including the
            ' early return of [default].
            Using regKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.RegistryKey.OpenBaseKey(baseHive, view)
                Using rks As Microsoft.Win32.RegistryKey = regKey.OpenSubKey(subKey)
                    If rks Is Nothing Then Return [default]
                    Return CStr(rks.GetValue(valueName, [default]))
                End Using
            End Using
        Catch ex As Exception
            Return [default]
        End Try
    End Function

    ''' <summary>
    ''' Reads a value as Integer from the given view. CType relies on HiveConstants and RegistryHive
    ''' sharing numbers; an unlisted number makes OpenBaseKey throw, which lands in the Catch and
    ''' returns [default]. CInt converts the stored data, so a string "12" reads as 12 and a
    ''' non-numeric string falls back to [default].
    ''' </summary>
    Public Shared Function ReadDWord(root As HiveConstants, subkey As String, valueName As String, [default] As Long, view As Microsoft.Win32.RegistryView) As Integer
        Try
            Using regKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.RegistryKey.OpenBaseKey(CType(root, Microsoft.Win32.RegistryHive), view)
                Using rks As Microsoft.Win32.RegistryKey = regKey.OpenSubKey(subkey)
                    If rks Is Nothing Then Return CInt([default])
                    Return CInt(rks.GetValue(valueName, [default]))
                End Using
            End Using
        Catch ex As Exception
            Return CInt([default])
        End Try
    End Function

    ''' <summary>
    ''' Writes value as REG_SZ in the given view and returns False on any exception. When value
    ''' equals [default], the value is deleted instead; for example, writing "" with default ""
    ''' removes it. DeleteValue's False argument means an already missing value is not an error. A
    ''' Nothing value throws inside the Try and returns False.
    ''' </summary>
    Public Shared Function WriteString(root As HiveConstants, subkey As String, valueName As String, value As String, [default] As String, view As Microsoft.Win32.RegistryView) As Boolean
        Try
            Using regKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.RegistryKey.OpenBaseKey(CType(root, Microsoft.Win32.RegistryHive), view)
                ' CreateSubKey opens an existing key for writing or creates the whole path, so
                ' this overload needs no separate existence check.
                Using rks As Microsoft.Win32.RegistryKey = regKey.CreateSubKey(subkey)
                    If rks Is Nothing Then Return False
                    If value.Equals([default]) Then
                        rks.DeleteValue(valueName, False)
                    Else
                        rks.SetValue(valueName, value, Microsoft.Win32.RegistryValueKind.String)
                    End If
                End Using
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' DWORD counterpart of the view-based WriteString: a value equal to [default] is deleted,
    ''' otherwise it is stored with RegistryValueKind.DWord; any exception gives False.
    ''' </summary>
    Public Shared Function WriteDWord(root As HiveConstants, subkey As String, valueName As String, value As Long, [default] As Long, view As Microsoft.Win32.RegistryView) As Boolean
        Try
            Using regKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.RegistryKey.OpenBaseKey(CType(root, Microsoft.Win32.RegistryHive), view)
                Using rks As Microsoft.Win32.RegistryKey = regKey.CreateSubKey(subkey)
                    If rks Is Nothing Then Return False
                    If value = [default] Then
                        rks.DeleteValue(valueName, False)
                    Else
                        rks.SetValue(valueName, value, Microsoft.Win32.RegistryValueKind.DWord)
                    End If
                End Using
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks for a key in the given view. An exception not caught by the two specific clauses
    ''' falls through to OtherError after the Try.
    ''' </summary>
    Public Shared Function KeyExists(root As HiveConstants, subkey As String, view As Microsoft.Win32.RegistryView) As KeyExistsReturnCode
        Try
            Using regKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.RegistryKey.OpenBaseKey(CType(root, Microsoft.Win32.RegistryHive), view)
                Using rks As Microsoft.Win32.RegistryKey = regKey.OpenSubKey(subkey)
                    Return If(rks Is Nothing, KeyExistsReturnCode.DoesNotExist, KeyExistsReturnCode.Exists)
                End Using
            End Using
        Catch ex As ArgumentNullException : Return KeyExistsReturnCode.ArgumentNull
        Catch ex As Security.SecurityException : Return KeyExistsReturnCode.SecurityError
        Catch ex As Exception
        End Try
        Return KeyExistsReturnCode.OtherError
    End Function


    ''' <summary>
    ''' Reads an Integer through the static hive roots, returning [Default] for an unknown hive, a
    ''' missing key or value, or any exception; for example, a missing value with the default 0
    ''' returns 0.
    ''' </summary>
    Public Shared Function ReadDWord(root As HiveConstants, ByRef subkey As String, ByRef valueName As String, Optional ByVal [Default] As Long = 0) As Integer
        Try
            Dim hive As Microsoft.Win32.RegistryKey = GetRegistryHive(root)
            If hive Is Nothing Then Return CInt([Default])
            Using key As Microsoft.Win32.RegistryKey = hive.OpenSubKey(subkey)
                If key Is Nothing Then Return CInt([Default])
                Return CInt(key.GetValue(valueName, [Default]))
            End Using
        Catch ex As Exception
            Return CInt([Default])
        End Try
    End Function

    ''' <summary>
    ''' Writes a DWORD through the static hive roots. The key is created first only when KeyExists
    ''' reports DoesNotExist, then reopened writable, since SetValue and DeleteValue need a key
    ''' opened with write access.
    ''' </summary>
    Public Shared Function WriteDWord(root As HiveConstants, subkey As String, valueName As String, value As Long, Optional ByVal [default] As Long = 0) As Boolean
        Try
            Dim hive As Microsoft.Win32.RegistryKey = GetRegistryHive(root)
            If hive Is Nothing Then Return False
            ' Any other KeyExists result, such as SecurityError, skips creation and leaves
            ' OpenSubKey below to succeed or fail on its own.
            If KeyExists(root, subkey) = KeyExistsReturnCode.DoesNotExist Then
                ' The created key is closed at once; only its existence matters here, and the
                ' writable handle comes from the OpenSubKey below.
                Using key As Microsoft.Win32.RegistryKey = hive.CreateSubKey(subkey)
                    If key Is Nothing Then Return False
                End Using
            End If
            Using key As Microsoft.Win32.RegistryKey = hive.OpenSubKey(subkey, True)
                If key Is Nothing Then Return False
                ' Equals compares the two numbers, so only an equal number matches [default] and
                ' triggers deletion.
                If value.Equals([default]) Then
                    key.DeleteValue(valueName, False)
                Else
                    key.SetValue(valueName, value, Microsoft.Win32.RegistryValueKind.DWord)
                End If
                Return True
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' String counterpart of the WriteDWord above, with the same create, reopen-writable and
    ''' delete-on-default steps; a Nothing value throws at Equals and returns False.
    ''' </summary>
    Public Shared Function WriteString(root As HiveConstants, subkey As String, valueName As String, value As String, Optional [default] As String = "") As Boolean
        Try
            Dim hive As Microsoft.Win32.RegistryKey = GetRegistryHive(root)
            If hive Is Nothing Then Return False
            If KeyExists(root, subkey) = KeyExistsReturnCode.DoesNotExist Then
                Using key As Microsoft.Win32.RegistryKey = hive.CreateSubKey(subkey)
                    If key Is Nothing Then Return False
                End Using
            End If
            Using key As Microsoft.Win32.RegistryKey = hive.OpenSubKey(subkey, True)
                If key Is Nothing Then Return False
                If value.Equals([default]) Then
                    key.DeleteValue(valueName, False)
                Else
                    key.SetValue(valueName, value, Microsoft.Win32.RegistryValueKind.String)
                End If
                Return True
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unlike the view-based overload, an unlisted hive returns DoesNotExist rather than an error
    ''' code. Exists is reached only after the opened key has been disposed at the end of the Try.
    ''' </summary>
    Public Shared Function KeyExists(root As HiveConstants, ByRef subkey As String) As KeyExistsReturnCode
        Try
            Dim hive As Microsoft.Win32.RegistryKey
            Select Case root
                Case HiveConstants.HKEY_CLASSES_ROOT : hive = Microsoft.Win32.Registry.ClassesRoot
                Case HiveConstants.HKEY_CURRENT_USER : hive = Microsoft.Win32.Registry.CurrentUser
                Case HiveConstants.HKEY_LOCAL_MACHINE : hive = Microsoft.Win32.Registry.LocalMachine
                Case HiveConstants.HKEY_PERFORMANCE_DATA : hive = Microsoft.Win32.Registry.PerformanceData
                Case HiveConstants.HKEY_USERS : hive = Microsoft.Win32.Registry.Users
                Case Else : Return KeyExistsReturnCode.DoesNotExist
            End Select
            If hive Is Nothing Then Return KeyExistsReturnCode.IOError
            Using key As Microsoft.Win32.RegistryKey = hive.OpenSubKey(subkey)
                If key Is Nothing Then Return KeyExistsReturnCode.DoesNotExist
            End Using
        Catch ex As ArgumentNullException : Return KeyExistsReturnCode.ArgumentNull
        Catch ex As Security.SecurityException : Return KeyExistsReturnCode.SecurityError
        Catch ex As Exception
            Return KeyExistsReturnCode.OtherError
        End Try
        Return KeyExistsReturnCode.Exists
    End Function

    ''' <summary>
    ''' Deletes a key and all its subkeys with DeleteSubKeyTree. A missing key raises
    ''' ArgumentException in that call, so it reports ArgumentInvalid rather than OK.
    ''' </summary>
    Public Shared Function DeleteKey(ByRef root As HiveConstants, ByRef subkey As String) As ReturnCode
        ' ArgumentNullException is caught before ArgumentException because it derives from it;
        ' swapping the clauses would report a Nothing subkey as ArgumentInvalid.
        Try
            Select Case root
                Case HiveConstants.HKEY_CLASSES_ROOT : Microsoft.Win32.Registry.ClassesRoot.DeleteSubKeyTree(subkey)
                Case HiveConstants.HKEY_CURRENT_USER : Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree(subkey)
                Case HiveConstants.HKEY_LOCAL_MACHINE : Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree(subkey)
                Case HiveConstants.HKEY_PERFORMANCE_DATA : Microsoft.Win32.Registry.PerformanceData.DeleteSubKeyTree(subkey)
                Case HiveConstants.HKEY_USERS : Microsoft.Win32.Registry.Users.DeleteSubKeyTree(subkey)
                Case Else : Return ReturnCode.InvalidRootHive
            End Select
        Catch ex As ArgumentNullException : Return ReturnCode.ArgumentNull
        Catch ex As ArgumentException : Return ReturnCode.ArgumentInvalid
        Catch ex As System.IO.IOException : Return ReturnCode.IOError
        Catch ex As Security.SecurityException : Return ReturnCode.SecurityError
        Catch ex As UnauthorizedAccessException : Return ReturnCode.Unauthorised
        Catch ex As Exception : Return ReturnCode.OtherError
        End Try
        Return ReturnCode.OK
    End Function

    ''' <summary>
    ''' Removes one named value, returning OK both when the key itself is missing and when the value
    ''' was already absent. There is no ArgumentNullException clause, so a Nothing subkey or name is
    ''' reported as ArgumentInvalid through its base type.
    ''' </summary>
    Public Shared Function DeleteValue(ByRef root As HiveConstants, ByRef subkey As String, ByRef Value As String) As ReturnCode
        Dim hive As Microsoft.Win32.RegistryKey = Nothing
        Dim key As Microsoft.Win32.RegistryKey = Nothing

        Using key
            Try
                Select Case root
                    Case HiveConstants.HKEY_CLASSES_ROOT : hive = Microsoft.Win32.Registry.ClassesRoot
                    Case HiveConstants.HKEY_CURRENT_USER : hive = Microsoft.Win32.Registry.CurrentUser
                    Case HiveConstants.HKEY_LOCAL_MACHINE : hive = Microsoft.Win32.Registry.LocalMachine
                    Case HiveConstants.HKEY_PERFORMANCE_DATA : hive = Microsoft.Win32.Registry.PerformanceData
                    Case HiveConstants.HKEY_USERS : hive = Microsoft.Win32.Registry.Users
                    Case Else : Return ReturnCode.InvalidRootHive
                End Select
                If hive Is Nothing Then Return ReturnCode.IOError
                ' Opened writable because DeleteValue fails on a read-only handle.
                key = hive.OpenSubKey(subkey, True)
                If key Is Nothing Then Return ReturnCode.OK
                key.DeleteValue(Value, False)
            Catch ex As ArgumentException : Return ReturnCode.ArgumentInvalid
            Catch ex As System.IO.IOException : Return ReturnCode.IOError
            Catch ex As Security.SecurityException : Return ReturnCode.SecurityError
            Catch ex As UnauthorizedAccessException : Return ReturnCode.Unauthorised
            Catch ex As Exception : Return ReturnCode.OtherError
            Finally
                ' Using took key while it was still Nothing, so the opened key is closed here.
                key?.Dispose()
            End Try
        End Using
        Return ReturnCode.OK
    End Function

    <System.Obsolete("RenameKey Function not implemented yet", True)>
    Public Shared Function RenameKey(ByRef root As HiveConstants, ByRef subkey As String, ByRef newKeyName As String) As Integer
        Return 0
    End Function

    <System.Obsolete("RenameValue Function not implemented yet", True)>
    Public Shared Function RenameValue(ByRef root As HiveConstants, ByRef subkey As String, ByRef value As String, ByRef newName As String) As Integer
        Return 0
    End Function

    ''' <summary>
    ''' Lists the immediate subkey names of parentKey. Callers must tell three results apart:
    ''' Nothing for an unknown hive or any exception, an empty list when parentKey does not exist,
    ''' and a filled list otherwise.
    ''' </summary>
    Public Shared Function ReadSubKeyNames(root As HiveConstants, parentKey As String) As List(Of String)
        Try
            Dim hive As Microsoft.Win32.RegistryKey = GetRegistryHive(root)
            If hive Is Nothing Then Return Nothing
            Using key As Microsoft.Win32.RegistryKey = hive.OpenSubKey(parentKey)
                If key Is Nothing Then Return New List(Of String)
                Return New List(Of String)(key.GetSubKeyNames())
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Gives the display name of a RegistryHive, including CurrentConfig, which has no
    ''' HiveConstants member; any other value yields UNKNOWN_REGISTRY_HIVE.
    ''' </summary>
    Public Shared Function GetHiveDescription(hive As Microsoft.Win32.RegistryHive) As String
        Select Case hive
            Case Microsoft.Win32.RegistryHive.ClassesRoot : Return "HKEY_CLASSES_ROOT"
            Case Microsoft.Win32.RegistryHive.CurrentConfig : Return "HKEY_CURRENT_CONFIG"
            Case Microsoft.Win32.RegistryHive.CurrentUser : Return "HKEY_CURRENT_USER"
            Case Microsoft.Win32.RegistryHive.LocalMachine : Return "HKEY_LOCAL_MACHINE"
            Case Microsoft.Win32.RegistryHive.PerformanceData : Return "HKEY_PERFORMANCE_DATA"
            Case Microsoft.Win32.RegistryHive.Users : Return "HKEY_USERS"
        End Select
        Return "UNKNOWN_REGISTRY_HIVE"
    End Function

End Class
