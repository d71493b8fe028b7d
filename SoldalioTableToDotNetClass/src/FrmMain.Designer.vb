Partial Public Class FrmMain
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
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents BtnCancel As System.Windows.Forms.Button
    Friend WithEvents btnConnect As System.Windows.Forms.Button
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents sfdSave As System.Windows.Forms.SaveFileDialog
    Friend WithEvents txtConnect As System.Windows.Forms.ComboBox
    Friend WithEvents optVJS As System.Windows.Forms.RadioButton
    Friend WithEvents optJS As System.Windows.Forms.RadioButton
    Friend WithEvents optCS As System.Windows.Forms.RadioButton
    Friend WithEvents optVB As System.Windows.Forms.RadioButton
    Friend WithEvents ddTables As System.Windows.Forms.ListBox
    Friend WithEvents fb As System.Windows.Forms.FolderBrowserDialog
    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.ddTables = New System.Windows.Forms.ListBox
        Me.optVJS = New System.Windows.Forms.RadioButton
        Me.optJS = New System.Windows.Forms.RadioButton
        Me.txtConnect = New System.Windows.Forms.ComboBox
        Me.optCS = New System.Windows.Forms.RadioButton
        Me.optVB = New System.Windows.Forms.RadioButton
        Me.Label3 = New System.Windows.Forms.Label
        Me.BtnCancel = New System.Windows.Forms.Button
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnConnect = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.sfdSave = New System.Windows.Forms.SaveFileDialog
        Me.fb = New System.Windows.Forms.FolderBrowserDialog
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.ddTables)
        Me.GroupBox1.Controls.Add(Me.optVJS)
        Me.GroupBox1.Controls.Add(Me.optJS)
        Me.GroupBox1.Controls.Add(Me.txtConnect)
        Me.GroupBox1.Controls.Add(Me.optCS)
        Me.GroupBox1.Controls.Add(Me.optVB)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.BtnCancel)
        Me.GroupBox1.Controls.Add(Me.btnOK)
        Me.GroupBox1.Controls.Add(Me.btnConnect)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Location = New System.Drawing.Point(8, 8)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(536, 312)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        '
        'ddTables
        '
        Me.ddTables.Location = New System.Drawing.Point(16, 136)
        Me.ddTables.Name = "ddTables"
        Me.ddTables.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.ddTables.Size = New System.Drawing.Size(504, 95)
        Me.ddTables.TabIndex = 21
        '
        'optVJS
        '
        Me.optVJS.Location = New System.Drawing.Point(208, 104)
        Me.optVJS.Name = "optVJS"
        Me.optVJS.Size = New System.Drawing.Size(120, 16)
        Me.optVJS.TabIndex = 20
        Me.optVJS.Text = "J#"
        '
        'optJS
        '
        Me.optJS.Location = New System.Drawing.Point(208, 88)
        Me.optJS.Name = "optJS"
        Me.optJS.Size = New System.Drawing.Size(120, 16)
        Me.optJS.TabIndex = 19
        Me.optJS.Text = "JScript"
        '
        'txtConnect
        '
        Me.txtConnect.Location = New System.Drawing.Point(16, 32)
        Me.txtConnect.Name = "txtConnect"
        Me.txtConnect.Size = New System.Drawing.Size(504, 21)
        Me.txtConnect.Sorted = True
        Me.txtConnect.TabIndex = 18
        '
        'optCS
        '
        Me.optCS.Checked = True
        Me.optCS.Location = New System.Drawing.Point(208, 56)
        Me.optCS.Name = "optCS"
        Me.optCS.Size = New System.Drawing.Size(120, 16)
        Me.optCS.TabIndex = 17
        Me.optCS.TabStop = True
        Me.optCS.Text = "C#"
        '
        'optVB
        '
        Me.optVB.Location = New System.Drawing.Point(208, 72)
        Me.optVB.Name = "optVB"
        Me.optVB.Size = New System.Drawing.Size(120, 16)
        Me.optVB.TabIndex = 16
        Me.optVB.Text = "VB"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(16, 112)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(100, 16)
        Me.Label3.TabIndex = 14
        Me.Label3.Text = "Table(s)"
        '
        'BtnCancel
        '
        Me.BtnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.BtnCancel.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.BtnCancel.Location = New System.Drawing.Point(288, 256)
        Me.BtnCancel.Name = "BtnCancel"
        Me.BtnCancel.TabIndex = 7
        Me.BtnCancel.Text = "Cancel"
        '
        'btnOK
        '
        Me.btnOK.Enabled = False
        Me.btnOK.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnOK.Location = New System.Drawing.Point(128, 256)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.TabIndex = 6
        Me.btnOK.Text = "Make Class"
        '
        'btnConnect
        '
        Me.btnConnect.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnConnect.Location = New System.Drawing.Point(16, 64)
        Me.btnConnect.Name = "btnConnect"
        Me.btnConnect.TabIndex = 2
        Me.btnConnect.Text = "Connect"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(16, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(224, 16)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Database connection string "
        '
        'sfdSave
        '
        Me.sfdSave.DefaultExt = "sql"
        Me.sfdSave.Filter = "C# files|*.cs|VB|*.vb|JScript|*.jse|J#|*.jsl"
        Me.sfdSave.Title = "Save"
        '
        'FrmMain
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me.BtnCancel
        Me.ClientSize = New System.Drawing.Size(560, 334)
        Me.Controls.Add(Me.GroupBox1)
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(568, 368)
        Me.MinimumSize = New System.Drawing.Size(568, 368)
        Me.Name = "FrmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Dot Net Class Builder"
        Me.GroupBox1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
