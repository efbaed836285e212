''' <summary>
''' Reads, writes, tests and deletes registry values under a hive chosen by a numeric root code, and
''' also offers a helper that raises a form. Each registry function follows the same path: it picks
''' the hive from KeyRoot, sends local-machine paths to the 32-bit view in a 64-bit process, opens
''' the subkey, acts on it and closes it. The two module fields hold the hive and subkey being used
''' and are reassigned on every call. Errors are caught and logged only when gDevelopper is set, so
''' callers just see an empty string or False.
''' </summary>
Module APIWin32
    Private rkKeyRoot As Microsoft.Win32.RegistryKey
    Private rkKeyName As Microsoft.Win32.RegistryKey

    ''' <summary>
    ''' Returns an empty string when the subkey is missing, when an exception occurs, or when the
    ''' value is absent, because Convert.ToString of Nothing gives String.Empty.
    ''' </summary>
    Public Function GetKeyValue(ByVal KeyRoot As Long, ByVal KeyName As String, ByVal SubKeyRef As String) As String
        Dim KeyVal As String
        KeyVal = String.Empty
        Try
            Select Case KeyRoot
                Case -2147483648L : rkKeyRoot = Microsoft.Win32.Registry.ClassesRoot
                Case HKEY_CURRENT_USER : rkKeyRoot = Microsoft.Win32.Registry.CurrentUser
                Case HKEY_LOCAL_MACHINE : rkKeyRoot = Microsoft.Win32.Registry.LocalMachine
                    ' A 64-bit process sees the native view, so the path is moved under
                    ' Wow6432Node to reach the 32-bit view: only its first "software" is replaced.
                    ' The whole path is lowercased, which lookup tolerates because registry key
                    ' names are case-insensitive.
                    If IntPtr.Size = 8 Then KeyName = Replace(KeyName.ToLower, "software", "SOFTWARE\Wow6432Node", 1, 1)
                Case -2147483645L : rkKeyRoot = Microsoft.Win32.Registry.Users
            End Select
            ' The key is opened read-only, so a read needs no write access to the key.
            rkKeyName = rkKeyRoot.OpenSubKey(KeyName, False)
            ' Returning from inside Try still runs Finally, so the hive is closed on this path as
            ' well.
            If rkKeyName Is Nothing Then Return KeyVal

            ' Non-string data comes back in its string form; for example, a DWORD holding 5
            ' returns "5".
            KeyVal = Convert.ToString(rkKeyName.GetValue(SubKeyRef))
            rkKeyName.Close()

        Catch ex As Exception
            If gDevelopper Then objFLog.Addlog(" =====> Error(GetKeyValue). Error: " & ex.Message)
        Finally
            rkKeyRoot.Close()
        End Try
        Return KeyVal
    End Function

    ' ------------------------------------------------------'
    '            --- Update Registry Value ---             '
    ' ------------------------------------------------------'
    Public Function UpdateKey(ByVal KeyRoot As Long, ByVal KeyName As String, ByVal SubKeyName As String, ByVal SubKeyValue As String) As Boolean
        UpdateKey = False
        Try
            Select Case KeyRoot
                Case -2147483648L : rkKeyRoot = Microsoft.Win32.Registry.ClassesRoot
                Case HKEY_CURRENT_USER : rkKeyRoot = Microsoft.Win32.Registry.CurrentUser
                Case HKEY_LOCAL_MACHINE : rkKeyRoot = Microsoft.Win32.Registry.LocalMachine
                    If IntPtr.Size = 8 Then KeyName = Replace(KeyName.ToLower, "software", "SOFTWARE\Wow6432Node", 1, 1)
                Case -2147483645L : rkKeyRoot = Microsoft.Win32.Registry.Users
            End Select
            ' Write access (True) is needed here, or SetValue would fail.
            rkKeyName = rkKeyRoot.OpenSubKey(KeyName, True)
            ' A missing key is not created; the call only reports False.
            If rkKeyName Is Nothing Then Return False

            rkKeyName.SetValue(SubKeyName, SubKeyValue)
            UpdateKey = True
            rkKeyName.Close()

        Catch ex As Exception
            If gDevelopper Then objFLog.Addlog(" =====> Error(UpdateKey). Error: " & ex.Message)
        Finally
            rkKeyRoot.Close()
        End Try
    End Function

    ' ------------------------------------------------------'
    '                --- Key Exist ---                     '
    ' ------------------------------------------------------'
    Public Function KeyExist(ByVal KeyRoot As Long, ByVal KeyName As String) As Boolean
        KeyExist = False
        Try
            Select Case KeyRoot
                Case -2147483648L : rkKeyRoot = Microsoft.Win32.Registry.ClassesRoot
                Case HKEY_CURRENT_USER : rkKeyRoot = Microsoft.Win32.Registry.CurrentUser
                Case HKEY_LOCAL_MACHINE : rkKeyRoot = Microsoft.Win32.Registry.LocalMachine
                    If IntPtr.Size = 8 Then KeyName = Replace(KeyName.ToLower, "software", "SOFTWARE\Wow6432Node", 1, 1)
                Case -2147483645L : rkKeyRoot = Microsoft.Win32.Registry.Users
            End Select
            rkKeyName = rkKeyRoot.OpenSubKey(KeyName, False)
            If rkKeyName Is Nothing Then Return False

            KeyExist = True
            rkKeyName.Close()

        Catch ex As Exception
            If gDevelopper Then objFLog.Addlog(" =====> Error(UpdateKey). Error: " & ex.Message)
        Finally
            rkKeyRoot.Close()
        End Try
    End Function

    ' ------------------------------------------------------'
    '                --- Key Value Delete ---              '
    ' ------------------------------------------------------'
    Public Function KeyValueDelete(ByVal KeyRoot As Long, ByVal KeyName As String, ByVal KeyValue As String) As Boolean
        KeyValueDelete = False
        Try
            Select Case KeyRoot
                Case -2147483648L : rkKeyRoot = Microsoft.Win32.Registry.ClassesRoot
                Case HKEY_CURRENT_USER : rkKeyRoot = Microsoft.Win32.Registry.CurrentUser
                Case HKEY_LOCAL_MACHINE : rkKeyRoot = Microsoft.Win32.Registry.LocalMachine
                    If IntPtr.Size = 8 Then KeyName = Replace(KeyName.ToLower, "software", "SOFTWARE\Wow6432Node", 1, 1)
                Case -2147483645L : rkKeyRoot = Microsoft.Win32.Registry.Users
            End Select
            rkKeyName = rkKeyRoot.OpenSubKey(KeyName, True)
            If rkKeyName Is Nothing Then Return False
            ' DeleteValue throws when the named value does not exist, so that case reaches Catch
            ' and the result stays False.
            rkKeyName.DeleteValue(KeyValue)
            KeyValueDelete = True
            rkKeyName.Close()

        Catch ex As Exception
            If gDevelopper Then objFLog.Addlog(" =====> Error(UpdateKey). Error: " & ex.Message)
        Finally
            ' The subkey is closed here as well because an exception from DeleteValue skips the
            ' Close above.
            If rkKeyName IsNot Nothing Then rkKeyName.Close()
            rkKeyRoot.Close()
        End Try
    End Function

    ''' <summary>
    ''' Takes a Form rather than a window handle and works through the form's own methods; Show also
    ''' makes a hidden form visible after it is activated and raised.
    ''' </summary>
    Public Sub SetForegroundWindow(ByVal frm As System.Windows.Forms.Form)
        frm.Activate()
        frm.BringToFront()
        frm.Show()
    End Sub

End Module
