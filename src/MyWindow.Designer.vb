<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MyWindow
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MyWindow))
        Me.dlgSaveFile = New System.Windows.Forms.SaveFileDialog()
        Me.cboDatabase = New System.Windows.Forms.ComboBox()
        Me.txtUserName = New System.Windows.Forms.TextBox()
        Me.txtDatabase = New System.Windows.Forms.TextBox()
        Me.txtDBServer = New System.Windows.Forms.TextBox()
        Me.btnWindow = New System.Windows.Forms.Button()
        Me.chkWindow = New System.Windows.Forms.CheckBox()
        Me.lblPassword = New System.Windows.Forms.Label()
        Me.lblUserName = New System.Windows.Forms.Label()
        Me.lblDatabase = New System.Windows.Forms.Label()
        Me.lblDBServer = New System.Windows.Forms.Label()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.chkUserName = New System.Windows.Forms.CheckBox()
        Me.chkPassword = New System.Windows.Forms.CheckBox()
        Me.txtCodeFile = New System.Windows.Forms.TextBox()
        Me.lblCodeFile = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'cboDatabase
        '
        Me.cboDatabase.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboDatabase.FormattingEnabled = True
        Me.cboDatabase.Location = New System.Drawing.Point(90, 176)
        Me.cboDatabase.MaxDropDownItems = 20
        Me.cboDatabase.Name = "cboDatabase"
        Me.cboDatabase.Size = New System.Drawing.Size(214, 21)
        Me.cboDatabase.Sorted = True
        Me.cboDatabase.TabIndex = 3
        '
        'txtUserName
        '
        Me.txtUserName.Enabled = False
        Me.txtUserName.Location = New System.Drawing.Point(90, 110)
        Me.txtUserName.MaxLength = 100
        Me.txtUserName.Name = "txtUserName"
        Me.txtUserName.Size = New System.Drawing.Size(196, 20)
        Me.txtUserName.TabIndex = 1
        '
        'txtDatabase
        '
        Me.txtDatabase.Location = New System.Drawing.Point(90, 240)
        Me.txtDatabase.MaxLength = 100
        Me.txtDatabase.Name = "txtDatabase"
        Me.txtDatabase.Size = New System.Drawing.Size(214, 20)
        Me.txtDatabase.TabIndex = 9
        Me.txtDatabase.TabStop = False
        Me.txtDatabase.Visible = False
        '
        'txtDBServer
        '
        Me.txtDBServer.Location = New System.Drawing.Point(90, 60)
        Me.txtDBServer.MaxLength = 100
        Me.txtDBServer.Name = "txtDBServer"
        Me.txtDBServer.Size = New System.Drawing.Size(196, 20)
        Me.txtDBServer.TabIndex = 0
        '
        'btnWindow
        '
        Me.btnWindow.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(114, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.btnWindow.Location = New System.Drawing.Point(90, 210)
        Me.btnWindow.Name = "btnWindow"
        Me.btnWindow.Size = New System.Drawing.Size(214, 24)
        Me.btnWindow.TabIndex = 4
        Me.btnWindow.TabStop = False
        Me.btnWindow.Text = "Execute Tool SQL Code and Create Files"
        Me.btnWindow.UseVisualStyleBackColor = True
        '
        'chkWindow
        '
        Me.chkWindow.Checked = True
        Me.chkWindow.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkWindow.Location = New System.Drawing.Point(93, 88)
        Me.chkWindow.Name = "chkWindow"
        Me.chkWindow.Size = New System.Drawing.Size(192, 17)
        Me.chkWindow.TabIndex = 6
        Me.chkWindow.TabStop = False
        Me.chkWindow.Text = "Windows Authentication"
        Me.chkWindow.UseVisualStyleBackColor = True
        '
        'lblPassword
        '
        Me.lblPassword.Location = New System.Drawing.Point(26, 143)
        Me.lblPassword.Name = "lblPassword"
        Me.lblPassword.Size = New System.Drawing.Size(60, 13)
        Me.lblPassword.TabIndex = 12
        Me.lblPassword.Text = "Password:"
        Me.lblPassword.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblUserName
        '
        Me.lblUserName.Location = New System.Drawing.Point(26, 113)
        Me.lblUserName.Name = "lblUserName"
        Me.lblUserName.Size = New System.Drawing.Size(60, 13)
        Me.lblUserName.TabIndex = 11
        Me.lblUserName.Text = "Account:"
        Me.lblUserName.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblDatabase
        '
        Me.lblDatabase.Location = New System.Drawing.Point(26, 179)
        Me.lblDatabase.Name = "lblDatabase"
        Me.lblDatabase.Size = New System.Drawing.Size(60, 13)
        Me.lblDatabase.TabIndex = 13
        Me.lblDatabase.Text = "Database:"
        Me.lblDatabase.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblDBServer
        '
        Me.lblDBServer.Location = New System.Drawing.Point(26, 63)
        Me.lblDBServer.Name = "lblDBServer"
        Me.lblDBServer.Size = New System.Drawing.Size(60, 13)
        Me.lblDBServer.TabIndex = 10
        Me.lblDBServer.Text = "Server:"
        Me.lblDBServer.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'txtPassword
        '
        Me.txtPassword.Enabled = False
        Me.txtPassword.Location = New System.Drawing.Point(90, 140)
        Me.txtPassword.MaxLength = 100
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.Size = New System.Drawing.Size(196, 20)
        Me.txtPassword.TabIndex = 2
        Me.txtPassword.UseSystemPasswordChar = True
        '
        'chkUserName
        '
        Me.chkUserName.Location = New System.Drawing.Point(292, 112)
        Me.chkUserName.Name = "chkUserName"
        Me.chkUserName.Size = New System.Drawing.Size(17, 17)
        Me.chkUserName.TabIndex = 7
        Me.chkUserName.TabStop = False
        Me.chkUserName.UseVisualStyleBackColor = True
        '
        'chkPassword
        '
        Me.chkPassword.Location = New System.Drawing.Point(292, 142)
        Me.chkPassword.Name = "chkPassword"
        Me.chkPassword.Size = New System.Drawing.Size(17, 17)
        Me.chkPassword.TabIndex = 8
        Me.chkPassword.TabStop = False
        Me.chkPassword.UseVisualStyleBackColor = True
        '
        'txtCodeFile
        '
        Me.txtCodeFile.Location = New System.Drawing.Point(90, 30)
        Me.txtCodeFile.MaxLength = 100
        Me.txtCodeFile.Name = "txtCodeFile"
        Me.txtCodeFile.Size = New System.Drawing.Size(196, 20)
        Me.txtCodeFile.TabIndex = 5
        '
        'lblCodeFile
        '
        Me.lblCodeFile.Location = New System.Drawing.Point(26, 33)
        Me.lblCodeFile.Name = "lblCodeFile"
        Me.lblCodeFile.Size = New System.Drawing.Size(60, 13)
        Me.lblCodeFile.TabIndex = 14
        Me.lblCodeFile.Text = "Tool:"
        Me.lblCodeFile.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'MyWindow
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(340, 268)
        Me.Controls.Add(Me.txtCodeFile)
        Me.Controls.Add(Me.lblCodeFile)
        Me.Controls.Add(Me.chkPassword)
        Me.Controls.Add(Me.chkUserName)
        Me.Controls.Add(Me.cboDatabase)
        Me.Controls.Add(Me.txtUserName)
        Me.Controls.Add(Me.txtDatabase)
        Me.Controls.Add(Me.txtDBServer)
        Me.Controls.Add(Me.btnWindow)
        Me.Controls.Add(Me.chkWindow)
        Me.Controls.Add(Me.lblPassword)
        Me.Controls.Add(Me.lblUserName)
        Me.Controls.Add(Me.lblDatabase)
        Me.Controls.Add(Me.lblDBServer)
        Me.Controls.Add(Me.txtPassword)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.Name = "MyWindow"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "SQLFacts by Evbetro"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents dlgSaveFile As System.Windows.Forms.SaveFileDialog
    Friend WithEvents cboDatabase As System.Windows.Forms.ComboBox
    Friend WithEvents txtUserName As System.Windows.Forms.TextBox
    Friend WithEvents txtDatabase As System.Windows.Forms.TextBox
    Friend WithEvents txtDBServer As System.Windows.Forms.TextBox
    Friend WithEvents btnWindow As System.Windows.Forms.Button
    Friend WithEvents chkWindow As System.Windows.Forms.CheckBox
    Friend WithEvents lblPassword As System.Windows.Forms.Label
    Friend WithEvents lblUserName As System.Windows.Forms.Label
    Friend WithEvents lblDatabase As System.Windows.Forms.Label
    Friend WithEvents lblDBServer As System.Windows.Forms.Label
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents chkUserName As System.Windows.Forms.CheckBox
    Friend WithEvents chkPassword As System.Windows.Forms.CheckBox
    Friend WithEvents txtCodeFile As System.Windows.Forms.TextBox
    Friend WithEvents lblCodeFile As System.Windows.Forms.Label

End Class
