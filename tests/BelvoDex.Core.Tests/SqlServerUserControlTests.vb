' Tests a SqlServerUserControl hosted on one shared Form. Each test builds a fresh control with
' ShowControl, finds its children by name and drives them through their properties or ClickOn,
' then reads back the controls, the registry or the message box text. Settings reach a later
' control only through the registry, so tests check saving by showing a second control. The
' constructor writes the installed instance names before every test, and Dispose removes those
' keys, the BelvoDex keys in both hives and the temporary folder, so each test starts from the
' same machine state.
Imports System.IO
Imports System.Reflection
Imports System.Data.SqlClient
Imports Microsoft.Win32

''' <summary>The control on a Form under Xvfb, with Mono's registry and the SQL Server stand-in.</summary>
<Collection("Registry")>
Public Class SqlServerUserControlTests
    Implements IDisposable

    Private ReadOnly myForm As New Form
    ''' <summary>
    ''' The folder name holds a new GUID, so no two tests or runs share a folder. Dispose deletes
    ''' the folder recursively, and only if the control created it.
    ''' </summary>
    Private ReadOnly myDefaultPath As String = Path.Combine(Path.GetTempPath(), "belvodex-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\Microsoft SQL Server")
            ' With these two instances, a loaded control lists the default instance as the bare
            ' machine name and picks MachineName\SQLEXPRESS, as the first test checks.
            key.SetValue("InstalledInstances", {"MSSQLSERVER", "SQLEXPRESS"}, RegistryValueKind.MultiString)
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        myForm.Dispose()
        ' The False argument keeps a missing key from throwing. LoadingWithNoServerSaysSo has
        ' already deleted the instances key, and many tests never create the BelvoDex keys.
        Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\Microsoft\Microsoft SQL Server", False)
        Registry.LocalMachine.DeleteSubKeyTree("Software\BelvoDex", False)
        Registry.CurrentUser.DeleteSubKeyTree("Software\BelvoDex", False)
        If Directory.Exists(myDefaultPath) Then Directory.Delete(myDefaultPath, True)
    End Sub

    ''' <summary>
    ''' The control is created outside the job, but it loads only once it is shown. Any message box
    ''' raised while loading is read and closed by MessageBoxText's timer, so message stays Nothing
    ''' when loading shows none.
    ''' </summary>
    Private Function ShowControl(Optional ByRef message As String = Nothing) As SqlServerUserControl
        Dim control As New SqlServerUserControl(myDefaultPath)
        message = MessageBoxText(Sub()
                                     ' Clearing first leaves only the new control on the reused
                                     ' form.
                                     myForm.Controls.Clear()
                                     myForm.Controls.Add(control)
                                     myForm.Show()
                                     ' DoEvents lets the control's load run while the timer can
                                     ' still catch a modal box.
                                     Application.DoEvents()
                                 End Sub)
        Return control
    End Function

    Private Shared Function Find(Of T As Control)(control As SqlServerUserControl, name As String) As T
        ' Controls.Find searches nested children, and Single throws unless exactly one control has
        ' the name, so a renamed control fails loudly.
        Return DirectCast(control.Controls.Find(name, True).Single(), T)
    End Function

    <Fact>
    Public Sub LoadingTakesTheServersAndTheUsersOrTheAdministratorsSettings()
        Dim control As SqlServerUserControl = ShowControl()
        Dim servers As ComboBox = Find(Of ComboBox)(control, "ServerNameComboBox")
        Assert.Equal(Environment.MachineName & "\SQLEXPRESS", servers.Text)
        Assert.Contains(Environment.MachineName, servers.Items.Cast(Of String))
        Assert.Equal(myDefaultPath, Find(Of TextBox)(control, "DatabasePathTextBox").Text)
        ' The control creates the default folder it shows.
        Assert.True(Directory.Exists(myDefaultPath))

        ' The administrator's server, not locked, comes first, and the SQLEXPRESS instance is chosen.
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey("Software\BelvoDex")
            key.SetValue("SqlServername", "AdminServer")
        End Using
        servers = Find(Of ComboBox)(ShowControl(), "ServerNameComboBox")
        ' The administrator's server comes first in the list. Because no SqlReadOnly value is set
        ' it is not locked, so the selection still falls on the SQLEXPRESS instance.
        Assert.Equal("AdminServer", servers.Items(0))
        Assert.Equal(Environment.MachineName & "\SQLEXPRESS", servers.Text)

        ' The user's own server goes before the SQLEXPRESS instance, also when it is one of those found.
        Tools.SetRegistryValue("SqlServername", Environment.MachineName)
        Assert.Equal(Environment.MachineName, Find(Of ComboBox)(ShowControl(), "ServerNameComboBox").Text)
        Tools.SetRegistryValue("SqlServername", "UserServer")
        Tools.SetRegistryValue("SqlUserName", "anna")
        ' A False integrated-security value makes the control load with the SQL sign-in radio
        ' button checked.
        Tools.SetRegistryValue("SqlIntegratedSecurity", False)
        control = ShowControl()
        Assert.Equal("UserServer", Find(Of ComboBox)(control, "ServerNameComboBox").Text)
        Assert.Equal("anna", Find(Of TextBox)(control, "UserNameTextBox").Text)
        Assert.False(Find(Of RadioButton)(control, "IntegratedRadioButton").Checked)
        Assert.True(Find(Of RadioButton)(control, "AuthenticateSQLRadioButton").Checked)

        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey("Software\BelvoDex")
            key.SetValue("SqlServername", "AdminServer")
            key.SetValue("SqlUserName", "admin")
            key.SetValue("SqlDatabasePath", myDefaultPath & "-admin")
            ' With SqlReadOnly set to 1, the list shrinks to the administrator's server alone, and
            ' the administrator's user name and path replace the user's own.
            key.SetValue("SqlReadOnly", 1, RegistryValueKind.DWord)
            key.SetValue("SqlDataReadOnly", 1, RegistryValueKind.DWord)
        End Using
        control = ShowControl()
        Assert.Equal({"AdminServer"}, Find(Of ComboBox)(control, "ServerNameComboBox").Items.Cast(Of String))
        Assert.Equal("admin", Find(Of TextBox)(control, "UserNameTextBox").Text)
        Assert.Equal(myDefaultPath & "-admin", Find(Of TextBox)(control, "DatabasePathTextBox").Text)
        ' The control created this folder, but Dispose removes only myDefaultPath, so the test
        ' deletes it here. It is empty, so a non-recursive delete is enough.
        Directory.Delete(myDefaultPath & "-admin")
    End Sub

    <Fact>
    Public Sub WhatTheUserTypesIsSavedForTheNextControl()
        Dim control As SqlServerUserControl = ShowControl()
        ' No save button is clicked. Setting these properties alone must be enough for the next
        ' control to load the values.
        Find(Of ComboBox)(control, "ServerNameComboBox").Text = "UserServer"
        Find(Of TextBox)(control, "UserNameTextBox").Text = "anna"
        Find(Of TextBox)(control, "PasswordTextBox").Text = "pw1"
        Find(Of TextBox)(control, "DatabasePathTextBox").Text = myDefaultPath
        Find(Of RadioButton)(control, "AuthenticateSQLRadioButton").Checked = True

        control = ShowControl()
        Assert.Equal("UserServer", Find(Of ComboBox)(control, "ServerNameComboBox").Text)
        Assert.Equal("anna", Find(Of TextBox)(control, "UserNameTextBox").Text)
        Assert.Equal("pw1", Find(Of TextBox)(control, "PasswordTextBox").Text)
        Assert.True(Find(Of RadioButton)(control, "AuthenticateSQLRadioButton").Checked)
        ' The path the user typed is saved under the DatabasePath name.
        Assert.Equal(myDefaultPath, Tools.GetRegistryValue("DatabasePath"))
    End Sub

    <Fact>
    Public Sub LoadingWithNoServerSaysSo()
        ' There is no False argument here, so this call throws if the key is gone. The constructor
        ' has just created it.
        Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\Microsoft\Microsoft SQL Server")
        Dim message As String = Nothing
        ShowControl(message)
        Assert.StartsWith("Ingen SQL Server kunde hittas", message)
    End Sub

    <Fact>
    Public Sub LoginKindAndPasswordDisplay()
        ' Checking the SQL sign-in enables both fields. Switching to integrated sign-in disables
        ' the user name field.
        Dim control As SqlServerUserControl = ShowControl()
        Find(Of RadioButton)(control, "AuthenticateSQLRadioButton").Checked = True
        Assert.True(Find(Of TextBox)(control, "UserNameTextBox").Enabled)
        Assert.True(Find(Of TextBox)(control, "PasswordTextBox").Enabled)
        Find(Of RadioButton)(control, "IntegratedRadioButton").Checked = True
        Assert.False(Find(Of TextBox)(control, "UserNameTextBox").Enabled)

        Dim password As TextBox = Find(Of TextBox)(control, "PasswordTextBox")
        Find(Of CheckBox)(control, "PasswordCharCheckBox").Checked = True
        ' A checked box shows the password in plain text (no password character). Unchecking it
        ' masks the text with '*'.
        Assert.Equal(ControlChars.NullChar, password.PasswordChar)
        Find(Of CheckBox)(control, "PasswordCharCheckBox").Checked = False
        Assert.Equal("*"c, password.PasswordChar)
    End Sub

    <Fact>
    Public Sub TestConnectionReportsWhatTheServerSays()
        ' A fresh login name on each run keeps sp_addlogin from failing on a login left by an
        ' earlier run.
        Dim login As String = "ctl" & Guid.NewGuid().ToString("N").Substring(0, 8)
        TestSqlServer.Run("master", "EXEC sp_addlogin @loginame, @passwd, @defdb", New SqlParameter("@loginame", login), New SqlParameter("@passwd", "pw1"), New SqlParameter("@defdb", "master"))
        Dim control As SqlServerUserControl = ShowControl()
        Dim test As Button = Find(Of Button)(control, "TestConnectionButton")
        Find(Of ComboBox)(control, "ServerNameComboBox").Text = TestSqlServer.DataSource
        Find(Of RadioButton)(control, "IntegratedRadioButton").Checked = True
        Assert.Equal("Anslutning mot servern lyckades!", MessageBoxText(Sub() ClickOn(test)))

        Find(Of RadioButton)(control, "AuthenticateSQLRadioButton").Checked = True
        Find(Of TextBox)(control, "UserNameTextBox").Text = login
        Find(Of TextBox)(control, "PasswordTextBox").Text = "pw1"
        Assert.Equal("Anslutning mot servern lyckades!", MessageBoxText(Sub() ClickOn(test)))
        Find(Of TextBox)(control, "PasswordTextBox").Text = "wrong"
        ' With a wrong password the box shows the server's own error text, so only its start is
        ' compared.
        Assert.StartsWith("Login failed for user '" & login & "'.", MessageBoxText(Sub() ClickOn(test)))
    End Sub

    <Fact>
    Public Sub TheSettingsLockSavesUnlocksAndLocksTheFields()
        Dim control As SqlServerUserControl = ShowControl()
        Dim picture As PictureBox = Find(Of PictureBox)(control, "ConnectionPictureBox")
        ' With no BelvoDex key in the machine hive, clicking the lock picture only shows a message
        ' box.
        Assert.StartsWith("För att ändra inställningar krävs", MessageBoxText(Sub() ClickOn(picture)))
        ' The first time, with the key and no password in it yet, the panel opens to set the lock.
        Registry.LocalMachine.CreateSubKey("Software\BelvoDex").Dispose()
        ' The key now exists but holds no lock password, so the click opens the administrator
        ' panel directly.
        ClickOn(picture)
        Assert.True(Find(Of Control)(control, "AdminUltraGroupBox").Visible)

        Find(Of ComboBox)(control, "ServerNameComboBox").Text = "LockedServer"
        Find(Of RadioButton)(control, "AuthenticateSQLRadioButton").Checked = True
        Find(Of TextBox)(control, "UserNameTextBox").Text = "kassa"
        Find(Of TextBox)(control, "PasswordTextBox").Text = "kassapw"
        Find(Of TextBox)(control, "DatabasePathTextBox").Text = myDefaultPath
        Find(Of CheckBox)(control, "AdminSQLCheckBox").Checked = True
        Find(Of CheckBox)(control, "AdminPathCheckBox").Checked = True
        Find(Of TextBox)(control, "AdminPasswordTextBox").Text = "hemligt"
        ' Saving writes the panel's values into the machine hive, which a later control reads as
        ' the locked settings.
        ClickOn(Find(Of Button)(control, "SaveAdminSettingsButton"))
        Using key As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\BelvoDex")
            Assert.Equal("LockedServer", key.GetValue("SqlServername"))
            Assert.Equal("kassa", key.GetValue("SqlUserName"))
            Assert.Equal(myDefaultPath, key.GetValue("SqlDatabasePath"))
            Assert.Equal(1, key.GetValue("SqlReadOnly"))
        End Using

        ' The new control loads the locked values: the server list is disabled, and the user name
        ' and path are read-only. The password saved with the lock is filled in.
        control = ShowControl()
        Assert.Equal("LockedServer", Find(Of ComboBox)(control, "ServerNameComboBox").Text)
        Assert.False(Find(Of ComboBox)(control, "ServerNameComboBox").Enabled)
        Assert.True(Find(Of TextBox)(control, "UserNameTextBox").ReadOnly)
        Assert.Equal("kassapw", Find(Of TextBox)(control, "PasswordTextBox").Text)
        Assert.True(Find(Of RadioButton)(control, "AuthenticateSQLRadioButton").Checked)
        Assert.True(Find(Of TextBox)(control, "DatabasePathTextBox").ReadOnly)
        Assert.False(Find(Of Button)(control, "DatabasePathButton").Enabled)

        Dim unlock As Control = Find(Of Control)(control, "UnlockUltraGroupBox")
        Dim admin As Control = Find(Of Control)(control, "AdminUltraGroupBox")
        ' Now that a lock password exists, the click asks for it in the unlock panel instead of
        ' opening the administrator panel.
        ClickOn(Find(Of PictureBox)(control, "ConnectionPictureBox"))
        Assert.True(unlock.Visible)
        Assert.False(admin.Visible)
        ClickOn(Find(Of Button)(control, "UnlockCancelButton"))
        Assert.False(unlock.Visible)
        ' Cancelling hides the unlock panel and shows the main group box again.
        Assert.True(control.UltraGroupBox1.Visible)

        ClickOn(Find(Of PictureBox)(control, "ConnectionPictureBox"))
        ' The check runs as the text changes, with no button. A wrong word keeps the unlock panel
        ' open, and the right one switches straight to the administrator panel.
        Find(Of TextBox)(control, "UnlockPasswordTextBox").Text = "fel"
        Assert.True(unlock.Visible)
        Find(Of TextBox)(control, "UnlockPasswordTextBox").Text = "hemligt"
        Assert.False(unlock.Visible)
        Assert.True(admin.Visible)
    End Sub

    <Fact>
    Public Sub BrowseOpensTheFolderDialogOnTheCurrentPath()
        Dim control As SqlServerUserControl = ShowControl()
        Dim chosen As String = Directory.CreateDirectory(Path.Combine(myDefaultPath, "Vald")).FullName
        Dim opened As String = Nothing
        WhileModal(Sub() ClickOn(Find(Of Button)(control, "DatabasePathButton")),
                   Sub(window)
                       ' The modal window keeps the FolderBrowserDialog in one of its fields. This
                       ' scan takes the first field that holds one, whatever its name or
                       ' visibility.
                       Dim dialog As FolderBrowserDialog = window.GetType().GetFields(BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Public).Select(Function(f) f.GetValue(window)).OfType(Of FolderBrowserDialog).First()
                       opened = dialog.SelectedPath
                       dialog.SelectedPath = chosen
                       ' Clicking the dialog's own OK button closes it the way a user would, so
                       ' the control receives the chosen path.
                       DirectCast(GetType(FolderBrowserDialog).GetField("okButton", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(dialog), Button).PerformClick()
                   End Sub)
        ' The dialog opened on the path the text box held, which is the default folder.
        Assert.Equal(myDefaultPath, opened)
        Assert.Equal(chosen, Find(Of TextBox)(control, "DatabasePathTextBox").Text)
    End Sub

End Class
