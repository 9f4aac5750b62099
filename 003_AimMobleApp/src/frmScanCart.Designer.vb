<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmScanCart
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
        Me.mainMenu1 = New System.Windows.Forms.MainMenu()
        Me.MenuItem1 = New System.Windows.Forms.MenuItem()
        Me.MenuItem2 = New System.Windows.Forms.MenuItem()
        Me.lvParts = New System.Windows.Forms.ListView()
        Me.chPartNbr = New System.Windows.Forms.ColumnHeader()
        Me.chQty = New System.Windows.Forms.ColumnHeader()
        Me.lblTotalQty = New System.Windows.Forms.Label()
        Me.btnScan = New System.Windows.Forms.Button()
        Me.btnClear = New System.Windows.Forms.Button()
        Me.lblReaderStatus = New System.Windows.Forms.Label()
        Me.lblHostStatus = New System.Windows.Forms.Label()
        Me.tmrFlash = New System.Windows.Forms.Timer()
        Me.lblDupSN = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'mainMenu1
        '
        Me.mainMenu1.MenuItems.Add(Me.MenuItem1)
        Me.mainMenu1.MenuItems.Add(Me.MenuItem2)
        '
        'MenuItem1
        '
        Me.MenuItem1.Text = " "
        '
        'MenuItem2
        '
        Me.MenuItem2.Text = "Exit"
        '
        'lvParts
        '
        Me.lvParts.Columns.Add(Me.chPartNbr)
        Me.lvParts.Columns.Add(Me.chQty)
        Me.lvParts.Location = New System.Drawing.Point(3, 14)
        Me.lvParts.Name = "lvParts"
        Me.lvParts.Size = New System.Drawing.Size(445, 350)
        Me.lvParts.TabIndex = 0
        Me.lvParts.View = System.Windows.Forms.View.Details
        '
        'chPartNbr
        '
        Me.chPartNbr.Text = "Part Nbr"
        Me.chPartNbr.Width = 300
        '
        'chQty
        '
        Me.chQty.Text = "Quantity"
        Me.chQty.Width = 120
        '
        'lblTotalQty
        '
        Me.lblTotalQty.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.lblTotalQty.Location = New System.Drawing.Point(3, 367)
        Me.lblTotalQty.Name = "lblTotalQty"
        Me.lblTotalQty.Size = New System.Drawing.Size(335, 40)
        Me.lblTotalQty.Tag = "Total Part Count: {0}"
        Me.lblTotalQty.Text = "Total Part Count: 000"
        '
        'btnScan
        '
        Me.btnScan.Location = New System.Drawing.Point(3, 420)
        Me.btnScan.Name = "btnScan"
        Me.btnScan.Size = New System.Drawing.Size(194, 72)
        Me.btnScan.TabIndex = 2
        Me.btnScan.Tag = "{0} Scanning"
        Me.btnScan.Text = "Start Scanning"
        '
        'btnClear
        '
        Me.btnClear.Location = New System.Drawing.Point(274, 420)
        Me.btnClear.Name = "btnClear"
        Me.btnClear.Size = New System.Drawing.Size(174, 72)
        Me.btnClear.TabIndex = 3
        Me.btnClear.Tag = ""
        Me.btnClear.Text = "Clear Screen"
        '
        'lblReaderStatus
        '
        Me.lblReaderStatus.Location = New System.Drawing.Point(3, 495)
        Me.lblReaderStatus.Name = "lblReaderStatus"
        Me.lblReaderStatus.Size = New System.Drawing.Size(218, 36)
        Me.lblReaderStatus.Text = "<Reader Status>"
        Me.lblReaderStatus.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lblHostStatus
        '
        Me.lblHostStatus.Location = New System.Drawing.Point(274, 495)
        Me.lblHostStatus.Name = "lblHostStatus"
        Me.lblHostStatus.Size = New System.Drawing.Size(198, 36)
        Me.lblHostStatus.Text = "< Host Status >"
        Me.lblHostStatus.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.lblHostStatus.Visible = False
        '
        'tmrFlash
        '
        Me.tmrFlash.Interval = 500
        '
        'lblDupSN
        '
        Me.lblDupSN.BackColor = System.Drawing.Color.Red
        Me.lblDupSN.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.lblDupSN.Location = New System.Drawing.Point(344, 367)
        Me.lblDupSN.Name = "lblDupSN"
        Me.lblDupSN.Size = New System.Drawing.Size(104, 40)
        Me.lblDupSN.Text = "Dup SN"
        Me.lblDupSN.Visible = False
        '
        'frmScanCart
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(192.0!, 192.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(480, 536)
        Me.Controls.Add(Me.lblDupSN)
        Me.Controls.Add(Me.lblHostStatus)
        Me.Controls.Add(Me.lblReaderStatus)
        Me.Controls.Add(Me.btnClear)
        Me.Controls.Add(Me.btnScan)
        Me.Controls.Add(Me.lblTotalQty)
        Me.Controls.Add(Me.lvParts)
        Me.Location = New System.Drawing.Point(0, 52)
        Me.Menu = Me.mainMenu1
        Me.Name = "frmScanCart"
        Me.Text = "Cart / Pallet Scan"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem2 As System.Windows.Forms.MenuItem
    Friend WithEvents lvParts As System.Windows.Forms.ListView
    Friend WithEvents chPartNbr As System.Windows.Forms.ColumnHeader
    Friend WithEvents chQty As System.Windows.Forms.ColumnHeader
    Friend WithEvents lblTotalQty As System.Windows.Forms.Label
    Friend WithEvents btnScan As System.Windows.Forms.Button
    Friend WithEvents btnClear As System.Windows.Forms.Button
    Friend WithEvents lblReaderStatus As System.Windows.Forms.Label
    Friend WithEvents lblHostStatus As System.Windows.Forms.Label
    Friend WithEvents tmrFlash As System.Windows.Forms.Timer
    Friend WithEvents lblDupSN As System.Windows.Forms.Label
End Class
