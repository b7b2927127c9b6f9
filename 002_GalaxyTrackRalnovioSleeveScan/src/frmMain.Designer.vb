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
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.lblRFIDStatus = New System.Windows.Forms.Label()
        Me.lblRFIDCoreStatus = New System.Windows.Forms.Label()
        Me.btnScan = New System.Windows.Forms.Button()
        Me.lblTagId = New System.Windows.Forms.Label()
        Me.cmsMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuOptions = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSep1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnMenu = New System.Windows.Forms.Button()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.picApexLogo = New System.Windows.Forms.PictureBox()
        Me.gcOrderView = New DevExpress.XtraGrid.GridControl()
        Me.gvOrderList = New DevExpress.XtraGrid.Views.Grid.GridView()
        Me.gcCustOrderNumber = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.gcPickListNumber = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.gcCustomerNumber = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.gcCustomer = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.gcItemNumber = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.gcItemDescription = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.gcScanDate = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.gcTagTID = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.gcEPCData = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.gcStationName = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.gcRFITMSEQ = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.gcRFPCKDTE = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.gcRFPCKQTY = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.gcRFUSERID = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.gcRFUPC = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.lblErrorStatus = New System.Windows.Forms.Label()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.TableLayoutPanel1.SuspendLayout()
        Me.cmsMenu.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picApexLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.gcOrderView, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.gvOrderList, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 6
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 29.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.lblRFIDStatus, 3, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.lblRFIDCoreStatus, 2, 0)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(1, 2)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(800, 41)
        Me.TableLayoutPanel1.TabIndex = 10
        '
        'lblRFIDStatus
        '
        Me.lblRFIDStatus.AutoSize = True
        Me.lblRFIDStatus.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblRFIDStatus.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblRFIDStatus.Font = New System.Drawing.Font("Microsoft Sans Serif", 18.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblRFIDStatus.Location = New System.Drawing.Point(452, 4)
        Me.lblRFIDStatus.Name = "lblRFIDStatus"
        Me.lblRFIDStatus.Size = New System.Drawing.Size(23, 32)
        Me.lblRFIDStatus.TabIndex = 15
        Me.lblRFIDStatus.Text = "*"
        Me.lblRFIDStatus.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblRFIDCoreStatus
        '
        Me.lblRFIDCoreStatus.AutoSize = True
        Me.lblRFIDCoreStatus.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblRFIDCoreStatus.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblRFIDCoreStatus.Font = New System.Drawing.Font("Microsoft Sans Serif", 18.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblRFIDCoreStatus.Location = New System.Drawing.Point(388, 4)
        Me.lblRFIDCoreStatus.Name = "lblRFIDCoreStatus"
        Me.lblRFIDCoreStatus.Size = New System.Drawing.Size(23, 32)
        Me.lblRFIDCoreStatus.TabIndex = 14
        Me.lblRFIDCoreStatus.Text = "*"
        Me.lblRFIDCoreStatus.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'btnScan
        '
        Me.btnScan.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnScan.Location = New System.Drawing.Point(585, 3)
        Me.btnScan.Name = "btnScan"
        Me.btnScan.Size = New System.Drawing.Size(204, 35)
        Me.btnScan.TabIndex = 7
        Me.btnScan.Text = "Scan Orders"
        Me.btnScan.UseVisualStyleBackColor = True
        '
        'lblTagId
        '
        Me.lblTagId.AutoSize = True
        Me.lblTagId.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTagId.Location = New System.Drawing.Point(713, 0)
        Me.lblTagId.Name = "lblTagId"
        Me.lblTagId.Size = New System.Drawing.Size(0, 25)
        Me.lblTagId.TabIndex = 4
        Me.lblTagId.Text = "Error Message"
        '
        'cmsMenu
        '
        Me.cmsMenu.Font = New System.Drawing.Font("Microsoft Sans Serif", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmsMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuOptions, Me.mnuSep1, Me.mnuExit})
        Me.cmsMenu.Name = "cmsMenu"
        Me.cmsMenu.Size = New System.Drawing.Size(187, 84)
        '
        'mnuOptions
        '
        Me.mnuOptions.Name = "mnuOptions"
        Me.mnuOptions.Size = New System.Drawing.Size(186, 36)
        Me.mnuOptions.Text = "Options..."
        '
        'mnuSep1
        '
        Me.mnuSep1.Name = "mnuSep1"
        Me.mnuSep1.Size = New System.Drawing.Size(183, 6)
        '
        'mnuExit
        '
        Me.mnuExit.Name = "mnuExit"
        Me.mnuExit.Size = New System.Drawing.Size(186, 36)
        Me.mnuExit.Text = "Exit"
        '
        'btnMenu
        '
        Me.btnMenu.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnMenu.BackColor = System.Drawing.Color.Transparent
        Me.btnMenu.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnMenu.Image = Global.GalaxyTrack.Ralnovio.SleeveScan.My.Resources.Resources.MenuIcon
        Me.btnMenu.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnMenu.Location = New System.Drawing.Point(519, 3)
        Me.btnMenu.Name = "btnMenu"
        Me.btnMenu.Padding = New System.Windows.Forms.Padding(1, 2, 1, 2)
        Me.btnMenu.Size = New System.Drawing.Size(60, 35)
        Me.btnMenu.TabIndex = 11
        Me.btnMenu.Text = "▼"
        Me.btnMenu.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnMenu.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnMenu.UseVisualStyleBackColor = True
        '
        'PictureBox1
        '
        Me.PictureBox1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.PictureBox1.Image = Global.GalaxyTrack.Ralnovio.SleeveScan.My.Resources.Resources.AppBanner
        Me.PictureBox1.Location = New System.Drawing.Point(2, 3)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Padding = New System.Windows.Forms.Padding(1)
        Me.PictureBox1.Size = New System.Drawing.Size(317, 37)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox1.TabIndex = 0
        Me.PictureBox1.TabStop = False
        '
        'picApexLogo
        '
        Me.picApexLogo.Image = Global.GalaxyTrack.Ralnovio.SleeveScan.My.Resources.Resources.CompanyLogo
        Me.picApexLogo.Location = New System.Drawing.Point(372, 0)
        Me.picApexLogo.Name = "picApexLogo"
        Me.picApexLogo.Size = New System.Drawing.Size(29, 41)
        Me.picApexLogo.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.picApexLogo.TabIndex = 9
        Me.picApexLogo.TabStop = False
        '
        'gcOrderView
        '
        Me.gcOrderView.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gcOrderView.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.gcOrderView.Location = New System.Drawing.Point(0, 50)
        Me.gcOrderView.MainView = Me.gvOrderList
        Me.gcOrderView.Name = "gcOrderView"
        Me.gcOrderView.Size = New System.Drawing.Size(800, 340)
        Me.gcOrderView.TabIndex = 14
        Me.gcOrderView.ViewCollection.AddRange(New DevExpress.XtraGrid.Views.Base.BaseView() {Me.gvOrderList})
        '
        'gvOrderList
        '
        Me.gvOrderList.Columns.AddRange(New DevExpress.XtraGrid.Columns.GridColumn() {Me.gcCustOrderNumber, Me.gcPickListNumber, Me.gcCustomerNumber, Me.gcCustomer, Me.gcItemNumber, Me.gcItemDescription, Me.gcScanDate, Me.gcTagTID, Me.gcEPCData, Me.gcStationName, Me.gcRFITMSEQ, Me.gcRFPCKDTE, Me.gcRFPCKQTY, Me.gcRFUSERID, Me.gcRFUPC})
        Me.gvOrderList.GridControl = Me.gcOrderView
        Me.gvOrderList.Name = "gvOrderList"
        Me.gvOrderList.OptionsBehavior.AllowAddRows = DevExpress.Utils.DefaultBoolean.[False]
        Me.gvOrderList.OptionsBehavior.AllowDeleteRows = DevExpress.Utils.DefaultBoolean.[False]
        Me.gvOrderList.OptionsBehavior.Editable = False
        Me.gvOrderList.OptionsCustomization.AllowGroup = False
        Me.gvOrderList.OptionsView.ShowGroupPanel = False
        Me.gvOrderList.SortInfo.AddRange(New DevExpress.XtraGrid.Columns.GridColumnSortInfo() {New DevExpress.XtraGrid.Columns.GridColumnSortInfo(Me.gcScanDate, DevExpress.Data.ColumnSortOrder.Descending)})
        '
        'gcCustOrderNumber
        '
        Me.gcCustOrderNumber.Caption = "Order Num"
        Me.gcCustOrderNumber.FieldName = "CustOrderNumber"
        Me.gcCustOrderNumber.Name = "gcCustOrderNumber"
        Me.gcCustOrderNumber.Visible = True
        Me.gcCustOrderNumber.VisibleIndex = 0
        '
        'gcPickListNumber
        '
        Me.gcPickListNumber.Caption = "Pick List"
        Me.gcPickListNumber.FieldName = "PickListNumber"
        Me.gcPickListNumber.Name = "gcPickListNumber"
        Me.gcPickListNumber.Visible = True
        Me.gcPickListNumber.VisibleIndex = 1
        '
        'gcCustomerNumber
        '
        Me.gcCustomerNumber.Caption = "Cust Num"
        Me.gcCustomerNumber.FieldName = "RFCUSNO"
        Me.gcCustomerNumber.Name = "gcCustomerNumber"
        Me.gcCustomerNumber.Visible = True
        Me.gcCustomerNumber.VisibleIndex = 2
        '
        'gcCustomer
        '
        Me.gcCustomer.Caption = "Customer"
        Me.gcCustomer.FieldName = "RFCUSNM"
        Me.gcCustomer.Name = "gcCustomer"
        Me.gcCustomer.Visible = True
        Me.gcCustomer.VisibleIndex = 3
        '
        'gcItemNumber
        '
        Me.gcItemNumber.Caption = "Item Num"
        Me.gcItemNumber.FieldName = "ItemNumber"
        Me.gcItemNumber.Name = "gcItemNumber"
        Me.gcItemNumber.Visible = True
        Me.gcItemNumber.VisibleIndex = 4
        '
        'gcItemDescription
        '
        Me.gcItemDescription.Caption = "Description"
        Me.gcItemDescription.FieldName = "ItemDescription"
        Me.gcItemDescription.Name = "gcItemDescription"
        Me.gcItemDescription.Visible = True
        Me.gcItemDescription.VisibleIndex = 5
        '
        'gcScanDate
        '
        Me.gcScanDate.Caption = "Scan Date"
        Me.gcScanDate.DisplayFormat.FormatString = "g"
        Me.gcScanDate.DisplayFormat.FormatType = DevExpress.Utils.FormatType.DateTime
        Me.gcScanDate.FieldName = "ScanDate"
        Me.gcScanDate.Name = "gcScanDate"
        Me.gcScanDate.UnboundType = DevExpress.Data.UnboundColumnType.DateTime
        Me.gcScanDate.Visible = True
        Me.gcScanDate.VisibleIndex = 6
        '
        'gcTagTID
        '
        Me.gcTagTID.Caption = "Tag TID"
        Me.gcTagTID.FieldName = "TagTID"
        Me.gcTagTID.Name = "gcTagTID"
        '
        'gcEPCData
        '
        Me.gcEPCData.Caption = "EPC Code"
        Me.gcEPCData.FieldName = "EPCData"
        Me.gcEPCData.Name = "gcEPCData"
        '
        'gcStationName
        '
        Me.gcStationName.Caption = "Station Name"
        Me.gcStationName.FieldName = "StationName"
        Me.gcStationName.Name = "gcStationName"
        '
        'gcRFITMSEQ
        '
        Me.gcRFITMSEQ.Caption = "RF ITMSEQ"
        Me.gcRFITMSEQ.FieldName = "RFITMSEQ"
        Me.gcRFITMSEQ.Name = "gcRFITMSEQ"
        '
        'gcRFPCKDTE
        '
        Me.gcRFPCKDTE.Caption = "RF PCKDTE"
        Me.gcRFPCKDTE.FieldName = "RFPCKDTE"
        Me.gcRFPCKDTE.Name = "gcRFPCKDTE"
        '
        'gcRFPCKQTY
        '
        Me.gcRFPCKQTY.Caption = "RF PCKQTY"
        Me.gcRFPCKQTY.FieldName = "RFPCKQTY"
        Me.gcRFPCKQTY.Name = "gcRFPCKQTY"
        '
        'gcRFUSERID
        '
        Me.gcRFUSERID.Caption = "RF USERID"
        Me.gcRFUSERID.FieldName = "RFUSERID"
        Me.gcRFUSERID.Name = "gcRFUSERID"
        '
        'gcRFUPC
        '
        Me.gcRFUPC.Caption = "RF UPC"
        Me.gcRFUPC.FieldName = "RFUPC"
        Me.gcRFUPC.Name = "gcRFUPC"
        '
        'lblErrorStatus
        '
        Me.lblErrorStatus.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblErrorStatus.Font = New System.Drawing.Font("Microsoft Sans Serif", 18.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblErrorStatus.ForeColor = System.Drawing.Color.Red
        Me.lblErrorStatus.Location = New System.Drawing.Point(151, 385)
        Me.lblErrorStatus.Name = "lblErrorStatus"
        Me.lblErrorStatus.Size = New System.Drawing.Size(169, 32)
        Me.lblErrorStatus.TabIndex = 16
        Me.lblErrorStatus.Text = "Error Message"
        Me.lblErrorStatus.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(800, 413)
        Me.Controls.Add(Me.lblErrorStatus)
        Me.Controls.Add(Me.gcOrderView)
        Me.Controls.Add(Me.btnMenu)
        Me.Controls.Add(Me.lblTagId)
        Me.Controls.Add(Me.btnScan)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.picApexLogo)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(816, 452)
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "SleeveScan"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.cmsMenu.ResumeLayout(False)
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picApexLogo, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.gcOrderView, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.gvOrderList, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents PictureBox1 As PictureBox
    Friend WithEvents picApexLogo As PictureBox
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents lblRFIDStatus As Label
    Friend WithEvents lblRFIDCoreStatus As Label
    Friend WithEvents btnScan As Button
    Friend WithEvents lblTagId As Label
    Friend WithEvents btnMenu As Button
    Friend WithEvents cmsMenu As ContextMenuStrip
    Friend WithEvents mnuOptions As ToolStripMenuItem
    Friend WithEvents mnuSep1 As ToolStripSeparator
    Friend WithEvents mnuExit As ToolStripMenuItem
    Friend WithEvents gcOrderView As DevExpress.XtraGrid.GridControl
    Friend WithEvents gvOrderList As DevExpress.XtraGrid.Views.Grid.GridView
    Friend WithEvents gcCustOrderNumber As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents gcPickListNumber As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents gcCustomerNumber As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents gcCustomer As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents gcItemNumber As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents gcItemDescription As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents gcScanDate As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents gcTagTID As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents gcEPCData As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents gcStationName As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents gcRFITMSEQ As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents gcRFPCKDTE As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents gcRFPCKQTY As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents gcRFUSERID As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents gcRFUPC As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents lblErrorStatus As Label
    Friend WithEvents ToolTip1 As ToolTip
End Class
