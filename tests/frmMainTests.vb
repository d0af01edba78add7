Imports System.Reflection

''' <summary>
''' Each job through the main window, then the rules they rest on. Keys are spelled as the
''' modules spell them, since Mono caches an open key by its spelling. A timer closes and counts
''' the modules' message boxes.
''' </summary>
Public Class frmMainTests
    Implements IDisposable

    ''' <summary>
    ''' VB strings do not escape backslashes, so each \\ stays two characters, matching the modules'
    ''' spelling exactly.
    ''' </summary>
    Const CE As String = "SOFTWARE\\Microsoft\\Windows CE Services"
    Const Partners As String = CE & "\\Partners"
    Const Run As String = "SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\Run"
    ''' <summary>
    ''' LayPartners makes profile folders under this root, and the delete test checks that they are
    ''' gone.
    ''' </summary>
    ReadOnly Profiles As String = IO.Path.Combine(Environ("APPDATA"), "microsoft/activesync/profiles")
    ''' <summary>
    ''' A modal MessageBox runs its own message loop, so these ticks still fire while a box blocks a
    ''' click handler, letting the test go on.
    ''' </summary>
    WithEvents BoxCloser As New Timer With {.Interval = 100, .Enabled = True}
    ReadOnly Boxes As New List(Of Form)

    'Closes and counts each box once; a box stays open for a few ticks after Close
    Private Sub BoxCloser_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles BoxCloser.Tick
        ' Except(Boxes) skips boxes already closed but still listed, so each is counted once.
        ' ToList copies the forms first because closing one changes OpenForms.
        For Each f As Form In Application.OpenForms.Cast(Of Form).Except(Boxes).ToList()
            ' Every open form other than the main window counts as a module's message box.
            If Not TypeOf f Is frmMain Then
                Boxes.Add(f)
                f.Close()
            End If
        Next
    End Sub

    'What the window reads on load without an error box
    Public Sub New()
        ' With these values the window shows "4.5 Build Number 5096", as
        ' ShowsVersionWithBuildAndFolders expects.
        SetValues(Registry.LocalMachine, CE, "MajorVersion", 4, "MinorVersion", 5, "BuildNumber", 5096,
                  "InstalledDir", "C:\ActiveSync", "SourceDir", "C:\Setup")
        ' Empty AppMgr and Partners keys let the window load with nothing set before each test
        ' adds its own values.
        Registry.LocalMachine.CreateSubKey(CE & "\\AppMgr").Close()
        Registry.CurrentUser.CreateSubKey(Partners).Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        BoxCloser.Dispose()
    End Sub

    'Sets the named values of a key, making the key if it is missing
    Private Sub SetValues(ByVal root As RegistryKey, ByVal path As String, ByVal ParamArray pairs() As Object)
        Using k = root.CreateSubKey(path)
            ' Pairs alternate name then value, so the step of 2 reads one name and its value per
            ' pass.
            For i = 0 To pairs.Length - 1 Step 2
                ' An Integer value is stored as a DWORD and a String as a string value.
                k.SetValue(pairs(i), pairs(i + 1))
            Next
        End Using
    End Sub

    Private Function GetValue(ByVal root As RegistryKey, ByVal path As String, ByVal name As String) As Object
        Using k = root.OpenSubKey(path)
            ' Returns Nothing when the value is absent, which the guest test relies on.
            Return k.GetValue(name)
        End Using
    End Function

    'Shows the main window, which reads the registry on load
    Private Function Shown() As frmMain
        Dim f As New frmMain
        ' Show raises Load, so the registry is read here and not in the constructor.
        f.Show()
        Return f
    End Function

    Private Sub Click(ByVal c As Control)
        ' Calls the protected OnClick, which for a CheckBox flips Checked before raising Click,
        ' just as a real click does.
        c.GetType().GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, {EventArgs.Empty})
    End Sub

    'Two partners, each with a profile folder named by its display name
    Private Sub LayPartners()
        ' False means no error if the key is missing. This clears partners left by earlier tests.
        Registry.CurrentUser.DeleteSubKeyTree(Partners, False)
        SetValues(Registry.CurrentUser, Partners & "\\p1", "DisplayName", "Pocket_PC")
        SetValues(Registry.CurrentUser, Partners & "\\p2", "DisplayName", "Smartphone")
        ' The sync subfolder means only a recursive delete removes the Pocket_PC folder.
        IO.Directory.CreateDirectory(IO.Path.Combine(Profiles, "Pocket_PC", "sync"))
        IO.Directory.CreateDirectory(IO.Path.Combine(Profiles, "Smartphone"))
    End Sub

    ' The jobs

    <Fact>
    Sub ShowsVersionWithBuildAndFolders()
        Using f = Shown()
            Assert.Equal("4.5 Build Number 5096", f.lblVersion.Text)
            Assert.Equal("C:\ActiveSync", f.lblInstDir.Text)
            Assert.Equal("C:\Setup", f.lblSourceDir.Text)
        End Using
    End Sub

    <Fact>
    Sub ListsPartnersByDisplayName()
        LayPartners()
        Using f = Shown()
            ' Sorted because the test does not rely on the order in which subkeys are listed.
            Assert.Equal({"Pocket_PC", "Smartphone"}, f.lstPartners.Items.Cast(Of String).OrderBy(Function(s) s))
        End Using
        'As on a first start with no partnership made yet
        Registry.CurrentUser.DeleteSubKeyTree(Partners)
        ' PartnerKey is shared module state that GetPartners leaves untouched when the key is
        ' missing. Resetting it keeps the first window's array from showing again.
        PartnerKey = Nothing
        Using f = Shown()
            ' The window still loads and shows with no Partners key.
            Assert.True(f.Visible)
            Assert.Empty(f.lstPartners.Items)
        End Using
    End Sub

    <Fact>
    Sub DeletePartnerRemovesKeyAndProfile()
        LayPartners()
        ' p3 has no DisplayName, so it lists as an empty row.
        Registry.CurrentUser.CreateSubKey(Partners & "\\p3").Close()
        Using f = Shown()
            f.lstPartners.SelectedItem = "Pocket_PC"
            Click(f.btnDelete)
            'A partner with no display name: no profile folder is deleted
            f.lstPartners.SelectedItem = ""
            Click(f.btnDelete)
            ' Only the partner that had both a name and a profile remains.
            Assert.Equal({"Smartphone"}, f.lstPartners.Items.Cast(Of String))
        End Using
        Assert.Null(Registry.CurrentUser.OpenSubKey(Partners & "\\p1"))
        Assert.Null(Registry.CurrentUser.OpenSubKey(Partners & "\\p3"))
        Assert.False(IO.Directory.Exists(IO.Path.Combine(Profiles, "Pocket_PC")))
        Assert.Equal("Smartphone", GetValue(Registry.CurrentUser, Partners & "\\p2", "DisplayName"))
        Assert.True(IO.Directory.Exists(IO.Path.Combine(Profiles, "Smartphone")))
        ' Neither delete raised an error box.
        Assert.Empty(Boxes)
    End Sub

    <Fact>
    Sub GuestBoxTurnsGuestOnlyOnAndOff()
        SetValues(Registry.LocalMachine, CE, "GuestOnly", 0)
        Using f = Shown()
            Click(f.chkGuest)
            ' Checking the box stores 1.
            Assert.Equal(1, GetValue(Registry.LocalMachine, CE, "GuestOnly"))
            Click(f.chkGuest)
            ' Unchecking deletes GuestOnly rather than writing 0.
            Assert.Null(GetValue(Registry.LocalMachine, CE, "GuestOnly"))
        End Using
        Assert.Empty(Boxes)
    End Sub

    <Fact>
    Sub SilentInstallBoxSetsOneAndZero()
        SetValues(Registry.LocalMachine, CE & "\\AppMgr", "SilentInstall", 0)
        Using f = Shown()
            Click(f.chkAppMgr)
            Assert.Equal(1, GetValue(Registry.LocalMachine, CE & "\\AppMgr", "SilentInstall"))
            Click(f.chkAppMgr)
            ' Unlike GuestOnly, SilentInstall is written as 0 rather than deleted.
            Assert.Equal(0, GetValue(Registry.LocalMachine, CE & "\\AppMgr", "SilentInstall"))
        End Using
    End Sub

    <Fact>
    Sub TimeoutsShownAndSaved()
        SetValues(Registry.LocalMachine, CE, "RasTimeoutPause", 5, "CheckPasswordTimeoutSeconds", 30,
                  "RasTimeoutResponseWait", 20, "WaitV2TimeoutSeconds", 15)
        Using f = Shown()
            Dim nums = {f.numRasTimeout, f.numPWTimeout, f.numRasResp, f.numV2Wait}
            ' NumericUpDown.Value is a Decimal, hence the D literals.
            Assert.Equal({5D, 30D, 20D, 15D}, nums.Select(Function(b) b.Value))
            For i = 0 To 3
                ' Values 101 to 103 are above the default Maximum of 100, so this also checks the
                ' raised cap.
                nums(i).Value = 100 + i
            Next
            Click(f.btnSave)
        End Using
        ' GetValue returns boxed Integers for DWORD values, so they are cast back before
        ' comparing.
        Assert.Equal({100, 101, 102, 103}, {"RasTimeoutPause", "CheckPasswordTimeoutSeconds", "RasTimeoutResponseWait",
                     "WaitV2TimeoutSeconds"}.Select(Function(n) GetValue(Registry.LocalMachine, CE, n)).Cast(Of Integer))
    End Sub

    <Fact>
    Sub RemoveDeletesOnlyTheNamedAutoStart()
        SetValues(Registry.LocalMachine, CE & "\\AutoStartOnConnect", "Backup", "backup.exe", "SetClock", "setclock.exe")
        Using f = Shown()
            f.txtInstall.Text = "Backup"
            Click(f.btnRemove)
        End Using
        Using k = Registry.LocalMachine.OpenSubKey(CE & "\\AutoStartOnConnect")
            ' Only the named value goes. SetClock stays.
            Assert.Equal({"SetClock"}, k.GetValueNames())
        End Using
        Assert.Empty(Boxes)
    End Sub

    <Fact>
    Sub RemovingConnectionAgentKeepsOtherRunValues()
        ' Only the connection agent's value should be removed from Run.
        SetValues(Registry.CurrentUser, Run, "H/PC Connection Agent", "wcescomm.exe", "Updater", "update.exe")
        Using f = Shown()
            Click(f.btnService)
        End Using
        Using k = Registry.CurrentUser.OpenSubKey(Run)
            Assert.Equal({"Updater"}, k.GetValueNames())
        End Using
    End Sub

    ' The rules the jobs rest on

    <Fact>
    Sub MajorVersionThreeHasNoBuildNumber()
        SetValues(Registry.LocalMachine, CE, "MajorVersion", 3, "MinorVersion", 1, "BuildNumber", 2000)
        Using f = Shown()
            ' With major version 3 there is no build number, and the trailing space stays.
            Assert.Equal("3.1 ", f.lblVersion.Text)
        End Using
    End Sub

    <Fact>
    Sub MissingValuesReadAsFalseOrZero()
        Using k = Registry.LocalMachine.CreateSubKey(CE)
            For Each n In {"GuestOnly", "RasTimeoutPause", "CheckPasswordTimeoutSeconds", "RasTimeoutResponseWait", "WaitV2TimeoutSeconds"}
                ' False makes DeleteValue silent when a value is already missing.
                k.DeleteValue(n, False)
            Next
        End Using
        Registry.LocalMachine.CreateSubKey(CE & "\\AppMgr").DeleteValue("SilentInstall", False)
        Using f = Shown()
            Assert.False(f.chkGuest.Checked)
            Assert.False(f.chkAppMgr.Checked)
            Assert.Equal({0D, 0D, 0D, 0D}, {f.numRasTimeout, f.numPWTimeout, f.numRasResp, f.numV2Wait}.Select(Function(b) b.Value))
        End Using
        Assert.Empty(Boxes)
    End Sub

    <Fact>
    Sub UnknownAutoStartNameShowsErrorAndDeletesNothing()
        SetValues(Registry.LocalMachine, CE & "\\AutoStartOnConnect", "Backup", "backup.exe")
        Using f = Shown()
            f.txtInstall.Text = "NoSuchProgram"
            Click(f.btnRemove)
        End Using
        ' Exactly one error box was shown for the unknown name.
        Assert.Single(Boxes)
        Assert.Equal("backup.exe", GetValue(Registry.LocalMachine, CE & "\\AutoStartOnConnect", "Backup"))
    End Sub
End Class
