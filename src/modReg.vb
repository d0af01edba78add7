' Reads and writes ActiveSync settings under the machine-wide Windows CE Services registry key,
' plus one per-user Run entry. Each routine opens its key anew, reads or writes one value, shows
' any exception in a message box and then closes the key, so no handle is kept between calls. When
' a read fails, the getter returns whatever its local variable holds at that point: Nothing for
' strings, otherwise False or 0.
Imports Microsoft.Win32

Module modReg
    Public ASVer, ASInstDir As String
    'Stores the ActiveSync Version into a variable
    Function GetAsyncVersion() As String
        Dim RegKey As RegistryKey
        Dim Tmp, Ver As String

        Try
            'open subkey for reading
            RegKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\Microsoft\\Windows CE Services", False)
            'Read the value of the major version
            Tmp = RegKey.GetValue("MajorVersion").ToString
            ' Ver starts as Nothing, and & treats it as empty, so MajorVersion 4 and MinorVersion
            ' 5 build "4.5 ".
            Ver = Ver & Tmp & "."
            'Read the value of the minor version
            Tmp = RegKey.GetValue("MinorVersion").ToString
            Ver = Ver & Tmp & " "
            ' Only the first character is tested, compared as a number with 3. A major version of
            ' 3 yields just "3.x ", while 4 and 5 yield something like "4.5 Build Number 1234".
            If Mid(Ver, 1, 1) <> 3 Then
                'Read the value of the build number
                Tmp = RegKey.GetValue("BuildNumber").ToString
                Ver = Ver & "Build Number " & Tmp
            End If
        Catch ex As Exception
            MsgBox(Err.Number & vbCrLf & Err.Description)
        End Try
        If Not RegKey Is Nothing Then RegKey.Close()
        ' A missing value makes GetValue return Nothing, and its ToString throws. The caller then
        ' gets the partial text built so far, such as "4." when MinorVersion is absent.
        Return Ver
    End Function

    Function GetInstallDir() As String
        Dim RegKey As RegistryKey
        Dim InstDir As String

        Try
            'open subkey for reading
            RegKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\Microsoft\\Windows CE Services", False)
            'Read the value of the InstalledDir
            InstDir = RegKey.GetValue("InstalledDir").ToString
        Catch ex As Exception
            MsgBox(Err.Number & vbCrLf & Err.Description)
        End Try
        If Not RegKey Is Nothing Then RegKey.Close()
        Return InstDir
    End Function

    Function GetSourceDir() As String
        Dim RegKey As RegistryKey
        Dim SourceDir As String

        Try
            'open subkey for reading
            RegKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\Microsoft\\Windows CE Services", False)
            'Read the value of the SourceDir
            SourceDir = RegKey.GetValue("SourceDir").ToString
        Catch ex As Exception
            MsgBox(Err.Number & vbCrLf & Err.Description)
        End Try
        If Not RegKey Is Nothing Then RegKey.Close()
        Return SourceDir
    End Function

    'Stores whether the Guest Only setting is enabled or not
    Function IsGuest() As Boolean
        Dim RegKey As RegistryKey
        Dim Tmp As Boolean

        Try
            'open subkey for reading
            RegKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\Microsoft\\Windows CE Services", False)
            'Read the value of Guest Only
            Tmp = RegKey.GetValue("GuestOnly")
        Catch ex As Exception
            MsgBox(Err.Number & vbCrLf & Err.Description)
        End Try
        If Not RegKey Is Nothing Then RegKey.Close()

        Return Tmp
    End Function

    Sub ToggleGuest(ByVal value As Boolean)
        Dim RegKey As RegistryKey
        ' Disabling removes GuestOnly instead of writing 0, and IsGuest reads its absence as
        ' False. DeleteValue throws if the value is already gone, and that error is shown in the
        ' message box.
        If value = False Then
            Try
                'Open key for writing
                RegKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\Microsoft\\Windows CE Services", True)
                RegKey.DeleteValue("GuestOnly")
            Catch ex As Exception
                MsgBox(Err.Number & vbCrLf & Err.Description)
            End Try
            If Not RegKey Is Nothing Then RegKey.Close()
        Else
            Try
                RegKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\Microsoft\\Windows CE Services", True)
                ' An Integer 1 is stored as a DWORD, which IsGuest reads back as True.
                RegKey.SetValue("GuestOnly", 1)
            Catch ex As Exception
                MsgBox(Err.Number & vbCrLf & Err.Description)
            End Try
            If Not RegKey Is Nothing Then RegKey.Close()
        End If
    End Sub

    Sub DeleteInstall(ByVal value As String)
        Dim RegKey As RegistryKey
        Try
            'Open subkey for writing
            RegKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\Microsoft\\Windows CE Services\\AutoStartOnConnect", True)
            ' The argument is a value name under AutoStartOnConnect, not a subkey. A name that is
            ' not present throws, and the error is reported.
            RegKey.DeleteValue(value)
        Catch ex As Exception
            MsgBox(Err.Number & vbCrLf & Err.Description)
        End Try
        If Not RegKey Is Nothing Then RegKey.Close()
    End Sub

    Function GetAppMgr() As Integer
        Dim RegKey As RegistryKey
        Dim Tmp As Integer
        Try
            RegKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\Microsoft\\Windows CE Services\\AppMgr", False)
            ' An absent SilentInstall converts from Nothing to 0, the same result as a stored 0.
            Tmp = RegKey.GetValue("SilentInstall")
        Catch ex As Exception
            MsgBox(Err.Number & vbCrLf & Err.Description)
        End Try
        If Not RegKey Is Nothing Then RegKey.Close()

        Return Tmp
    End Function

    Sub ToggleAppMgr(ByVal value As Integer)
        Dim RegKey As RegistryKey
        Try
            RegKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\Microsoft\\Windows CE Services\\AppMgr", True)
            RegKey.SetValue("SilentInstall", value)
        Catch ex As Exception
            MsgBox(Err.Number & vbCrLf & Err.Description)
        End Try
        If Not RegKey Is Nothing Then RegKey.Close()
    End Sub

    Sub DeleteService()
        Dim RegKey As RegistryKey
        Try
            'Connect to autorun key
            RegKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\Run", True)
            'Delete the "H/PC Connection Agent" value specifically
            RegKey.DeleteValue("H/PC Connection Agent", False)
            MsgBox("Startup Key Deleted")
        Catch ex As Exception
            MsgBox(Err.Number & vbCrLf & Err.Description)
        End Try
        If Not RegKey Is Nothing Then RegKey.Close()
    End Sub
End Module
