<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmEditValues
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmEditValues))
        Me.gpbEditValues = New System.Windows.Forms.GroupBox()
        Me.txbBaseAddress = New System.Windows.Forms.TextBox()
        Me.lblBaseAddress = New System.Windows.Forms.Label()
        Me.txbFunction = New System.Windows.Forms.TextBox()
        Me.lblFunctionCode = New System.Windows.Forms.Label()
        Me.btnApply = New System.Windows.Forms.Button()
        Me.btnSend = New System.Windows.Forms.Button()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.gpbValues = New System.Windows.Forms.GroupBox()
        Me.dgvEditValues = New System.Windows.Forms.DataGridView()
        Me.edit_Index = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.edit_Int16 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.edit_ASCII16 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.edit_Int32_BE = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.edit_Int32_LE = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.edit_IEEE32_BE = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.edit_IEEE32_LE = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.gpbEditValues.SuspendLayout()
        Me.gpbValues.SuspendLayout()
        CType(Me.dgvEditValues, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'gpbEditValues
        '
        Me.gpbEditValues.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gpbEditValues.Controls.Add(Me.txbBaseAddress)
        Me.gpbEditValues.Controls.Add(Me.lblBaseAddress)
        Me.gpbEditValues.Controls.Add(Me.txbFunction)
        Me.gpbEditValues.Controls.Add(Me.lblFunctionCode)
        Me.gpbEditValues.Controls.Add(Me.btnApply)
        Me.gpbEditValues.Controls.Add(Me.btnSend)
        Me.gpbEditValues.Controls.Add(Me.btnClose)
        Me.gpbEditValues.Controls.Add(Me.gpbValues)
        Me.gpbEditValues.Location = New System.Drawing.Point(12, 12)
        Me.gpbEditValues.Name = "gpbEditValues"
        Me.gpbEditValues.Size = New System.Drawing.Size(525, 340)
        Me.gpbEditValues.TabIndex = 0
        Me.gpbEditValues.TabStop = False
        Me.gpbEditValues.Text = "Edit values of request"
        '
        'txbBaseAddress
        '
        Me.txbBaseAddress.Location = New System.Drawing.Point(260, 22)
        Me.txbBaseAddress.Name = "txbBaseAddress"
        Me.txbBaseAddress.ReadOnly = True
        Me.txbBaseAddress.Size = New System.Drawing.Size(60, 20)
        Me.txbBaseAddress.TabIndex = 13
        Me.txbBaseAddress.Text = "txbBase"
        '
        'lblBaseAddress
        '
        Me.lblBaseAddress.AutoSize = True
        Me.lblBaseAddress.Location = New System.Drawing.Point(183, 25)
        Me.lblBaseAddress.Name = "lblBaseAddress"
        Me.lblBaseAddress.Size = New System.Drawing.Size(71, 13)
        Me.lblBaseAddress.TabIndex = 12
        Me.lblBaseAddress.Text = "Base address"
        '
        'txbFunction
        '
        Me.txbFunction.Location = New System.Drawing.Point(61, 22)
        Me.txbFunction.Name = "txbFunction"
        Me.txbFunction.ReadOnly = True
        Me.txbFunction.Size = New System.Drawing.Size(83, 20)
        Me.txbFunction.TabIndex = 11
        Me.txbFunction.Text = "txbFunction"
        '
        'lblFunctionCode
        '
        Me.lblFunctionCode.AutoSize = True
        Me.lblFunctionCode.Location = New System.Drawing.Point(7, 25)
        Me.lblFunctionCode.Name = "lblFunctionCode"
        Me.lblFunctionCode.Size = New System.Drawing.Size(48, 13)
        Me.lblFunctionCode.TabIndex = 10
        Me.lblFunctionCode.Text = "Function"
        '
        'btnApply
        '
        Me.btnApply.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnApply.Location = New System.Drawing.Point(279, 309)
        Me.btnApply.Name = "btnApply"
        Me.btnApply.Size = New System.Drawing.Size(75, 23)
        Me.btnApply.TabIndex = 9
        Me.btnApply.Text = "Apply"
        Me.btnApply.UseVisualStyleBackColor = True
        '
        'btnSend
        '
        Me.btnSend.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSend.Location = New System.Drawing.Point(360, 309)
        Me.btnSend.Name = "btnSend"
        Me.btnSend.Size = New System.Drawing.Size(75, 23)
        Me.btnSend.TabIndex = 8
        Me.btnSend.Text = "Send"
        Me.btnSend.UseVisualStyleBackColor = True
        '
        'btnClose
        '
        Me.btnClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnClose.Location = New System.Drawing.Point(441, 309)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(75, 23)
        Me.btnClose.TabIndex = 6
        Me.btnClose.Text = "Close"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'gpbValues
        '
        Me.gpbValues.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gpbValues.Controls.Add(Me.dgvEditValues)
        Me.gpbValues.Location = New System.Drawing.Point(7, 53)
        Me.gpbValues.Name = "gpbValues"
        Me.gpbValues.Size = New System.Drawing.Size(512, 250)
        Me.gpbValues.TabIndex = 5
        Me.gpbValues.TabStop = False
        Me.gpbValues.Text = "Values"
        '
        'dgvEditValues
        '
        Me.dgvEditValues.AllowUserToAddRows = False
        Me.dgvEditValues.AllowUserToDeleteRows = False
        Me.dgvEditValues.AllowUserToResizeRows = False
        Me.dgvEditValues.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvEditValues.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.edit_Index, Me.edit_Int16, Me.edit_ASCII16, Me.edit_Int32_BE, Me.edit_Int32_LE, Me.edit_IEEE32_BE, Me.edit_IEEE32_LE})
        Me.dgvEditValues.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvEditValues.Location = New System.Drawing.Point(3, 16)
        Me.dgvEditValues.MultiSelect = False
        Me.dgvEditValues.Name = "dgvEditValues"
        Me.dgvEditValues.RowHeadersVisible = False
        Me.dgvEditValues.Size = New System.Drawing.Size(506, 231)
        Me.dgvEditValues.TabIndex = 0
        '
        'edit_Index
        '
        Me.edit_Index.HeaderText = "Index"
        Me.edit_Index.Name = "edit_Index"
        Me.edit_Index.ReadOnly = True
        Me.edit_Index.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.edit_Index.Width = 40
        '
        'edit_Int16
        '
        Me.edit_Int16.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.edit_Int16.HeaderText = "Int 16"
        Me.edit_Int16.Name = "edit_Int16"
        Me.edit_Int16.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'edit_ASCII16
        '
        Me.edit_ASCII16.HeaderText = "ASCII 16"
        Me.edit_ASCII16.Name = "edit_ASCII16"
        Me.edit_ASCII16.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.edit_ASCII16.Width = 70
        '
        'edit_Int32_BE
        '
        Me.edit_Int32_BE.HeaderText = "Int 32 BE"
        Me.edit_Int32_BE.Name = "edit_Int32_BE"
        Me.edit_Int32_BE.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.edit_Int32_BE.Width = 80
        '
        'edit_Int32_LE
        '
        Me.edit_Int32_LE.HeaderText = "Int 32 LE"
        Me.edit_Int32_LE.Name = "edit_Int32_LE"
        Me.edit_Int32_LE.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.edit_Int32_LE.Width = 80
        '
        'edit_IEEE32_BE
        '
        Me.edit_IEEE32_BE.HeaderText = "IEEE BE"
        Me.edit_IEEE32_BE.Name = "edit_IEEE32_BE"
        Me.edit_IEEE32_BE.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.edit_IEEE32_BE.Width = 70
        '
        'edit_IEEE32_LE
        '
        Me.edit_IEEE32_LE.HeaderText = "IEEE LE"
        Me.edit_IEEE32_LE.Name = "edit_IEEE32_LE"
        Me.edit_IEEE32_LE.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.edit_IEEE32_LE.Width = 70
        '
        'frmEditValues
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(549, 364)
        Me.Controls.Add(Me.gpbEditValues)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Name = "frmEditValues"
        Me.Text = "frmEditValues"
        Me.gpbEditValues.ResumeLayout(False)
        Me.gpbEditValues.PerformLayout()
        Me.gpbValues.ResumeLayout(False)
        CType(Me.dgvEditValues, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents gpbEditValues As GroupBox
    Friend WithEvents gpbValues As GroupBox
    Friend WithEvents dgvEditValues As DataGridView
    Friend WithEvents btnSend As Button
    Friend WithEvents btnClose As Button
    Friend WithEvents btnApply As Button
    Friend WithEvents edit_Index As DataGridViewTextBoxColumn
    Friend WithEvents edit_Int16 As DataGridViewTextBoxColumn
    Friend WithEvents edit_ASCII16 As DataGridViewTextBoxColumn
    Friend WithEvents edit_Int32_BE As DataGridViewTextBoxColumn
    Friend WithEvents edit_Int32_LE As DataGridViewTextBoxColumn
    Friend WithEvents edit_IEEE32_BE As DataGridViewTextBoxColumn
    Friend WithEvents edit_IEEE32_LE As DataGridViewTextBoxColumn
    Friend WithEvents txbBaseAddress As TextBox
    Friend WithEvents lblBaseAddress As Label
    Friend WithEvents txbFunction As TextBox
    Friend WithEvents lblFunctionCode As Label
End Class
