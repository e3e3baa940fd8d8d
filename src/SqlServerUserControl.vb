Imports System.Data.SqlClient
Imports System.Linq
Imports System.Windows.Forms
Imports System.Management
Imports System.IO
Imports Microsoft.Win32

Public Class SqlServerUserControl
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Fallback folder for the database files. It is used when the registry holds no path, and
    ''' again when the path box is still empty after loading.
    ''' </summary>
    Private myDefaultDatabasePath As String = ""
    ''' <summary>
    ''' Stays True until Load finishes. The handlers that write settings back or copy the admin
    ''' password check it, so filling the controls from the registry during Load does not fire those
    ''' writes.
    ''' </summary>
    Private myIsInitializing As Boolean = True
    ''' <summary>
    ''' The default path is only stored here; Load applies it after the registry values are read.
    ''' </summary>
    Public Sub New(defaultDatabasePath As String)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        myDefaultDatabasePath = defaultDatabasePath

    End Sub

    ''' <summary>
    ''' Loads settings in two passes. The first pass reads the admin values from the machine-wide
    ''' key. The second pass adds the discovered servers and the values read through
    ''' GetRegistryValue, overwriting the first pass, unless the SQL settings are locked and a
    ''' server name was already found. Load then makes sure the database folder exists and warns if
    ''' no server is known. Errors in either pass are swallowed, while errors after them are
    ''' rethrown.
    ''' </summary>
    Private Sub SqlServerUserControl_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Try

            Dim DefaultServerName As String = ""
            With ServerNameComboBox
                .Items.Clear()
                .SelectedText = ""
                .SelectionLength = 0
                .SelectionStart = 1
            End With

            Dim AdminSQLReadOnly As Boolean = False
            Dim AdminPathReadOnly As Boolean = False

            'Get administratorsettings
            Try
                Logg("SqlServerUserControl.GetAdminSettings")
                ' If the key cannot be opened, the whole block is skipped and both lock flags stay
                ' False.
                Dim key As RegistryKey = OpenRegistrySubKey(RegistryHive.LocalMachine, "Software\BelvoDex", True)

                If key IsNot Nothing Then
                    ' A missing value gives an empty string, so no server is added to the list.
                    DefaultServerName = key.GetValue("SqlServername", "")

                    If DefaultServerName.Length > 0 Then
                        With ServerNameComboBox
                            .Items.Add(DefaultServerName)
                            .Text = DefaultServerName
                        End With
                    End If


                    UserNameTextBox.Text = key.GetValue("SqlUserName", "")
                    PasswordTextBox.Text = key.GetValue("SqlPassword", "")
                    ' The default is True, so integrated security is chosen when nothing is
                    ' stored. The other radio button gets the opposite value, so exactly one is
                    ' checked.
                    IntegratedRadioButton.Checked = key.GetValue("SqlIntegratedSecurity", True)
                    AuthenticateSQLRadioButton.Checked = Not IntegratedRadioButton.Checked
                    DatabasePathTextBox.Text = key.GetValue("SqlDatabasePath", myDefaultDatabasePath)


                    ' GetValue without a default returns Nothing for a missing value, which
                    ' converts to False. This flag also decides below whether the second pass
                    ' runs.
                    AdminSQLReadOnly = key.GetValue("SqlReadOnly")
                    AdminSQLCheckBox.Checked = AdminSQLReadOnly

                    AdminPathReadOnly = key.GetValue("SqlDataReadOnly")
                    AdminPathCheckBox.Checked = AdminPathReadOnly

                    ' The value is written encrypted by SaveAdminSettingsButton_Click, using the
                    ' same key argument. The decrypted text is what the unlock box is compared
                    ' against. Any exception here is caught below, so the fields already set keep
                    ' their values.
                    AdminPasswordTextBox.Text = DecryptString128Bit(key.GetValue("SqlAdminPassword"), "ENCRYPTION_KEY_PLACEHOLDER")

                End If
            Catch ex As Exception

            End Try


            'Gets the names of the SQL servers registered on the computer
            Logg($"SQLServers.Count: {ServerNameComboBox.Items.Count} {AdminSQLReadOnly}")
            Try
                ' Runs when the SQL settings are unlocked, or when they are locked but the admin
                ' key gave no server name. So the list is not left empty just because of the lock.
                If Not AdminSQLReadOnly Or ServerNameComboBox.Items.Count = 0 Then
                    Logg("SqlServerUserControl.Load.GetSqlServersInRegistry")
                    Dim SQLServers As List(Of String) = BelvoDex.Core.SqlServers.GetSqlServersInRegistry()

                    For ServerNo As Integer = 0 To SQLServers.Count - 1
                        ServerNameComboBox.Items.Add(SQLServers(ServerNo))

                        ' Every server containing SQLEXPRESS gets selected in turn, so with
                        ' several the last one wins. The stored default below can still override
                        ' it.
                        If SQLServers(ServerNo).Contains("SQLEXPRESS") Then ServerNameComboBox.SelectedIndex = ServerNameComboBox.Items.Count - 1
                    Next

                    ''Om det finns en defaultinställning i registret går den före detta
                    DefaultServerName = GetRegistryValue("SqlServername", "", "")
                    ' The comparison ignores case. For example, a stored "pc\sqlexpress" matches a
                    ' listed "PC\SQLEXPRESS" and that entry is selected. With no match, the name
                    ' is only typed into the box and is not added to the list.
                    If DefaultServerName.Length > 0 Then
                        'Kolla att servernamnet finns med i listan
                        Dim ServerFound As Boolean = False
                        For ServerNo As Integer = 0 To SQLServers.Count - 1
                            If SQLServers(ServerNo).ToString.ToLower = DefaultServerName.ToLower Then
                                ServerFound = True
                                Exit For
                            End If
                        Next

                        ' FindStringExact also ignores case, so it finds the same entry the loop
                        ' matched.
                        If ServerFound Then ServerNameComboBox.SelectedIndex = ServerNameComboBox.FindStringExact(DefaultServerName) Else ServerNameComboBox.Text = DefaultServerName
                    End If


                    ' These values replace the ones loaded from the admin key in the first pass.
                    UserNameTextBox.Text = GetRegistryValue("SqlUserName", "", "")
                    PasswordTextBox.Text = GetRegistryValue("SqlPassword", "", "")
                    IntegratedRadioButton.Checked = GetRegistryValue("SqlIntegratedSecurity", True, "")
                    AuthenticateSQLRadioButton.Checked = Not IntegratedRadioButton.Checked

                End If

                ' Reads the value named DatabasePath, which UserNameTextBox_Leave writes. The
                ' admin save writes SqlDatabasePath instead.
                If Not AdminPathReadOnly Then
                    DatabasePathTextBox.Text = GetRegistryValue("DatabasePath", myDefaultDatabasePath, "")
                End If

                ' Re-reads the lock flags from the registry and applies them to the controls.
                SetControlsEnabled()


            Catch ex As Exception

            End Try

            'Anpassa skärmen
            Logg($"SQLServers.Count: {ServerNameComboBox.Items.Count} {AdminSQLReadOnly}")
            With ServerNameComboBox
                .SelectionLength = 0
                ' Puts the caret at the end so the server name is not shown highlighted.
                .SelectionStart = .Text.Length
                .SelectedValue = Nothing
            End With

            'Skapa default mapp om den inte finns
            If DatabasePathTextBox.Text.Length = 0 Then DatabasePathTextBox.Text = myDefaultDatabasePath

            ' If the path is invalid or access is denied, CreateDirectory throws. That exception
            ' reaches the outer Catch and is rethrown out of Load.
            If Not System.IO.Directory.Exists(DatabasePathTextBox.Text) Then
                System.IO.Directory.CreateDirectory(DatabasePathTextBox.Text)
            End If

            'Om det inte finns nån server visa meddelande
            If ServerNameComboBox.Text.Length = 0 Or ServerNameComboBox.Items.Count = 0 Then
                ' Tells the user no SQL Server was found, suggests restarting the computer, and
                ' otherwise points to support.
                MsgBox("Ingen SQL Server kunde hittas av programmet och det går inte att skapa någon databas. Prova att starta om datorn om du nyss installerat BelvoDex." & vbCrLf & vbCrLf & "Fungerar det inte efter omstart av datorn finns det troligen ett rättighetsproblem med din version av Windows. Kontakta då telefonsupporten så hjälper dem dig snabbt och enkelt.", MsgBoxStyle.Information, "SQL Server kunde inte hittas")
            End If

            ' The form starts with the admin panel hidden and the normal panel on top. The flag is
            ' cleared last, so none of the assignments above saved anything.
            AdminUltraGroupBox.Visible = False
            With UltraGroupBox1
                .Visible = True
                .BringToFront()
            End With
            myIsInitializing = False

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' The user name and password boxes are usable only with SQL authentication.
    ''' UserNameTextBox_Leave also handles these events.
    ''' </summary>
    Private Sub ConnectionAuthenticateRadioButton_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles IntegratedRadioButton.CheckedChanged, AuthenticateSQLRadioButton.CheckedChanged
        Try
            Me.UserNameTextBox.Enabled = Me.AuthenticateSQLRadioButton.Checked
            Me.PasswordTextBox.Enabled = Me.AuthenticateSQLRadioButton.Checked
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Opens and immediately closes a connection to master with a one-second timeout. Only
    ''' SqlException is shown to the user; other exceptions leave the handler after Finally restores
    ''' the cursor.
    ''' </summary>
    Private Sub ConnectionTestButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TestConnectionButton.Click
        Try
            Me.Cursor = Cursors.WaitCursor

            Dim myTestConnection As New SqlClient.SqlConnection
            Try

                With myTestConnection
                    ' The base string already ends with ";", so the extra parts can be appended
                    ' directly.
                    .ConnectionString = ConnectionGetConnectionString() & "Initial Catalog=master;Connection Timeout=1;"
                    .Open()
                    .Close()
                End With

                MsgBox("Anslutning mot servern lyckades!", MsgBoxStyle.Information, "Databasanslutning")
            Catch exSqlServer As SqlException
                MsgBox(exSqlServer.Message, MsgBoxStyle.Critical, "Databasanslutning")

            End Try
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub
    Private Sub DatabasePathButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles DatabasePathButton.Click
        Try
            Dim fbBrowser As New System.Windows.Forms.FolderBrowserDialog
            With fbBrowser
                .Description = "Välj mapp som du vill spara databasen i."
                ' The browser starts at the current path. Cancel leaves the box unchanged, while
                ' OK changes the text and so fires the save in UserNameTextBox_Leave.
                .SelectedPath = DatabasePathTextBox.Text
                .ShowNewFolderButton = True
                If .ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                    DatabasePathTextBox.Text = .SelectedPath
                End If
            End With

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Private Sub PasswordCharCheckBox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles PasswordCharCheckBox.CheckedChanged
        ' The empty string converts to the null character, which makes the box show plain text.
        PasswordTextBox.PasswordChar = IIf(PasswordCharCheckBox.Checked, "", "*")
    End Sub

    Private Function ConnectionGetConnectionString() As String
        ' For example, server "PC\SQLEXPRESS" with integrated security gives "Data
        ' Source=PC\SQLEXPRESS;Integrated Security=True;". With SQL authentication, the user name
        ' and password are appended as typed.
        Return "Data Source=" & ServerNameComboBox.Text & ";" & IIf(IntegratedRadioButton.Checked, "Integrated Security=True;", "Persist Security Info=True;User ID=" & UserNameTextBox.Text & ";Password=" & PasswordTextBox.Text & ";")
    End Function

    ''' <summary>
    ''' Toggles between the normal panel and the admin panel. Hidden panels are also moved
    ''' off-screen to (-1000, -1000). The admin panel opens directly unless a stored admin password
    ''' exists and the unlock box does not match it; in that case the unlock panel is shown first.
    ''' </summary>
    Private Sub ConnectionPictureBox_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ConnectionPictureBox.Click
        Try
            If AdminUltraGroupBox.Visible Then
                With AdminUltraGroupBox
                    .Visible = False
                    .Location = New Point(-1000, -1000)
                End With
                With UnlockUltraGroupBox
                    .Visible = False
                    .Location = New Point(-1000, -1000)
                End With
                UltraGroupBox1.Visible = True
                ' Reapplies the locks, since the admin may have just changed them.
                SetControlsEnabled()

            Else
                Dim key As RegistryKey = OpenRegistrySubKey(RegistryHive.LocalMachine, "Software\BelvoDex", False)

                If key IsNot Nothing Then
                    UltraGroupBox1.Visible = False
                    ' And evaluates both sides, so the stored value is read even when it decides
                    ' nothing.
                    If key.GetValue("SqlAdminPassword", "").ToString.Length > 0 And UnlockPasswordTextBox.Text <> AdminPasswordTextBox.Text Then
                        'ska fråga om password för att låsa upp
                        With UnlockUltraGroupBox
                            .Visible = True
                            .Location = UltraGroupBox1.Location
                            .BringToFront()
                        End With
                        AdminUltraGroupBox.Visible = False
                    Else
                        'inget password som är ifyllt eller passwordet ar uppllåst skippa password
                        With AdminUltraGroupBox
                            .Visible = True
                            .Location = UltraGroupBox1.Location
                            .BringToFront()
                        End With
                    End If
                Else
                    ' Shown when the machine key cannot be opened; the text says administrator
                    ' rights are needed.
                    MsgBox("För att ändra inställningar krävs att du är administratör på den här datorn!", MsgBoxStyle.Critical, "Inställningar kan inte visas")

                End If

            End If

        Catch ex As Exception
        End Try
    End Sub

    Private Sub AdminPasswordCharCheckBox_CheckedChanged(sender As Object, e As EventArgs) Handles AdminPasswordCharCheckBox.CheckedChanged
        Try
            AdminPasswordTextBox.PasswordChar = IIf(AdminPasswordCharCheckBox.Checked, "", "*")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Writes every setting, including the lock flags and the encrypted admin password, under the
    ''' machine key, creating the key if it is missing. Any failure shows a message saying
    ''' administrator rights are needed. The final call then closes the admin panel, because it is
    ''' visible, and reapplies the locks.
    ''' </summary>
    Private Sub SaveAdminSettingsButton_Click(sender As Object, e As EventArgs) Handles SaveAdminSettingsButton.Click
        Try
            Dim key As Microsoft.Win32.RegistryKey = OpenRegistrySubKey(Microsoft.Win32.RegistryHive.LocalMachine, "Software\BelvoDex", True)

            If key Is Nothing Then
                'OBS! Försöker göra en ny nyckel, "BelvoDex" i katalogen "HKEY_LOCAL_MACHINE\SOFTWARE"
                Dim RegistryRoot As Microsoft.Win32.RegistryKey = OpenRegistrySubKey(Microsoft.Win32.RegistryHive.LocalMachine, "Software", True)
                RegistryRoot.CreateSubKey("BelvoDex", RegistryKeyPermissionCheck.Default)
                key = OpenRegistrySubKey(Microsoft.Win32.RegistryHive.LocalMachine, "Software\BelvoDex", True)
            End If

            key.SetValue("SqlServername", ServerNameComboBox.Text, Microsoft.Win32.RegistryValueKind.String)
            key.SetValue("SqlUserName", UserNameTextBox.Text, Microsoft.Win32.RegistryValueKind.String)
            key.SetValue("SqlPassword", PasswordTextBox.Text, Microsoft.Win32.RegistryValueKind.String)
            ' The Boolean is stored as a DWord of 1 or 0. Load and SetControlsEnabled convert it
            ' back on reading.
            key.SetValue("SqlIntegratedSecurity", IntegratedRadioButton.Checked, Microsoft.Win32.RegistryValueKind.DWord)
            key.SetValue("SqlDatabasePath", DatabasePathTextBox.Text, Microsoft.Win32.RegistryValueKind.String)
            key.SetValue("SqlReadOnly", AdminSQLCheckBox.Checked, Microsoft.Win32.RegistryValueKind.DWord)
            key.SetValue("SqlDataReadOnly", AdminPathCheckBox.Checked, Microsoft.Win32.RegistryValueKind.DWord)
            key.SetValue("SqlAdminPassword", EncryptString128Bit(AdminPasswordTextBox.Text, "ENCRYPTION_KEY_PLACEHOLDER"), Microsoft.Win32.RegistryValueKind.String)

        Catch ex As Exception
            MsgBox("För att spara dessa inställningar krävs att du är administratör på den här datorn!", MsgBoxStyle.Critical, "Inställningar kan inte sparas")
        End Try

        ConnectionPictureBox_Click(sender, Nothing)
    End Sub

    ''' <summary>
    ''' After load, changing the admin password or either lock box copies the password into the
    ''' unlock box. Reopening the admin panel later therefore skips the unlock prompt, because the
    ''' check at 229 finds them equal.
    ''' </summary>
    Private Sub AdminPasswordTextBox_TextChanged(sender As Object, e As EventArgs) Handles AdminPasswordTextBox.TextChanged, AdminSQLCheckBox.CheckedChanged, AdminPathCheckBox.CheckedChanged
        If Not myIsInitializing Then
            UnlockPasswordTextBox.Text = AdminPasswordTextBox.Text
        End If

    End Sub

    ''' <summary>
    ''' Missing values default to False, meaning unlocked. If the key cannot be opened, the controls
    ''' keep their current states.
    ''' </summary>
    Private Sub SetControlsEnabled()

        Try
            Dim key As Microsoft.Win32.RegistryKey = OpenRegistrySubKey(Microsoft.Win32.RegistryHive.LocalMachine, "Software\BelvoDex", False)
            If key IsNot Nothing Then
                Dim AdminSQLReadOnly As Boolean = key.GetValue("SqlReadOnly", False)
                ServerNameComboBox.Enabled = Not AdminSQLReadOnly
                AuthenticateSQLRadioButton.Enabled = Not AdminSQLReadOnly
                IntegratedRadioButton.Enabled = Not AdminSQLReadOnly
                ' These boxes become read-only rather than disabled; their Enabled state is set by
                ' the authentication radio handler.
                PasswordTextBox.ReadOnly = AdminSQLReadOnly
                UserNameTextBox.ReadOnly = AdminSQLReadOnly
                TestConnectionButton.Enabled = Not AdminSQLReadOnly

                Dim AdminPathReadOnly As Boolean = key.GetValue("SqlDataReadOnly", False)
                DatabasePathTextBox.ReadOnly = AdminPathReadOnly
                DatabasePathButton.Enabled = Not AdminPathReadOnly
            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Saves the connection settings when the user or password box loses focus, on every change of
    ''' the path text, and on radio changes. A change to the server name alone is saved only when
    ''' one of these events follows. Nothing is written while loading.
    ''' </summary>
    Private Sub UserNameTextBox_Leave(sender As Object, e As System.EventArgs) Handles UserNameTextBox.Leave, PasswordTextBox.Leave, DatabasePathTextBox.TextChanged, AuthenticateSQLRadioButton.CheckedChanged, IntegratedRadioButton.CheckedChanged
        If Not myIsInitializing Then
            SetRegistryValue("SqlServername", ServerNameComboBox.Text)
            SetRegistryValue("SqlUserName", UserNameTextBox.Text)
            SetRegistryValue("SqlPassword", PasswordTextBox.Text)
            SetRegistryValue("SqlIntegratedSecurity", IntegratedRadioButton.Checked)
            SetRegistryValue("DatabasePath", DatabasePathTextBox.Text)
        End If
    End Sub

    ''' <summary>
    ''' Closes the unlock panel and returns to the normal panel without opening the admin panel.
    ''' </summary>
    Private Sub UnlockCancelButton_Click(sender As Object, e As EventArgs) Handles UnlockCancelButton.Click
        Try
            With UnlockUltraGroupBox
                .Visible = False
                .Location = New Point(-1000, -1000)
            End With

            UltraGroupBox1.Visible = True
        Catch ex As Exception

        End Try

    End Sub

    Private Sub UnlockCheckBox_CheckedChanged(sender As Object, e As EventArgs) Handles UnlockCheckBox.CheckedChanged
        Try
            UnlockPasswordTextBox.PasswordChar = IIf(UnlockCheckBox.Checked, "", "*")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Checked on every keystroke, so the admin panel opens as soon as the typed text equals the
    ''' decrypted admin password, with no button needed.
    ''' </summary>
    Private Sub UnlockPasswordTextBox_TextChanged(sender As Object, e As EventArgs) Handles UnlockPasswordTextBox.TextChanged
        Try
            If UnlockPasswordTextBox.Text = AdminPasswordTextBox.Text Then
                'Lösenordet stämmer lås upp
                With UnlockUltraGroupBox
                    .Visible = False
                    .Location = New Point(-1000, -1000)
                End With
                With AdminUltraGroupBox
                    .Visible = True
                    .Location = UltraGroupBox1.Location
                    .BringToFront()
                End With

            End If
        Catch ex As Exception

        End Try

    End Sub

End Class
