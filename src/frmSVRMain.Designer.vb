<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSVRMain
    Inherits System.Windows.Forms.Form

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

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblPort = New System.Windows.Forms.Label
        Me.nudPort = New System.Windows.Forms.NumericUpDown
        Me.lblMSGLevel = New System.Windows.Forms.Label
        Me.nudMSGLevel = New System.Windows.Forms.NumericUpDown
        Me.btnStart = New System.Windows.Forms.Button
        Me.btnStop = New System.Windows.Forms.Button
        Me.btnConnectNum = New System.Windows.Forms.Button
        Me.btnOpnSockNum = New System.Windows.Forms.Button
        Me.btnClsConnectAll = New System.Windows.Forms.Button
        Me.txtLog = New System.Windows.Forms.TextBox
        CType(Me.nudPort, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudMSGLevel, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblPort
        '
        Me.lblPort.Location = New System.Drawing.Point(12, 14)
        Me.lblPort.Name = "lblPort"
        Me.lblPort.Size = New System.Drawing.Size(40, 20)
        Me.lblPort.Text = "Port"
        '
        'nudPort
        '
        Me.nudPort.Location = New System.Drawing.Point(56, 12)
        Me.nudPort.Maximum = New Decimal(New Integer() {65535, 0, 0, 0})
        Me.nudPort.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudPort.Name = "nudPort"
        Me.nudPort.Size = New System.Drawing.Size(80, 20)
        Me.nudPort.Value = New Decimal(New Integer() {8080, 0, 0, 0})
        '
        'lblMSGLevel
        '
        Me.lblMSGLevel.Location = New System.Drawing.Point(152, 14)
        Me.lblMSGLevel.Name = "lblMSGLevel"
        Me.lblMSGLevel.Size = New System.Drawing.Size(64, 20)
        Me.lblMSGLevel.Text = "MSG Level"
        '
        'nudMSGLevel
        '
        Me.nudMSGLevel.Location = New System.Drawing.Point(220, 12)
        Me.nudMSGLevel.Maximum = New Decimal(New Integer() {99, 0, 0, 0})
        Me.nudMSGLevel.Name = "nudMSGLevel"
        Me.nudMSGLevel.Size = New System.Drawing.Size(50, 20)
        Me.nudMSGLevel.Value = New Decimal(New Integer() {60, 0, 0, 0})
        '
        'btnStart
        '
        Me.btnStart.Location = New System.Drawing.Point(12, 42)
        Me.btnStart.Name = "btnStart"
        Me.btnStart.Size = New System.Drawing.Size(90, 24)
        Me.btnStart.Text = "Start"
        '
        'btnStop
        '
        Me.btnStop.Location = New System.Drawing.Point(108, 42)
        Me.btnStop.Name = "btnStop"
        Me.btnStop.Size = New System.Drawing.Size(90, 24)
        Me.btnStop.Text = "Stop"
        '
        'btnConnectNum
        '
        Me.btnConnectNum.Location = New System.Drawing.Point(204, 42)
        Me.btnConnectNum.Name = "btnConnectNum"
        Me.btnConnectNum.Size = New System.Drawing.Size(90, 24)
        Me.btnConnectNum.Text = "Connect Num"
        '
        'btnOpnSockNum
        '
        Me.btnOpnSockNum.Location = New System.Drawing.Point(300, 42)
        Me.btnOpnSockNum.Name = "btnOpnSockNum"
        Me.btnOpnSockNum.Size = New System.Drawing.Size(90, 24)
        Me.btnOpnSockNum.Text = "Open Sockets"
        '
        'btnClsConnectAll
        '
        Me.btnClsConnectAll.Location = New System.Drawing.Point(396, 42)
        Me.btnClsConnectAll.Name = "btnClsConnectAll"
        Me.btnClsConnectAll.Size = New System.Drawing.Size(90, 24)
        Me.btnClsConnectAll.Text = "Close All"
        '
        'txtLog
        '
        Me.txtLog.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtLog.Location = New System.Drawing.Point(12, 74)
        Me.txtLog.Multiline = True
        Me.txtLog.Name = "txtLog"
        Me.txtLog.ReadOnly = True
        Me.txtLog.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtLog.Size = New System.Drawing.Size(600, 360)
        '
        'frmSVRMain
        '
        Me.ClientSize = New System.Drawing.Size(624, 446)
        Me.Controls.Add(Me.lblPort)
        Me.Controls.Add(Me.nudPort)
        Me.Controls.Add(Me.lblMSGLevel)
        Me.Controls.Add(Me.nudMSGLevel)
        Me.Controls.Add(Me.btnStart)
        Me.Controls.Add(Me.btnStop)
        Me.Controls.Add(Me.btnConnectNum)
        Me.Controls.Add(Me.btnOpnSockNum)
        Me.Controls.Add(Me.btnClsConnectAll)
        Me.Controls.Add(Me.txtLog)
        Me.Name = "frmSVRMain"
        Me.Text = "HTTP Dest Server"
        CType(Me.nudPort, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudMSGLevel, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblPort As System.Windows.Forms.Label
    Friend WithEvents nudPort As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblMSGLevel As System.Windows.Forms.Label
    Friend WithEvents nudMSGLevel As System.Windows.Forms.NumericUpDown
    Friend WithEvents btnStart As System.Windows.Forms.Button
    Friend WithEvents btnStop As System.Windows.Forms.Button
    Friend WithEvents btnConnectNum As System.Windows.Forms.Button
    Friend WithEvents btnOpnSockNum As System.Windows.Forms.Button
    Friend WithEvents btnClsConnectAll As System.Windows.Forms.Button
    Friend WithEvents txtLog As System.Windows.Forms.TextBox
End Class
