<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmStart
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lboxcodecs As System.Windows.Forms.ListView
    Friend WithEvents butAddCodec As System.Windows.Forms.Button
    Friend WithEvents butEditCodec As System.Windows.Forms.Button
    Friend WithEvents butRemoveCodec As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents LViewUsers As System.Windows.Forms.ListView
    Friend WithEvents butAddUser As System.Windows.Forms.Button
    Friend WithEvents butEditUser As System.Windows.Forms.Button
    Friend WithEvents butRemoveUser As System.Windows.Forms.Button
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtWebLocation As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtWebServPort As System.Windows.Forms.TextBox
    Friend WithEvents butSaveOptions As System.Windows.Forms.Button
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmStart))
        Me.Label1 = New System.Windows.Forms.Label
        Me.lboxcodecs = New System.Windows.Forms.ListView
        Me.butAddCodec = New System.Windows.Forms.Button
        Me.butEditCodec = New System.Windows.Forms.Button
        Me.butRemoveCodec = New System.Windows.Forms.Button
        Me.Label2 = New System.Windows.Forms.Label
        Me.LViewUsers = New System.Windows.Forms.ListView
        Me.butAddUser = New System.Windows.Forms.Button
        Me.butEditUser = New System.Windows.Forms.Button
        Me.butRemoveUser = New System.Windows.Forms.Button
        Me.Label3 = New System.Windows.Forms.Label
        Me.txtWebLocation = New System.Windows.Forms.TextBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.txtWebServPort = New System.Windows.Forms.TextBox
        Me.butSaveOptions = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.Black
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.White
        Me.Label1.Location = New System.Drawing.Point(8, 8)
        Me.Label1.Size = New System.Drawing.Size(200, 23)
        Me.Label1.Text = "Codecs:"
        Me.Label1.Name = "Label1"
        Me.Label1.TabIndex = 0
        '
        'lboxcodecs
        '
        Me.lboxcodecs.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lboxcodecs.FullRowSelect = True
        Me.lboxcodecs.HideSelection = False
        Me.lboxcodecs.MultiSelect = False
        Me.lboxcodecs.View = System.Windows.Forms.View.Details
        Me.lboxcodecs.Location = New System.Drawing.Point(8, 32)
        Me.lboxcodecs.Size = New System.Drawing.Size(560, 128)
        Me.lboxcodecs.Columns.Add("Codec Name", 120, System.Windows.Forms.HorizontalAlignment.Left)
        Me.lboxcodecs.Columns.Add("Codec Type", 90, System.Windows.Forms.HorizontalAlignment.Left)
        Me.lboxcodecs.Columns.Add("Connection", 90, System.Windows.Forms.HorizontalAlignment.Left)
        Me.lboxcodecs.Columns.Add("Port", 50, System.Windows.Forms.HorizontalAlignment.Left)
        Me.lboxcodecs.Columns.Add("Chain Index", 80, System.Windows.Forms.HorizontalAlignment.Left)
        Me.lboxcodecs.Columns.Add("Settings", 120, System.Windows.Forms.HorizontalAlignment.Left)
        Me.lboxcodecs.Name = "lboxcodecs"
        Me.lboxcodecs.TabIndex = 1
        '
        'butAddCodec
        '
        Me.butAddCodec.BackColor = System.Drawing.Color.Silver
        Me.butAddCodec.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.butAddCodec.Location = New System.Drawing.Point(8, 168)
        Me.butAddCodec.Size = New System.Drawing.Size(96, 32)
        Me.butAddCodec.Text = "Add Codec"
        Me.butAddCodec.Name = "butAddCodec"
        Me.butAddCodec.TabIndex = 2
        '
        'butEditCodec
        '
        Me.butEditCodec.BackColor = System.Drawing.Color.Silver
        Me.butEditCodec.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.butEditCodec.Location = New System.Drawing.Point(112, 168)
        Me.butEditCodec.Size = New System.Drawing.Size(96, 32)
        Me.butEditCodec.Text = "Edit Codec"
        Me.butEditCodec.Name = "butEditCodec"
        Me.butEditCodec.TabIndex = 3
        '
        'butRemoveCodec
        '
        Me.butRemoveCodec.BackColor = System.Drawing.Color.Silver
        Me.butRemoveCodec.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.butRemoveCodec.Location = New System.Drawing.Point(216, 168)
        Me.butRemoveCodec.Size = New System.Drawing.Size(112, 32)
        Me.butRemoveCodec.Text = "Remove Codec"
        Me.butRemoveCodec.Name = "butRemoveCodec"
        Me.butRemoveCodec.TabIndex = 4
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.Color.Black
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.Color.White
        Me.Label2.Location = New System.Drawing.Point(8, 208)
        Me.Label2.Size = New System.Drawing.Size(200, 23)
        Me.Label2.Text = "Users:"
        Me.Label2.Name = "Label2"
        Me.Label2.TabIndex = 5
        '
        'LViewUsers
        '
        Me.LViewUsers.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LViewUsers.FullRowSelect = True
        Me.LViewUsers.HideSelection = False
        Me.LViewUsers.MultiSelect = False
        Me.LViewUsers.View = System.Windows.Forms.View.Details
        Me.LViewUsers.Location = New System.Drawing.Point(8, 232)
        Me.LViewUsers.Size = New System.Drawing.Size(560, 128)
        Me.LViewUsers.Columns.Add("User Name", 200, System.Windows.Forms.HorizontalAlignment.Left)
        Me.LViewUsers.Columns.Add("Access Level", 180, System.Windows.Forms.HorizontalAlignment.Left)
        Me.LViewUsers.Columns.Add("Password", 170, System.Windows.Forms.HorizontalAlignment.Left)
        Me.LViewUsers.Name = "LViewUsers"
        Me.LViewUsers.TabIndex = 6
        '
        'butAddUser
        '
        Me.butAddUser.BackColor = System.Drawing.Color.Silver
        Me.butAddUser.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.butAddUser.Location = New System.Drawing.Point(8, 368)
        Me.butAddUser.Size = New System.Drawing.Size(96, 32)
        Me.butAddUser.Text = "Add User"
        Me.butAddUser.Name = "butAddUser"
        Me.butAddUser.TabIndex = 7
        '
        'butEditUser
        '
        Me.butEditUser.BackColor = System.Drawing.Color.Silver
        Me.butEditUser.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.butEditUser.Location = New System.Drawing.Point(112, 368)
        Me.butEditUser.Size = New System.Drawing.Size(96, 32)
        Me.butEditUser.Text = "Edit User"
        Me.butEditUser.Name = "butEditUser"
        Me.butEditUser.TabIndex = 8
        '
        'butRemoveUser
        '
        Me.butRemoveUser.BackColor = System.Drawing.Color.Silver
        Me.butRemoveUser.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.butRemoveUser.Location = New System.Drawing.Point(216, 368)
        Me.butRemoveUser.Size = New System.Drawing.Size(112, 32)
        Me.butRemoveUser.Text = "Remove User"
        Me.butRemoveUser.Name = "butRemoveUser"
        Me.butRemoveUser.TabIndex = 9
        '
        'Label3
        '
        Me.Label3.BackColor = System.Drawing.Color.Black
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.ForeColor = System.Drawing.Color.White
        Me.Label3.Location = New System.Drawing.Point(8, 416)
        Me.Label3.Size = New System.Drawing.Size(136, 23)
        Me.Label3.Text = "Web Page Folder:"
        Me.Label3.Name = "Label3"
        Me.Label3.TabIndex = 10
        '
        'txtWebLocation
        '
        Me.txtWebLocation.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtWebLocation.Location = New System.Drawing.Point(152, 416)
        Me.txtWebLocation.Size = New System.Drawing.Size(416, 20)
        Me.txtWebLocation.Text = ""
        Me.txtWebLocation.Name = "txtWebLocation"
        Me.txtWebLocation.TabIndex = 11
        '
        'Label4
        '
        Me.Label4.BackColor = System.Drawing.Color.Black
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.ForeColor = System.Drawing.Color.White
        Me.Label4.Location = New System.Drawing.Point(8, 448)
        Me.Label4.Size = New System.Drawing.Size(136, 23)
        Me.Label4.Text = "Web Server Port:"
        Me.Label4.Name = "Label4"
        Me.Label4.TabIndex = 12
        '
        'txtWebServPort
        '
        Me.txtWebServPort.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtWebServPort.Location = New System.Drawing.Point(152, 448)
        Me.txtWebServPort.Size = New System.Drawing.Size(64, 20)
        Me.txtWebServPort.Text = ""
        Me.txtWebServPort.Name = "txtWebServPort"
        Me.txtWebServPort.TabIndex = 13
        '
        'butSaveOptions
        '
        Me.butSaveOptions.BackColor = System.Drawing.Color.Silver
        Me.butSaveOptions.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.butSaveOptions.Location = New System.Drawing.Point(432, 440)
        Me.butSaveOptions.Size = New System.Drawing.Size(136, 32)
        Me.butSaveOptions.Text = "Save Web Options"
        Me.butSaveOptions.Name = "butSaveOptions"
        Me.butSaveOptions.TabIndex = 14
        '
        'frmStart
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.BackColor = System.Drawing.Color.Black
        Me.ClientSize = New System.Drawing.Size(576, 488)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.Label1, Me.lboxcodecs, Me.butAddCodec, Me.butEditCodec, Me.butRemoveCodec, Me.Label2, Me.LViewUsers, Me.butAddUser, Me.butEditUser, Me.butRemoveUser, Me.Label3, Me.txtWebLocation, Me.Label4, Me.txtWebServPort, Me.butSaveOptions})
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmStart"
        Me.Text = "Codec Control"
        Me.ResumeLayout(False)

    End Sub

End Class
