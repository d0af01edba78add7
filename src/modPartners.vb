Imports Microsoft.Win32

Module modPartners
    ''' <summary>
    ''' PartnerKey holds the partner subkey names and PartnerID their display names at the same
    ''' index. DeletePartner depends on that pairing.
    ''' </summary>
    Public PartnerKey(), PartnerID() As String

    Sub GetPartners()
        Dim Part As RegistryKey
        Dim Cntr, MaxVal As Integer
        Try
            'Connect to ActiveSync\Partners key for reading
            Part = Registry.CurrentUser.OpenSubKey("SOFTWARE\\Microsoft\\Windows CE Services\\Partners", False)
            'We will cycle through all subkeys
            PartnerKey = Part.GetSubKeyNames
            'We will check the maximum number of ActiveSync partners
            MaxVal = PartnerKey.Length
            For Cntr = 0 To MaxVal - 1
                'Start cycling through partners
                GetPartnerIDs(PartnerKey(Cntr), Cntr)
            Next
        Catch ex As Exception
            MsgBox(Err.Number & vbCrLf & Err.Description)
        End Try
        If Not Part Is Nothing Then Part.Close()
    End Sub

    'this sub will get the partner name from the "Display Name" value
    Private Sub GetPartnerIDs(ByVal key As String, ByVal cnt As Integer)
        Dim Part As RegistryKey
        Dim KeyPath As String = "SOFTWARE\\Microsoft\\Windows CE Services\\Partners\\" & key
        Try
            ' Grows PartnerID one slot per partner and keeps earlier names, so index cnt lines up
            ' with PartnerKey.
            ReDim Preserve PartnerID(cnt)
            'Open the ActiveSync\Partners\SubkeyFromAbove Key for reading
            Part = Registry.CurrentUser.OpenSubKey(KeyPath, False)
            ' A partner with no DisplayName leaves Nothing in its slot.
            PartnerID(cnt) = Part.GetValue("DisplayName")
        Catch ex As Exception
            MsgBox(Err.Number & vbCrLf & Err.Description)
        End Try
        If Not Part Is Nothing Then Part.Close()
    End Sub

    ''' <summary>
    ''' id indexes both arrays, so GetPartners must have filled them first.
    ''' </summary>
    Sub DeletePartner(ByVal id As Integer)
        Dim Part As RegistryKey
        Dim Key As String = "SOFTWARE\\Microsoft\\Windows CE Services\\Partners"

        Try
            'open subkey for writing
            Part = Registry.CurrentUser.OpenSubKey(Key, True)
            'Delete the Selected Partner Key
            Part.DeleteSubKeyTree(PartnerKey(id))

            Dim Src As String
            'Delete the Profile Associated With this Partner
            Src = Environ("APPDATA") & "\microsoft\activesync\profiles\" & PartnerID(id)
            ' The profile folder is named by display name, not subkey, and True deletes its
            ' contents too. The folder is not touched if the registry deletion fails, nor when the
            ' partner has no display name, as Src is then the profiles folder itself.
            If PartnerID(id) <> "" Then IO.Directory.Delete(Src, True)
        Catch ex As Exception
            MsgBox(Err.Number & vbCrLf & Err.Description)
        End Try
        If Not Part Is Nothing Then Part.Close()
    End Sub
End Module
