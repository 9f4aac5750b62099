<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDataBase
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    Private mainMenu1 As System.Windows.Forms.MainMenu

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.mainMenu1 = New System.Windows.Forms.MainMenu
        Me.mnuOK = New System.Windows.Forms.MenuItem
        Me.mnuCancel = New System.Windows.Forms.MenuItem
        Me.Label3 = New System.Windows.Forms.Label
        Me.txtSQLConnectionString = New System.Windows.Forms.TextBox
        Me.btnTest = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'mainMenu1
        '
        Me.mainMenu1.MenuItems.Add(Me.mnuOK)
        Me.mainMenu1.MenuItems.Add(Me.mnuCancel)
        '
        'mnuOK
        '
        Me.mnuOK.Text = "OK"
        '
        'mnuCancel
        '
        Me.mnuCancel.Text = "Cancel"
        '
        'Label3
        '
        Me.Label3.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.Label3.Location = New System.Drawing.Point(42, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(378, 40)
        Me.Label3.Text = "SQL Connection String"
        '
        'txtSQLConnectionString
        '
        Me.txtSQLConnectionString.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.txtSQLConnectionString.Location = New System.Drawing.Point(6, 46)
        Me.txtSQLConnectionString.Multiline = True
        Me.txtSQLConnectionString.Name = "txtSQLConnectionString"
        Me.txtSQLConnectionString.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtSQLConnectionString.Size = New System.Drawing.Size(468, 294)
        Me.txtSQLConnectionString.TabIndex = 10
        '
        'btnTest
        '
        Me.btnTest.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.btnTest.Location = New System.Drawing.Point(73, 379)
        Me.btnTest.Name = "btnTest"
        Me.btnTest.Size = New System.Drawing.Size(318, 84)
        Me.btnTest.TabIndex = 21
        Me.btnTest.Text = "Test Connection"
        '
        'frmDataBase
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(192.0!, 192.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(480, 536)
        Me.ControlBox = False
        Me.Controls.Add(Me.btnTest)
        Me.Controls.Add(Me.txtSQLConnectionString)
        Me.Controls.Add(Me.Label3)
        Me.Location = New System.Drawing.Point(0, 52)
        Me.Menu = Me.mainMenu1
        Me.Name = "frmDataBase"
        Me.Text = "DB Settings"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtSQLConnectionString As System.Windows.Forms.TextBox
    Friend WithEvents mnuOK As System.Windows.Forms.MenuItem
    Friend WithEvents mnuCancel As System.Windows.Forms.MenuItem
    Friend WithEvents btnTest As System.Windows.Forms.Button
End Class
