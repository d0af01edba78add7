Imports Microsoft.Win32

''' <summary>
''' Reads and writes timeout values under the HKLM Windows CE Services key. Each getter returns 0
''' when the key or value is missing, because Timeout keeps its default.
''' </summary>
Module modTimeouts
    'Stores the value of the RasTimeoutPause
    Function getRasTimeout() As Integer
        Dim RegKey As RegistryKey
        Dim Timeout As Integer

        ' If the key is absent, OpenSubKey gives Nothing and the GetValue call fails here. The
        ' error is shown and 0 is returned.
        Try
            'open subkey for reading
            RegKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\Microsoft\\Windows CE Services", False)
            'Read the value of the RasTimeoutPause
            Timeout = RegKey.GetValue("RasTimeoutPause")
        Catch ex As Exception
            MsgBox(Err.Number & vbCrLf & Err.Description)
        End Try
        If Not RegKey Is Nothing Then RegKey.Close()
        Return Timeout
    End Function

    'Stores the value of the CheckPasswordTimeoutSeconds
    Function getPWTimeout() As Integer
        Dim RegKey As RegistryKey
        Dim Timeout As Integer

        Try
            'open subkey for reading
            RegKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\Microsoft\\Windows CE Services", False)
            'Read the value of the CheckPasswordTimeoutSeconds
            Timeout = RegKey.GetValue("CheckPasswordTimeoutSeconds")
        Catch ex As Exception
            MsgBox(Err.Number & vbCrLf & Err.Description)
        End Try
        If Not RegKey Is Nothing Then RegKey.Close()
        Return Timeout
    End Function

    'Stores the value of the RasTimeoutResponseWait
    Function getRasRespTimeout() As Integer
        Dim RegKey As RegistryKey
        Dim Timeout As Integer

        Try
            'open subkey for reading
            RegKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\Microsoft\\Windows CE Services", False)
            'Read the value of the RasTimeoutResponseWait
            Timeout = RegKey.GetValue("RasTimeoutResponseWait")
        Catch ex As Exception
            MsgBox(Err.Number & vbCrLf & Err.Description)
        End Try
        If Not RegKey Is Nothing Then RegKey.Close()
        Return Timeout
    End Function

    'Stores the value of the WaitV2TimeoutSeconds
    Function getV2Wait() As Integer
        Dim RegKey As RegistryKey
        Dim Timeout As Integer

        Try
            'open subkey for reading
            RegKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\Microsoft\\Windows CE Services", False)
            'Read the value of the WaitV2TimeoutSeconds
            Timeout = RegKey.GetValue("WaitV2TimeoutSeconds")
        Catch ex As Exception
            MsgBox(Err.Number & vbCrLf & Err.Description)
        End Try
        If Not RegKey Is Nothing Then RegKey.Close()
        Return Timeout
    End Function

    ''' <summary>
    ''' Writes the named value under Windows CE Services. An Integer value is stored as a DWORD.
    ''' </summary>
    Sub SaveTimeout(ByVal valueName As String, ByVal value As Integer)
        Dim RegKey As RegistryKey
        Try
            'Open subkey for writing
            RegKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\Microsoft\\Windows CE Services", True)
            RegKey.SetValue(valueName, value)
        Catch ex As Exception
            MsgBox(Err.Number & vbCrLf & Err.Description)
        End Try
        ' Close sits after the Try so the handle is released even when SetValue fails. RegKey is
        ' still Nothing if the key could not be opened.
        If Not RegKey Is Nothing Then RegKey.Close()
    End Sub
End Module
