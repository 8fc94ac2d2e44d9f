<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.cboPorts = New System.Windows.Forms.ComboBox()
        Me.txtMsg = New System.Windows.Forms.TextBox()
        Me.btnSendData = New System.Windows.Forms.Button()
        Me.Frame1 = New System.Windows.Forms.GroupBox()
        Me.txtPortOpenLED = New System.Windows.Forms.TextBox()
        Me.txtRxLED = New System.Windows.Forms.TextBox()
        Me.txtTxLED = New System.Windows.Forms.TextBox()
        Me.txtDcdLED = New System.Windows.Forms.TextBox()
        Me.txtDsrLED = New System.Windows.Forms.TextBox()
        Me.txtCtsLED = New System.Windows.Forms.TextBox()
        Me.btnClosePort = New System.Windows.Forms.Button()
        Me.btnOpenPort = New System.Windows.Forms.Button()
        Me.SComm1 = New SCommLib.SComm()
        Me.txtHistory = New System.Windows.Forms.RichTextBox()
        Me.chkTxOnEnter = New System.Windows.Forms.CheckBox()
        Me.Frame1.SuspendLayout()
        Me.SuspendLayout()
        '
        'cboPorts
        '
        Me.cboPorts.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboPorts.FormattingEnabled = True
        Me.cboPorts.Location = New System.Drawing.Point(184, 10)
        Me.cboPorts.Name = "cboPorts"
        Me.cboPorts.Size = New System.Drawing.Size(269, 21)
        Me.cboPorts.TabIndex = 34
        '
        'txtMsg
        '
        Me.txtMsg.AcceptsReturn = True
        Me.txtMsg.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtMsg.BackColor = System.Drawing.SystemColors.Window
        Me.txtMsg.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtMsg.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtMsg.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtMsg.Location = New System.Drawing.Point(12, 311)
        Me.txtMsg.MaxLength = 0
        Me.txtMsg.Multiline = True
        Me.txtMsg.Name = "txtMsg"
        Me.txtMsg.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtMsg.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtMsg.Size = New System.Drawing.Size(441, 72)
        Me.txtMsg.TabIndex = 31
        Me.txtMsg.Text = "Enter text in this box to send"
        '
        'btnSendData
        '
        Me.btnSendData.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSendData.BackColor = System.Drawing.SystemColors.Control
        Me.btnSendData.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnSendData.Enabled = False
        Me.btnSendData.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSendData.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btnSendData.Location = New System.Drawing.Point(460, 352)
        Me.btnSendData.Name = "btnSendData"
        Me.btnSendData.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnSendData.Size = New System.Drawing.Size(118, 31)
        Me.btnSendData.TabIndex = 27
        Me.btnSendData.Text = "Send"
        Me.btnSendData.UseVisualStyleBackColor = False
        '
        'Frame1
        '
        Me.Frame1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Frame1.BackColor = System.Drawing.SystemColors.Control
        Me.Frame1.Controls.Add(Me.txtPortOpenLED)
        Me.Frame1.Controls.Add(Me.txtRxLED)
        Me.Frame1.Controls.Add(Me.txtTxLED)
        Me.Frame1.Controls.Add(Me.txtDcdLED)
        Me.Frame1.Controls.Add(Me.txtDsrLED)
        Me.Frame1.Controls.Add(Me.txtCtsLED)
        Me.Frame1.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Frame1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame1.Location = New System.Drawing.Point(460, 43)
        Me.Frame1.Name = "Frame1"
        Me.Frame1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame1.Size = New System.Drawing.Size(118, 193)
        Me.Frame1.TabIndex = 26
        Me.Frame1.TabStop = False
        '
        'txtPortOpenLED
        '
        Me.txtPortOpenLED.AcceptsReturn = True
        Me.txtPortOpenLED.BackColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.txtPortOpenLED.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtPortOpenLED.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtPortOpenLED.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtPortOpenLED.Location = New System.Drawing.Point(37, 19)
        Me.txtPortOpenLED.MaxLength = 0
        Me.txtPortOpenLED.Name = "txtPortOpenLED"
        Me.txtPortOpenLED.ReadOnly = True
        Me.txtPortOpenLED.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtPortOpenLED.Size = New System.Drawing.Size(49, 20)
        Me.txtPortOpenLED.TabIndex = 14
        Me.txtPortOpenLED.Text = "Port"
        Me.txtPortOpenLED.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtRxLED
        '
        Me.txtRxLED.AcceptsReturn = True
        Me.txtRxLED.BackColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.txtRxLED.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtRxLED.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtRxLED.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtRxLED.Location = New System.Drawing.Point(37, 75)
        Me.txtRxLED.MaxLength = 0
        Me.txtRxLED.Name = "txtRxLED"
        Me.txtRxLED.ReadOnly = True
        Me.txtRxLED.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtRxLED.Size = New System.Drawing.Size(49, 20)
        Me.txtRxLED.TabIndex = 13
        Me.txtRxLED.Text = "RxD"
        Me.txtRxLED.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtTxLED
        '
        Me.txtTxLED.AcceptsReturn = True
        Me.txtTxLED.BackColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.txtTxLED.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtTxLED.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtTxLED.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtTxLED.Location = New System.Drawing.Point(37, 51)
        Me.txtTxLED.MaxLength = 0
        Me.txtTxLED.Name = "txtTxLED"
        Me.txtTxLED.ReadOnly = True
        Me.txtTxLED.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtTxLED.Size = New System.Drawing.Size(49, 20)
        Me.txtTxLED.TabIndex = 12
        Me.txtTxLED.Text = "TxD"
        Me.txtTxLED.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtDcdLED
        '
        Me.txtDcdLED.AcceptsReturn = True
        Me.txtDcdLED.BackColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.txtDcdLED.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtDcdLED.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtDcdLED.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtDcdLED.Location = New System.Drawing.Point(37, 163)
        Me.txtDcdLED.MaxLength = 0
        Me.txtDcdLED.Name = "txtDcdLED"
        Me.txtDcdLED.ReadOnly = True
        Me.txtDcdLED.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtDcdLED.Size = New System.Drawing.Size(49, 20)
        Me.txtDcdLED.TabIndex = 8
        Me.txtDcdLED.Text = "DCD"
        Me.txtDcdLED.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtDsrLED
        '
        Me.txtDsrLED.AcceptsReturn = True
        Me.txtDsrLED.BackColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.txtDsrLED.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtDsrLED.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtDsrLED.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtDsrLED.Location = New System.Drawing.Point(37, 139)
        Me.txtDsrLED.MaxLength = 0
        Me.txtDsrLED.Name = "txtDsrLED"
        Me.txtDsrLED.ReadOnly = True
        Me.txtDsrLED.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtDsrLED.Size = New System.Drawing.Size(49, 20)
        Me.txtDsrLED.TabIndex = 7
        Me.txtDsrLED.Text = "DSR"
        Me.txtDsrLED.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtCtsLED
        '
        Me.txtCtsLED.AcceptsReturn = True
        Me.txtCtsLED.BackColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.txtCtsLED.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtCtsLED.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtCtsLED.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtCtsLED.Location = New System.Drawing.Point(37, 115)
        Me.txtCtsLED.MaxLength = 0
        Me.txtCtsLED.Name = "txtCtsLED"
        Me.txtCtsLED.ReadOnly = True
        Me.txtCtsLED.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtCtsLED.Size = New System.Drawing.Size(49, 20)
        Me.txtCtsLED.TabIndex = 6
        Me.txtCtsLED.Text = "CTS"
        Me.txtCtsLED.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'btnClosePort
        '
        Me.btnClosePort.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnClosePort.BackColor = System.Drawing.SystemColors.Control
        Me.btnClosePort.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnClosePort.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnClosePort.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btnClosePort.Location = New System.Drawing.Point(460, 389)
        Me.btnClosePort.Name = "btnClosePort"
        Me.btnClosePort.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnClosePort.Size = New System.Drawing.Size(118, 31)
        Me.btnClosePort.TabIndex = 22
        Me.btnClosePort.Text = "Close the Port"
        Me.btnClosePort.UseVisualStyleBackColor = False
        '
        'btnOpenPort
        '
        Me.btnOpenPort.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOpenPort.BackColor = System.Drawing.SystemColors.Control
        Me.btnOpenPort.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnOpenPort.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnOpenPort.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btnOpenPort.Location = New System.Drawing.Point(460, 5)
        Me.btnOpenPort.Name = "btnOpenPort"
        Me.btnOpenPort.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnOpenPort.Size = New System.Drawing.Size(118, 31)
        Me.btnOpenPort.TabIndex = 21
        Me.btnOpenPort.Text = "Open the Port"
        Me.btnOpenPort.UseVisualStyleBackColor = False
        '
        'SComm1
        '
        Me.SComm1.CommPort = CType(1, Short)
        Me.SComm1.DTREnable = True
        Me.SComm1.EOFChar = CType(26, Byte)
        Me.SComm1.EOFEnable = False
        Me.SComm1.Handshaking = SCommLib.HandshakeConstants.comNone
        Me.SComm1.InBufferSize = CType(4096, Short)
        Me.SComm1.InputLen = CType(0, Short)
        Me.SComm1.InputMode = SCommLib.InputModeConstants.comInputModeText
        Me.SComm1.NullDiscard = False
        Me.SComm1.OutBufferSize = CType(4096, Short)
        Me.SComm1.ParentForm = Me
        Me.SComm1.ParityReplace = "?"
        Me.SComm1.RThreshold = CType(0, Short)
        Me.SComm1.RTSEnable = True
        Me.SComm1.Settings = "9600,n,8,1"
        Me.SComm1.SThreshold = CType(0, Short)
        '
        'txtHistory
        '
        Me.txtHistory.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtHistory.Location = New System.Drawing.Point(12, 37)
        Me.txtHistory.Name = "txtHistory"
        Me.txtHistory.Size = New System.Drawing.Size(441, 267)
        Me.txtHistory.TabIndex = 35
        Me.txtHistory.Text = resources.GetString("txtHistory.Text")
        '
        'chkTxOnEnter
        '
        Me.chkTxOnEnter.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkTxOnEnter.AutoSize = True
        Me.chkTxOnEnter.Checked = True
        Me.chkTxOnEnter.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkTxOnEnter.Location = New System.Drawing.Point(464, 315)
        Me.chkTxOnEnter.Name = "chkTxOnEnter"
        Me.chkTxOnEnter.Size = New System.Drawing.Size(118, 17)
        Me.chkTxOnEnter.TabIndex = 36
        Me.chkTxOnEnter.Text = "Send on 'Enter' key"
        Me.chkTxOnEnter.UseVisualStyleBackColor = True
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(586, 432)
        Me.Controls.Add(Me.chkTxOnEnter)
        Me.Controls.Add(Me.txtHistory)
        Me.Controls.Add(Me.cboPorts)
        Me.Controls.Add(Me.txtMsg)
        Me.Controls.Add(Me.btnSendData)
        Me.Controls.Add(Me.Frame1)
        Me.Controls.Add(Me.btnClosePort)
        Me.Controls.Add(Me.btnOpenPort)
        Me.Name = "Form1"
        Me.Text = "Simple Chat Program"
        Me.Frame1.ResumeLayout(False)
        Me.Frame1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents cboPorts As System.Windows.Forms.ComboBox
    Public WithEvents txtMsg As System.Windows.Forms.TextBox
    Public WithEvents btnSendData As System.Windows.Forms.Button
    Public WithEvents Frame1 As System.Windows.Forms.GroupBox
    Public WithEvents txtPortOpenLED As System.Windows.Forms.TextBox
    Public WithEvents txtRxLED As System.Windows.Forms.TextBox
    Public WithEvents txtTxLED As System.Windows.Forms.TextBox
    Public WithEvents txtDcdLED As System.Windows.Forms.TextBox
    Public WithEvents txtDsrLED As System.Windows.Forms.TextBox
    Public WithEvents txtCtsLED As System.Windows.Forms.TextBox
    Public WithEvents btnClosePort As System.Windows.Forms.Button
    Public WithEvents btnOpenPort As System.Windows.Forms.Button
    Friend WithEvents SComm1 As SCommLib.SComm
    Friend WithEvents txtHistory As System.Windows.Forms.RichTextBox
    Friend WithEvents chkTxOnEnter As System.Windows.Forms.CheckBox
End Class
