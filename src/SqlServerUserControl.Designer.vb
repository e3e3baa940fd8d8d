<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SqlServerUserControl
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.PasswordCharCheckBox = New System.Windows.Forms.CheckBox()
        Me.PasswordTextBox = New System.Windows.Forms.TextBox()
        Me.ConnectionPasswordLabel = New System.Windows.Forms.Label()
        Me.TestConnectionButton = New System.Windows.Forms.Button()
        Me.ServerNameComboBox = New System.Windows.Forms.ComboBox()
        Me.ConnectionServerNameLabel = New System.Windows.Forms.Label()
        Me.UserNameTextBox = New System.Windows.Forms.TextBox()
        Me.ConnectionUserNameLabel = New System.Windows.Forms.Label()
        Me.AuthenticateSQLRadioButton = New System.Windows.Forms.RadioButton()
        Me.IntegratedRadioButton = New System.Windows.Forms.RadioButton()
        Me.DatabaseUltraGroupBox = New Infragistics.Win.Misc.UltraGroupBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.DatabasePathButton = New System.Windows.Forms.Button()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.DatabasePathTextBox = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.UltraGroupBox1 = New Infragistics.Win.Misc.UltraGroupBox()
        Me.ConnectionPictureBox = New System.Windows.Forms.PictureBox()
        Me.AdminUltraGroupBox = New Infragistics.Win.Misc.UltraGroupBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.AdminPathCheckBox = New System.Windows.Forms.CheckBox()
        Me.AdminSQLCheckBox = New System.Windows.Forms.CheckBox()
        Me.AdminPasswordCharCheckBox = New System.Windows.Forms.CheckBox()
        Me.AdminPasswordTextBox = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.UnlockUltraGroupBox = New Infragistics.Win.Misc.UltraGroupBox()
        Me.UnlockCancelButton = New System.Windows.Forms.Button()
        Me.UnlockCheckBox = New System.Windows.Forms.CheckBox()
        Me.UnlockPasswordTextBox = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.SaveAdminSettingsButton = New System.Windows.Forms.Button()
        CType(Me.DatabaseUltraGroupBox, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.DatabaseUltraGroupBox.SuspendLayout()
        CType(Me.UltraGroupBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.UltraGroupBox1.SuspendLayout()
        CType(Me.ConnectionPictureBox, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.AdminUltraGroupBox, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.AdminUltraGroupBox.SuspendLayout()
        CType(Me.UnlockUltraGroupBox, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.UnlockUltraGroupBox.SuspendLayout()
        Me.SuspendLayout()
        '
        'PasswordCharCheckBox
        '
        Me.PasswordCharCheckBox.AutoSize = True
        Me.PasswordCharCheckBox.Location = New System.Drawing.Point(232, 140)
        Me.PasswordCharCheckBox.Name = "PasswordCharCheckBox"
        Me.PasswordCharCheckBox.Size = New System.Drawing.Size(88, 17)
        Me.PasswordCharCheckBox.TabIndex = 31
        Me.PasswordCharCheckBox.Text = "Visa i klartext"
        Me.PasswordCharCheckBox.UseVisualStyleBackColor = True
        '
        'PasswordTextBox
        '
        Me.PasswordTextBox.Enabled = False
        Me.PasswordTextBox.Location = New System.Drawing.Point(129, 138)
        Me.PasswordTextBox.Name = "PasswordTextBox"
        Me.PasswordTextBox.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.PasswordTextBox.Size = New System.Drawing.Size(97, 20)
        Me.PasswordTextBox.TabIndex = 5
        '
        'ConnectionPasswordLabel
        '
        Me.ConnectionPasswordLabel.AutoSize = True
        Me.ConnectionPasswordLabel.Location = New System.Drawing.Point(36, 141)
        Me.ConnectionPasswordLabel.Name = "ConnectionPasswordLabel"
        Me.ConnectionPasswordLabel.Size = New System.Drawing.Size(54, 13)
        Me.ConnectionPasswordLabel.TabIndex = 4
        Me.ConnectionPasswordLabel.Text = "Lösenord:"
        '
        'TestConnectionButton
        '
        Me.TestConnectionButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TestConnectionButton.BackColor = System.Drawing.SystemColors.Control
        Me.TestConnectionButton.Location = New System.Drawing.Point(273, 64)
        Me.TestConnectionButton.Name = "TestConnectionButton"
        Me.TestConnectionButton.Size = New System.Drawing.Size(75, 23)
        Me.TestConnectionButton.TabIndex = 30
        Me.TestConnectionButton.Text = "&Testa..."
        Me.TestConnectionButton.UseVisualStyleBackColor = True
        '
        'ServerNameComboBox
        '
        Me.ServerNameComboBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ServerNameComboBox.FormattingEnabled = True
        Me.ServerNameComboBox.Location = New System.Drawing.Point(17, 36)
        Me.ServerNameComboBox.Name = "ServerNameComboBox"
        Me.ServerNameComboBox.Size = New System.Drawing.Size(331, 21)
        Me.ServerNameComboBox.TabIndex = 25
        '
        'ConnectionServerNameLabel
        '
        Me.ConnectionServerNameLabel.AutoSize = True
        Me.ConnectionServerNameLabel.Location = New System.Drawing.Point(17, 20)
        Me.ConnectionServerNameLabel.Name = "ConnectionServerNameLabel"
        Me.ConnectionServerNameLabel.Size = New System.Drawing.Size(41, 13)
        Me.ConnectionServerNameLabel.TabIndex = 24
        Me.ConnectionServerNameLabel.Text = "Server:"
        '
        'UserNameTextBox
        '
        Me.UserNameTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.UserNameTextBox.Enabled = False
        Me.UserNameTextBox.Location = New System.Drawing.Point(129, 112)
        Me.UserNameTextBox.Name = "UserNameTextBox"
        Me.UserNameTextBox.Size = New System.Drawing.Size(218, 20)
        Me.UserNameTextBox.TabIndex = 3
        '
        'ConnectionUserNameLabel
        '
        Me.ConnectionUserNameLabel.AutoSize = True
        Me.ConnectionUserNameLabel.Location = New System.Drawing.Point(36, 115)
        Me.ConnectionUserNameLabel.Name = "ConnectionUserNameLabel"
        Me.ConnectionUserNameLabel.Size = New System.Drawing.Size(82, 13)
        Me.ConnectionUserNameLabel.TabIndex = 2
        Me.ConnectionUserNameLabel.Text = "Användarnamn:"
        '
        'AuthenticateSQLRadioButton
        '
        Me.AuthenticateSQLRadioButton.AutoSize = True
        Me.AuthenticateSQLRadioButton.Location = New System.Drawing.Point(20, 88)
        Me.AuthenticateSQLRadioButton.Name = "AuthenticateSQLRadioButton"
        Me.AuthenticateSQLRadioButton.Size = New System.Drawing.Size(183, 17)
        Me.AuthenticateSQLRadioButton.TabIndex = 1
        Me.AuthenticateSQLRadioButton.Text = "Använd SQL Server-autentisering"
        Me.AuthenticateSQLRadioButton.UseVisualStyleBackColor = True
        '
        'IntegratedRadioButton
        '
        Me.IntegratedRadioButton.AutoSize = True
        Me.IntegratedRadioButton.Checked = True
        Me.IntegratedRadioButton.Location = New System.Drawing.Point(20, 64)
        Me.IntegratedRadioButton.Name = "IntegratedRadioButton"
        Me.IntegratedRadioButton.Size = New System.Drawing.Size(172, 17)
        Me.IntegratedRadioButton.TabIndex = 0
        Me.IntegratedRadioButton.TabStop = True
        Me.IntegratedRadioButton.Text = "Använd Windows-autentisering"
        Me.IntegratedRadioButton.UseVisualStyleBackColor = True
        '
        'DatabaseUltraGroupBox
        '
        Me.DatabaseUltraGroupBox.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DatabaseUltraGroupBox.Controls.Add(Me.Label8)
        Me.DatabaseUltraGroupBox.Controls.Add(Me.DatabasePathButton)
        Me.DatabaseUltraGroupBox.Controls.Add(Me.Label4)
        Me.DatabaseUltraGroupBox.Controls.Add(Me.DatabasePathTextBox)
        Me.DatabaseUltraGroupBox.Controls.Add(Me.Label3)
        Me.DatabaseUltraGroupBox.Location = New System.Drawing.Point(15, 199)
        Me.DatabaseUltraGroupBox.Name = "DatabaseUltraGroupBox"
        Me.DatabaseUltraGroupBox.Size = New System.Drawing.Size(508, 176)
        Me.DatabaseUltraGroupBox.TabIndex = 32
        Me.DatabaseUltraGroupBox.Text = "Databas"
        '
        'Label8
        '
        Me.Label8.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label8.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.Label8.Location = New System.Drawing.Point(18, 113)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(469, 55)
        Me.Label8.TabIndex = 13
        Me.Label8.Text = "Du kan inte spara databasen på en annan disk eller i nätverket. Databasen måste sp" & _
            "aras på en disk på samma dator som SQL Servern finns installerad på. UNC sökvägar" & _
            " stöds inte av SQL Servern."
        '
        'DatabasePathButton
        '
        Me.DatabasePathButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DatabasePathButton.Location = New System.Drawing.Point(414, 69)
        Me.DatabasePathButton.Name = "DatabasePathButton"
        Me.DatabasePathButton.Size = New System.Drawing.Size(75, 23)
        Me.DatabasePathButton.TabIndex = 5
        Me.DatabasePathButton.Text = "&Bläddra..."
        Me.DatabasePathButton.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.Label4.Location = New System.Drawing.Point(18, 68)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(387, 42)
        Me.Label4.TabIndex = 12
        Me.Label4.Text = "Tänk på att SQL Servern måste ha fullständiga rättigheter i den mapp du väljer fö" & _
            "r det användarkonto som SQL Server tjänsten (Nätverkstjänst) använder."
        '
        'DatabasePathTextBox
        '
        Me.DatabasePathTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DatabasePathTextBox.Location = New System.Drawing.Point(15, 42)
        Me.DatabasePathTextBox.Name = "DatabasePathTextBox"
        Me.DatabasePathTextBox.Size = New System.Drawing.Size(474, 20)
        Me.DatabasePathTextBox.TabIndex = 4
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(15, 26)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(125, 13)
        Me.Label3.TabIndex = 0
        Me.Label3.Text = "Spara databasen i mapp:"
        '
        'UltraGroupBox1
        '
        Me.UltraGroupBox1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.UltraGroupBox1.Controls.Add(Me.PasswordCharCheckBox)
        Me.UltraGroupBox1.Controls.Add(Me.AuthenticateSQLRadioButton)
        Me.UltraGroupBox1.Controls.Add(Me.PasswordTextBox)
        Me.UltraGroupBox1.Controls.Add(Me.IntegratedRadioButton)
        Me.UltraGroupBox1.Controls.Add(Me.ConnectionPasswordLabel)
        Me.UltraGroupBox1.Controls.Add(Me.ConnectionUserNameLabel)
        Me.UltraGroupBox1.Controls.Add(Me.TestConnectionButton)
        Me.UltraGroupBox1.Controls.Add(Me.UserNameTextBox)
        Me.UltraGroupBox1.Controls.Add(Me.ServerNameComboBox)
        Me.UltraGroupBox1.Controls.Add(Me.ConnectionServerNameLabel)
        Me.UltraGroupBox1.Location = New System.Drawing.Point(157, 15)
        Me.UltraGroupBox1.Name = "UltraGroupBox1"
        Me.UltraGroupBox1.Size = New System.Drawing.Size(366, 178)
        Me.UltraGroupBox1.TabIndex = 33
        Me.UltraGroupBox1.Text = "SQL Server"
        '
        'ConnectionPictureBox
        '
        Me.ConnectionPictureBox.Image = My.Resources.Resources.data_connection_sql2008
        Me.ConnectionPictureBox.Location = New System.Drawing.Point(15, 15)
        Me.ConnectionPictureBox.Name = "ConnectionPictureBox"
        Me.ConnectionPictureBox.Size = New System.Drawing.Size(128, 178)
        Me.ConnectionPictureBox.TabIndex = 2
        Me.ConnectionPictureBox.TabStop = False
        '
        'AdminUltraGroupBox
        '
        Me.AdminUltraGroupBox.Controls.Add(Me.SaveAdminSettingsButton)
        Me.AdminUltraGroupBox.Controls.Add(Me.Label5)
        Me.AdminUltraGroupBox.Controls.Add(Me.AdminPathCheckBox)
        Me.AdminUltraGroupBox.Controls.Add(Me.AdminSQLCheckBox)
        Me.AdminUltraGroupBox.Controls.Add(Me.AdminPasswordCharCheckBox)
        Me.AdminUltraGroupBox.Controls.Add(Me.AdminPasswordTextBox)
        Me.AdminUltraGroupBox.Controls.Add(Me.Label2)
        Me.AdminUltraGroupBox.Controls.Add(Me.Label1)
        Me.AdminUltraGroupBox.Location = New System.Drawing.Point(149, 15)
        Me.AdminUltraGroupBox.Name = "AdminUltraGroupBox"
        Me.AdminUltraGroupBox.Size = New System.Drawing.Size(366, 178)
        Me.AdminUltraGroupBox.TabIndex = 34
        Me.AdminUltraGroupBox.Text = "Lås av SQL inställningar"
        Me.AdminUltraGroupBox.Visible = False
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(16, 101)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(123, 13)
        Me.Label5.TabIndex = 35
        Me.Label5.Text = "Förhindra att användare:"
        '
        'AdminPathCheckBox
        '
        Me.AdminPathCheckBox.AutoSize = True
        Me.AdminPathCheckBox.Location = New System.Drawing.Point(19, 144)
        Me.AdminPathCheckBox.Name = "AdminPathCheckBox"
        Me.AdminPathCheckBox.Size = New System.Drawing.Size(193, 17)
        Me.AdminPathCheckBox.TabIndex = 34
        Me.AdminPathCheckBox.Text = "ändrar sökväg till databasens mapp"
        Me.AdminPathCheckBox.UseVisualStyleBackColor = True
        '
        'AdminSQLCheckBox
        '
        Me.AdminSQLCheckBox.AutoSize = True
        Me.AdminSQLCheckBox.Location = New System.Drawing.Point(19, 120)
        Me.AdminSQLCheckBox.Name = "AdminSQLCheckBox"
        Me.AdminSQLCheckBox.Size = New System.Drawing.Size(283, 17)
        Me.AdminSQLCheckBox.TabIndex = 33
        Me.AdminSQLCheckBox.Text = "ändrar inställningar för servernnamn och authentisering"
        Me.AdminSQLCheckBox.UseVisualStyleBackColor = True
        '
        'AdminPasswordCharCheckBox
        '
        Me.AdminPasswordCharCheckBox.AutoSize = True
        Me.AdminPasswordCharCheckBox.Location = New System.Drawing.Point(185, 69)
        Me.AdminPasswordCharCheckBox.Name = "AdminPasswordCharCheckBox"
        Me.AdminPasswordCharCheckBox.Size = New System.Drawing.Size(88, 17)
        Me.AdminPasswordCharCheckBox.TabIndex = 32
        Me.AdminPasswordCharCheckBox.Text = "Visa i klartext"
        Me.AdminPasswordCharCheckBox.UseVisualStyleBackColor = True
        '
        'AdminPasswordTextBox
        '
        Me.AdminPasswordTextBox.Location = New System.Drawing.Point(79, 67)
        Me.AdminPasswordTextBox.Name = "AdminPasswordTextBox"
        Me.AdminPasswordTextBox.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.AdminPasswordTextBox.Size = New System.Drawing.Size(100, 20)
        Me.AdminPasswordTextBox.TabIndex = 2
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(16, 70)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(54, 13)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Lösenord:"
        '
        'Label1
        '
        Me.Label1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label1.Location = New System.Drawing.Point(16, 25)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(339, 33)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Här kan du som administratör låsa SQL inställningarna så att användare inte kan ä" & _
            "ndra server eller var databaserna placeras."
        '
        'UnlockUltraGroupBox
        '
        Me.UnlockUltraGroupBox.Controls.Add(Me.UnlockCancelButton)
        Me.UnlockUltraGroupBox.Controls.Add(Me.UnlockCheckBox)
        Me.UnlockUltraGroupBox.Controls.Add(Me.UnlockPasswordTextBox)
        Me.UnlockUltraGroupBox.Controls.Add(Me.Label6)
        Me.UnlockUltraGroupBox.Controls.Add(Me.Label7)
        Me.UnlockUltraGroupBox.Location = New System.Drawing.Point(3, 146)
        Me.UnlockUltraGroupBox.Name = "UnlockUltraGroupBox"
        Me.UnlockUltraGroupBox.Size = New System.Drawing.Size(366, 178)
        Me.UnlockUltraGroupBox.TabIndex = 35
        Me.UnlockUltraGroupBox.Text = "Lås upp"
        Me.UnlockUltraGroupBox.Visible = False
        '
        'UnlockCancelButton
        '
        Me.UnlockCancelButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.UnlockCancelButton.Location = New System.Drawing.Point(278, 139)
        Me.UnlockCancelButton.Name = "UnlockCancelButton"
        Me.UnlockCancelButton.Size = New System.Drawing.Size(75, 23)
        Me.UnlockCancelButton.TabIndex = 37
        Me.UnlockCancelButton.Text = "Avbryt"
        Me.UnlockCancelButton.UseVisualStyleBackColor = True
        '
        'UnlockCheckBox
        '
        Me.UnlockCheckBox.AutoSize = True
        Me.UnlockCheckBox.Location = New System.Drawing.Point(183, 71)
        Me.UnlockCheckBox.Name = "UnlockCheckBox"
        Me.UnlockCheckBox.Size = New System.Drawing.Size(88, 17)
        Me.UnlockCheckBox.TabIndex = 36
        Me.UnlockCheckBox.Text = "Visa i klartext"
        Me.UnlockCheckBox.UseVisualStyleBackColor = True
        '
        'UnlockPasswordTextBox
        '
        Me.UnlockPasswordTextBox.Location = New System.Drawing.Point(77, 69)
        Me.UnlockPasswordTextBox.Name = "UnlockPasswordTextBox"
        Me.UnlockPasswordTextBox.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.UnlockPasswordTextBox.Size = New System.Drawing.Size(100, 20)
        Me.UnlockPasswordTextBox.TabIndex = 35
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(14, 72)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(54, 13)
        Me.Label6.TabIndex = 34
        Me.Label6.Text = "Lösenord:"
        '
        'Label7
        '
        Me.Label7.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label7.Location = New System.Drawing.Point(14, 27)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(339, 33)
        Me.Label7.TabIndex = 33
        Me.Label7.Text = "De här inställningarna är låsta av en administratör. Ange lösenord för administra" & _
            "tören för att låsa upp."
        '
        'SaveAdminSettingsButton
        '
        Me.SaveAdminSettingsButton.Location = New System.Drawing.Point(278, 143)
        Me.SaveAdminSettingsButton.Name = "SaveAdminSettingsButton"
        Me.SaveAdminSettingsButton.Size = New System.Drawing.Size(75, 23)
        Me.SaveAdminSettingsButton.TabIndex = 36
        Me.SaveAdminSettingsButton.Text = "&Spara"
        Me.SaveAdminSettingsButton.UseVisualStyleBackColor = True
        '
        'SqlServerUserControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.AdminUltraGroupBox)
        Me.Controls.Add(Me.UltraGroupBox1)
        Me.Controls.Add(Me.DatabaseUltraGroupBox)
        Me.Controls.Add(Me.UnlockUltraGroupBox)
        Me.Controls.Add(Me.ConnectionPictureBox)
        Me.Name = "SqlServerUserControl"
        Me.Size = New System.Drawing.Size(538, 389)
        CType(Me.DatabaseUltraGroupBox, System.ComponentModel.ISupportInitialize).EndInit()
        Me.DatabaseUltraGroupBox.ResumeLayout(False)
        Me.DatabaseUltraGroupBox.PerformLayout()
        CType(Me.UltraGroupBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.UltraGroupBox1.ResumeLayout(False)
        Me.UltraGroupBox1.PerformLayout()
        CType(Me.ConnectionPictureBox, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.AdminUltraGroupBox, System.ComponentModel.ISupportInitialize).EndInit()
        Me.AdminUltraGroupBox.ResumeLayout(False)
        Me.AdminUltraGroupBox.PerformLayout()
        CType(Me.UnlockUltraGroupBox, System.ComponentModel.ISupportInitialize).EndInit()
        Me.UnlockUltraGroupBox.ResumeLayout(False)
        Me.UnlockUltraGroupBox.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ConnectionPictureBox As System.Windows.Forms.PictureBox
    Friend WithEvents PasswordCharCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents ConnectionPasswordLabel As System.Windows.Forms.Label
    Friend WithEvents TestConnectionButton As System.Windows.Forms.Button
    Friend WithEvents ConnectionServerNameLabel As System.Windows.Forms.Label
    Friend WithEvents ConnectionUserNameLabel As System.Windows.Forms.Label
    Friend WithEvents DatabasePathButton As System.Windows.Forms.Button
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Public WithEvents PasswordTextBox As System.Windows.Forms.TextBox
    Public WithEvents ServerNameComboBox As System.Windows.Forms.ComboBox
    Public WithEvents UserNameTextBox As System.Windows.Forms.TextBox
    Public WithEvents DatabasePathTextBox As System.Windows.Forms.TextBox
    Public WithEvents AuthenticateSQLRadioButton As System.Windows.Forms.RadioButton
    Public WithEvents IntegratedRadioButton As System.Windows.Forms.RadioButton
    Public WithEvents DatabaseUltraGroupBox As Infragistics.Win.Misc.UltraGroupBox
    Public WithEvents UltraGroupBox1 As Infragistics.Win.Misc.UltraGroupBox
    Friend WithEvents AdminUltraGroupBox As Infragistics.Win.Misc.UltraGroupBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents AdminPathCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents AdminSQLCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents AdminPasswordCharCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents AdminPasswordTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents UnlockUltraGroupBox As Infragistics.Win.Misc.UltraGroupBox
    Friend WithEvents UnlockCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents UnlockPasswordTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents UnlockCancelButton As System.Windows.Forms.Button
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents SaveAdminSettingsButton As System.Windows.Forms.Button

End Class
