Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents txtUserID As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtFileArchivio As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtPathAttach As System.Windows.Forms.TextBox
    Friend WithEvents cmdScarica As System.Windows.Forms.Button
    Friend WithEvents cmdCarica As System.Windows.Forms.Button

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.cmdScarica = New System.Windows.Forms.Button
        Me.cmdCarica = New System.Windows.Forms.Button
        Me.txtUserID = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.txtPassword = New System.Windows.Forms.TextBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.txtFileArchivio = New System.Windows.Forms.TextBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.txtPathAttach = New System.Windows.Forms.TextBox
        Me.SuspendLayout()
        '
        'cmdScarica
        '
        Me.cmdScarica.Location = New System.Drawing.Point(80, 144)
        Me.cmdScarica.Name = "cmdScarica"
        Me.cmdScarica.Size = New System.Drawing.Size(96, 32)
        Me.cmdScarica.TabIndex = 1
        Me.cmdScarica.Text = "Scarica Incarichi"
        '
        'cmdCarica
        '
        Me.cmdCarica.Location = New System.Drawing.Point(192, 144)
        Me.cmdCarica.Name = "cmdCarica"
        Me.cmdCarica.Size = New System.Drawing.Size(96, 32)
        Me.cmdCarica.TabIndex = 2
        Me.cmdCarica.Text = "Invia Perizie"
        '
        'txtUserID
        '
        Me.txtUserID.Location = New System.Drawing.Point(80, 16)
        Me.txtUserID.Name = "txtUserID"
        Me.txtUserID.Size = New System.Drawing.Size(112, 20)
        Me.txtUserID.TabIndex = 3
        Me.txtUserID.Text = ""
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(32, 24)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(43, 16)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "UserID:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(16, 48)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(57, 16)
        Me.Label2.TabIndex = 6
        Me.Label2.Text = "Password:"
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(80, 40)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.Size = New System.Drawing.Size(112, 20)
        Me.txtPassword.TabIndex = 5
        Me.txtPassword.Text = ""
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(8, 72)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(68, 16)
        Me.Label3.TabIndex = 8
        Me.Label3.Text = "File archivio:"
        '
        'txtFileArchivio
        '
        Me.txtFileArchivio.Location = New System.Drawing.Point(80, 64)
        Me.txtFileArchivio.Name = "txtFileArchivio"
        Me.txtFileArchivio.Size = New System.Drawing.Size(304, 20)
        Me.txtFileArchivio.TabIndex = 7
        Me.txtFileArchivio.Text = ""
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(8, 96)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(64, 16)
        Me.Label4.TabIndex = 10
        Me.Label4.Text = "Path attach:"
        '
        'txtPathAttach
        '
        Me.txtPathAttach.Location = New System.Drawing.Point(80, 88)
        Me.txtPathAttach.Name = "txtPathAttach"
        Me.txtPathAttach.Size = New System.Drawing.Size(304, 20)
        Me.txtPathAttach.TabIndex = 9
        Me.txtPathAttach.Text = ""
        '
        'Form1
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(400, 206)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.txtPathAttach)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.txtFileArchivio)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtUserID)
        Me.Controls.Add(Me.cmdCarica)
        Me.Controls.Add(Me.cmdScarica)
        Me.Name = "Form1"
        Me.Text = "WebServiceLorviro"
        Me.ResumeLayout(False)

    End Sub

End Class
