<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmOptions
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
        Me.lblReaderAddress = New System.Windows.Forms.Label()
        Me.txtReaderAddress = New System.Windows.Forms.TextBox()
        Me.lblReadPower = New System.Windows.Forms.Label()
        Me.numReadPower = New System.Windows.Forms.NumericUpDown()
        Me.lblCoreUrl = New System.Windows.Forms.Label()
        Me.txtCoreUrl = New System.Windows.Forms.TextBox()
        Me.lblMaxLogSize = New System.Windows.Forms.Label()
        Me.numMaxLogSize = New System.Windows.Forms.NumericUpDown()
        Me.chkDebugLogging = New System.Windows.Forms.CheckBox()
        Me.lblSerialNumber = New System.Windows.Forms.Label()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        CType(Me.numReadPower, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numMaxLogSize, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblReaderAddress
        '
        Me.lblReaderAddress.AutoSize = True
        Me.lblReaderAddress.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblReaderAddress.Location = New System.Drawing.Point(12, 16)
        Me.lblReaderAddress.Name = "lblReaderAddress"
        Me.lblReaderAddress.Size = New System.Drawing.Size(180, 25)
        Me.lblReaderAddress.TabIndex = 0
        Me.lblReaderAddress.Text = "Reader address"
        '
        'txtReaderAddress
        '
        Me.txtReaderAddress.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtReaderAddress.Location = New System.Drawing.Point(200, 12)
        Me.txtReaderAddress.Name = "txtReaderAddress"
        Me.txtReaderAddress.Size = New System.Drawing.Size(300, 30)
        Me.txtReaderAddress.TabIndex = 1
        '
        'lblReadPower
        '
        Me.lblReadPower.AutoSize = True
        Me.lblReadPower.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblReadPower.Location = New System.Drawing.Point(12, 60)
        Me.lblReadPower.Name = "lblReadPower"
        Me.lblReadPower.Size = New System.Drawing.Size(180, 25)
        Me.lblReadPower.TabIndex = 2
        Me.lblReadPower.Text = "Read power (dBm)"
        '
        'numReadPower
        '
        Me.numReadPower.DecimalPlaces = 1
        Me.numReadPower.Increment = New Decimal(New Integer() {5, 0, 0, 65536})
        Me.numReadPower.Maximum = New Decimal(New Integer() {40, 0, 0, 0})
        Me.numReadPower.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.numReadPower.Location = New System.Drawing.Point(200, 56)
        Me.numReadPower.Name = "numReadPower"
        Me.numReadPower.Size = New System.Drawing.Size(300, 30)
        Me.numReadPower.TabIndex = 3
        '
        'lblCoreUrl
        '
        Me.lblCoreUrl.AutoSize = True
        Me.lblCoreUrl.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCoreUrl.Location = New System.Drawing.Point(12, 104)
        Me.lblCoreUrl.Name = "lblCoreUrl"
        Me.lblCoreUrl.Size = New System.Drawing.Size(180, 25)
        Me.lblCoreUrl.TabIndex = 4
        Me.lblCoreUrl.Text = "Core endpoint"
        '
        'txtCoreUrl
        '
        Me.txtCoreUrl.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtCoreUrl.Location = New System.Drawing.Point(200, 100)
        Me.txtCoreUrl.Name = "txtCoreUrl"
        Me.txtCoreUrl.Size = New System.Drawing.Size(300, 30)
        Me.txtCoreUrl.TabIndex = 5
        '
        'lblMaxLogSize
        '
        Me.lblMaxLogSize.AutoSize = True
        Me.lblMaxLogSize.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMaxLogSize.Location = New System.Drawing.Point(12, 148)
        Me.lblMaxLogSize.Name = "lblMaxLogSize"
        Me.lblMaxLogSize.Size = New System.Drawing.Size(180, 25)
        Me.lblMaxLogSize.TabIndex = 6
        Me.lblMaxLogSize.Text = "Max log size"
        '
        'numMaxLogSize
        '
        Me.numMaxLogSize.Maximum = New Decimal(New Integer() {2147483647, 0, 0, 0})
        Me.numMaxLogSize.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.numMaxLogSize.Location = New System.Drawing.Point(200, 144)
        Me.numMaxLogSize.Name = "numMaxLogSize"
        Me.numMaxLogSize.Size = New System.Drawing.Size(300, 30)
        Me.numMaxLogSize.TabIndex = 7
        '
        'chkDebugLogging
        '
        Me.chkDebugLogging.AutoSize = True
        Me.chkDebugLogging.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkDebugLogging.Location = New System.Drawing.Point(200, 188)
        Me.chkDebugLogging.Name = "chkDebugLogging"
        Me.chkDebugLogging.Size = New System.Drawing.Size(200, 29)
        Me.chkDebugLogging.TabIndex = 8
        Me.chkDebugLogging.Text = "Debug logging"
        '
        'lblSerialNumber
        '
        Me.lblSerialNumber.AutoSize = True
        Me.lblSerialNumber.Location = New System.Drawing.Point(12, 232)
        Me.lblSerialNumber.Name = "lblSerialNumber"
        Me.lblSerialNumber.Size = New System.Drawing.Size(0, 20)
        Me.lblSerialNumber.TabIndex = 9
        '
        'btnOK
        '
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnOK.Location = New System.Drawing.Point(304, 264)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(95, 35)
        Me.btnOK.TabIndex = 10
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCancel.Location = New System.Drawing.Point(405, 264)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(95, 35)
        Me.btnCancel.TabIndex = 11
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'frmOptions
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(512, 313)
        Me.Controls.Add(Me.lblReaderAddress)
        Me.Controls.Add(Me.txtReaderAddress)
        Me.Controls.Add(Me.lblReadPower)
        Me.Controls.Add(Me.numReadPower)
        Me.Controls.Add(Me.lblCoreUrl)
        Me.Controls.Add(Me.txtCoreUrl)
        Me.Controls.Add(Me.lblMaxLogSize)
        Me.Controls.Add(Me.numMaxLogSize)
        Me.Controls.Add(Me.chkDebugLogging)
        Me.Controls.Add(Me.lblSerialNumber)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmOptions"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Options"
        CType(Me.numReadPower, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numMaxLogSize, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblReaderAddress As Label
    Friend WithEvents txtReaderAddress As TextBox
    Friend WithEvents lblReadPower As Label
    Friend WithEvents numReadPower As NumericUpDown
    Friend WithEvents lblCoreUrl As Label
    Friend WithEvents txtCoreUrl As TextBox
    Friend WithEvents lblMaxLogSize As Label
    Friend WithEvents numMaxLogSize As NumericUpDown
    Friend WithEvents chkDebugLogging As CheckBox
    Friend WithEvents lblSerialNumber As Label
    Friend WithEvents btnOK As Button
    Friend WithEvents btnCancel As Button
End Class
