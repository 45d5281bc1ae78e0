<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.txtLog = New System.Windows.Forms.TextBox()
        Me.btnHoldFocus = New System.Windows.Forms.Button()
        Me.lblError = New System.Windows.Forms.Label()
        Me.lblDateTime = New System.Windows.Forms.Label()
        Me.pnlAlerts = New System.Windows.Forms.Panel()
        Me.pnlBearPawAndCompanyName = New System.Windows.Forms.Panel()
        Me.pnlTrackerEvolution = New System.Windows.Forms.Panel()
        Me.tmrError = New System.Windows.Forms.Timer(Me.components)
        Me.tmrClock = New System.Windows.Forms.Timer(Me.components)
        Me.tmrInUse = New System.Windows.Forms.Timer(Me.components)
        Me.tmrUpdate = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'txtLog
        '
        Me.txtLog.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtLog.Location = New System.Drawing.Point(19, 127)
        Me.txtLog.Multiline = True
        Me.txtLog.Name = "txtLog"
        Me.txtLog.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtLog.Size = New System.Drawing.Size(100, 20)
        Me.txtLog.TabIndex = 1127
        '
        'btnHoldFocus
        '
        Me.btnHoldFocus.Location = New System.Drawing.Point(19, 98)
        Me.btnHoldFocus.Name = "btnHoldFocus"
        Me.btnHoldFocus.Size = New System.Drawing.Size(75, 23)
        Me.btnHoldFocus.TabIndex = 1121
        Me.btnHoldFocus.Text = "Hold Focus"
        Me.btnHoldFocus.UseVisualStyleBackColor = True
        '
        'lblError
        '
        Me.lblError.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblError.BackColor = System.Drawing.Color.Red
        Me.lblError.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblError.ForeColor = System.Drawing.Color.White
        Me.lblError.Location = New System.Drawing.Point(475, 9)
        Me.lblError.Name = "lblError"
        Me.lblError.Size = New System.Drawing.Size(59, 23)
        Me.lblError.TabIndex = 1126
        Me.lblError.Text = "Error"
        Me.lblError.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblError.Visible = False
        '
        'lblDateTime
        '
        Me.lblDateTime.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblDateTime.BackColor = System.Drawing.Color.Transparent
        Me.lblDateTime.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDateTime.ForeColor = System.Drawing.Color.LawnGreen
        Me.lblDateTime.Location = New System.Drawing.Point(0, 316)
        Me.lblDateTime.Name = "lblDateTime"
        Me.lblDateTime.Size = New System.Drawing.Size(94, 35)
        Me.lblDateTime.TabIndex = 1125
        Me.lblDateTime.Text = "lblDateTime"
        Me.lblDateTime.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pnlAlerts
        '
        Me.pnlAlerts.BackColor = System.Drawing.Color.Transparent
        Me.pnlAlerts.BackgroundImage = CType(resources.GetObject("pnlAlerts.BackgroundImage"), System.Drawing.Image)
        Me.pnlAlerts.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.pnlAlerts.Location = New System.Drawing.Point(68, 60)
        Me.pnlAlerts.Name = "pnlAlerts"
        Me.pnlAlerts.Size = New System.Drawing.Size(315, 25)
        Me.pnlAlerts.TabIndex = 1124
        '
        'pnlBearPawAndCompanyName
        '
        Me.pnlBearPawAndCompanyName.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.pnlBearPawAndCompanyName.BackColor = System.Drawing.Color.Transparent
        Me.pnlBearPawAndCompanyName.BackgroundImage = CType(resources.GetObject("pnlBearPawAndCompanyName.BackgroundImage"), System.Drawing.Image)
        Me.pnlBearPawAndCompanyName.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.pnlBearPawAndCompanyName.Location = New System.Drawing.Point(194, 308)
        Me.pnlBearPawAndCompanyName.Name = "pnlBearPawAndCompanyName"
        Me.pnlBearPawAndCompanyName.Size = New System.Drawing.Size(166, 47)
        Me.pnlBearPawAndCompanyName.TabIndex = 1123
        '
        'pnlTrackerEvolution
        '
        Me.pnlTrackerEvolution.BackColor = System.Drawing.Color.Transparent
        Me.pnlTrackerEvolution.BackgroundImage = CType(resources.GetObject("pnlTrackerEvolution.BackgroundImage"), System.Drawing.Image)
        Me.pnlTrackerEvolution.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.pnlTrackerEvolution.Location = New System.Drawing.Point(0, 0)
        Me.pnlTrackerEvolution.Name = "pnlTrackerEvolution"
        Me.pnlTrackerEvolution.Size = New System.Drawing.Size(222, 65)
        Me.pnlTrackerEvolution.TabIndex = 1122
        '
        'tmrError
        '
        Me.tmrError.Enabled = True
        Me.tmrError.Interval = 500
        '
        'tmrClock
        '
        Me.tmrClock.Enabled = True
        Me.tmrClock.Interval = 500
        '
        'tmrInUse
        '
        Me.tmrInUse.Enabled = True
        Me.tmrInUse.Interval = 1000
        '
        'tmrUpdate
        '
        Me.tmrUpdate.Interval = 60000
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackgroundImage = CType(resources.GetObject("$this.BackgroundImage"), System.Drawing.Image)
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.ClientSize = New System.Drawing.Size(546, 355)
        Me.Controls.Add(Me.txtLog)
        Me.Controls.Add(Me.btnHoldFocus)
        Me.Controls.Add(Me.lblError)
        Me.Controls.Add(Me.lblDateTime)
        Me.Controls.Add(Me.pnlAlerts)
        Me.Controls.Add(Me.pnlBearPawAndCompanyName)
        Me.Controls.Add(Me.pnlTrackerEvolution)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmMain"
        Me.Text = "Tracker Automatic Access Database"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtLog As System.Windows.Forms.TextBox
    Friend WithEvents btnHoldFocus As System.Windows.Forms.Button
    Friend WithEvents lblError As System.Windows.Forms.Label
    Friend WithEvents lblDateTime As System.Windows.Forms.Label
    Friend WithEvents pnlAlerts As System.Windows.Forms.Panel
    Friend WithEvents pnlBearPawAndCompanyName As System.Windows.Forms.Panel
    Friend WithEvents pnlTrackerEvolution As System.Windows.Forms.Panel
    Friend WithEvents tmrError As System.Windows.Forms.Timer
    Friend WithEvents tmrClock As System.Windows.Forms.Timer
    Friend WithEvents tmrInUse As System.Windows.Forms.Timer
    Friend WithEvents tmrUpdate As System.Windows.Forms.Timer
End Class
