<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents lblMessage As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtRoutingPartNbr As System.Windows.Forms.TextBox
    Friend WithEvents lblReaderStatus As System.Windows.Forms.Label
    Friend WithEvents lblHostStatus As System.Windows.Forms.Label
    Friend WithEvents tmrFlash As System.Windows.Forms.Timer
    Friend WithEvents btnWriteTag As System.Windows.Forms.Button
    Friend WithEvents txtMoldedPartNbr As System.Windows.Forms.TextBox
    Friend WithEvents lblMoldedPartNbr As System.Windows.Forms.Label
    Friend WithEvents btnReset As System.Windows.Forms.Button
    Friend WithEvents btnStartRFID As System.Windows.Forms.Button
    Friend WithEvents mnuExit As System.Windows.Forms.MenuItem
    Private WithEvents mainMenu1 As System.Windows.Forms.MainMenu
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblMessage = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.txtRoutingPartNbr = New System.Windows.Forms.TextBox
        Me.lblReaderStatus = New System.Windows.Forms.Label
        Me.lblHostStatus = New System.Windows.Forms.Label
        Me.tmrFlash = New System.Windows.Forms.Timer
        Me.btnWriteTag = New System.Windows.Forms.Button
        Me.txtMoldedPartNbr = New System.Windows.Forms.TextBox
        Me.lblMoldedPartNbr = New System.Windows.Forms.Label
        Me.btnReset = New System.Windows.Forms.Button
        Me.btnStartRFID = New System.Windows.Forms.Button
        Me.mnuExit = New System.Windows.Forms.MenuItem
        Me.mainMenu1 = New System.Windows.Forms.MainMenu
        Me.SuspendLayout()
        '
        'lblMessage
        '
        Me.lblMessage.BackColor = System.Drawing.Color.Wheat
        Me.lblMessage.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.lblMessage.Location = New System.Drawing.Point(0, 443)
        Me.lblMessage.Name = "lblMessage"
        Me.lblMessage.Size = New System.Drawing.Size(477, 57)
        Me.lblMessage.Text = "< Scan Operation PN >"
        Me.lblMessage.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.Label1.Location = New System.Drawing.Point(108, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(234, 40)
        Me.Label1.Text = "Operation PN"
        '
        'txtRoutingPartNbr
        '
        Me.txtRoutingPartNbr.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.txtRoutingPartNbr.Location = New System.Drawing.Point(83, 43)
        Me.txtRoutingPartNbr.Name = "txtRoutingPartNbr"
        Me.txtRoutingPartNbr.Size = New System.Drawing.Size(269, 51)
        Me.txtRoutingPartNbr.TabIndex = 2
        '
        'lblReaderStatus
        '
        Me.lblReaderStatus.Location = New System.Drawing.Point(0, 500)
        Me.lblReaderStatus.Name = "lblReaderStatus"
        Me.lblReaderStatus.Size = New System.Drawing.Size(218, 36)
        Me.lblReaderStatus.Text = "<Reader Status>"
        Me.lblReaderStatus.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lblHostStatus
        '
        Me.lblHostStatus.Location = New System.Drawing.Point(288, 500)
        Me.lblHostStatus.Name = "lblHostStatus"
        Me.lblHostStatus.Size = New System.Drawing.Size(189, 36)
        Me.lblHostStatus.Text = "< Host Status >"
        Me.lblHostStatus.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'tmrFlash
        '
        Me.tmrFlash.Interval = 500
        '
        'btnWriteTag
        '
        Me.btnWriteTag.Location = New System.Drawing.Point(83, 249)
        Me.btnWriteTag.Name = "btnWriteTag"
        Me.btnWriteTag.Size = New System.Drawing.Size(269, 83)
        Me.btnWriteTag.TabIndex = 5
        Me.btnWriteTag.Text = "Write Tag"
        '
        'txtMoldedPartNbr
        '
        Me.txtMoldedPartNbr.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.txtMoldedPartNbr.Location = New System.Drawing.Point(83, 164)
        Me.txtMoldedPartNbr.Name = "txtMoldedPartNbr"
        Me.txtMoldedPartNbr.Size = New System.Drawing.Size(269, 51)
        Me.txtMoldedPartNbr.TabIndex = 6
        '
        'lblMoldedPartNbr
        '
        Me.lblMoldedPartNbr.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.lblMoldedPartNbr.Location = New System.Drawing.Point(66, 121)
        Me.lblMoldedPartNbr.Name = "lblMoldedPartNbr"
        Me.lblMoldedPartNbr.Size = New System.Drawing.Size(311, 40)
        Me.lblMoldedPartNbr.Text = "Part Number on Tag"
        '
        'btnReset
        '
        Me.btnReset.Location = New System.Drawing.Point(294, 357)
        Me.btnReset.Name = "btnReset"
        Me.btnReset.Size = New System.Drawing.Size(183, 83)
        Me.btnReset.TabIndex = 11
        Me.btnReset.Text = "Reset Screen"
        '
        'btnStartRFID
        '
        Me.btnStartRFID.Location = New System.Drawing.Point(3, 357)
        Me.btnStartRFID.Name = "btnStartRFID"
        Me.btnStartRFID.Size = New System.Drawing.Size(183, 83)
        Me.btnStartRFID.TabIndex = 12
        Me.btnStartRFID.Text = "Look for Tags"
        '
        'mnuExit
        '
        Me.mnuExit.Text = "Exit"
        '
        'mainMenu1
        '
        Me.mainMenu1.MenuItems.Add(Me.mnuExit)
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(192.0!, 192.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(480, 536)
        Me.ControlBox = False
        Me.Controls.Add(Me.btnStartRFID)
        Me.Controls.Add(Me.btnReset)
        Me.Controls.Add(Me.lblMoldedPartNbr)
        Me.Controls.Add(Me.txtMoldedPartNbr)
        Me.Controls.Add(Me.btnWriteTag)
        Me.Controls.Add(Me.lblHostStatus)
        Me.Controls.Add(Me.lblReaderStatus)
        Me.Controls.Add(Me.txtRoutingPartNbr)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.lblMessage)
        Me.Location = New System.Drawing.Point(0, 52)
        Me.Menu = Me.mainMenu1
        Me.Name = "frmMain"
        Me.Text = "Main"
        Me.ResumeLayout(False)

    End Sub

End Class
