<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmServer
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
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmServer))
		Me.sllLog = New Valtatia.Logging.ScreenLogListener()
		Me.cbDebug = New System.Windows.Forms.CheckBox()
		Me.lvOperators = New System.Windows.Forms.ListView()
		Me.ColumnHeader1 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
		Me.ColumnHeader2 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
		Me.ColumnHeader3 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
		Me.ColumnHeader4 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
		Me.ColumnHeader5 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
		Me.SuspendLayout()
		'
		'sllLog
		'
		Me.sllLog.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
			Or System.Windows.Forms.AnchorStyles.Left) _
			Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
		Me.sllLog.Location = New System.Drawing.Point(12, 35)
		Me.sllLog.LogLevel = Valtatia.Logging.LogLevel.Info
		Me.sllLog.Name = "sllLog"
		Me.sllLog.Size = New System.Drawing.Size(979, 407)
		Me.sllLog.TabIndex = 2
		Me.sllLog.Text = "ScreenLogListener1"
		'
		'cbDebug
		'
		Me.cbDebug.AutoSize = True
		Me.cbDebug.Location = New System.Drawing.Point(12, 12)
		Me.cbDebug.Name = "cbDebug"
		Me.cbDebug.Size = New System.Drawing.Size(58, 17)
		Me.cbDebug.TabIndex = 3
		Me.cbDebug.Text = "Debug"
		Me.cbDebug.UseVisualStyleBackColor = True
		'
		'lvOperators
		'
		Me.lvOperators.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
			Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
		Me.lvOperators.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader2, Me.ColumnHeader3, Me.ColumnHeader4, Me.ColumnHeader5})
		Me.lvOperators.FullRowSelect = True
		Me.lvOperators.GridLines = True
		Me.lvOperators.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
		Me.lvOperators.Location = New System.Drawing.Point(12, 448)
		Me.lvOperators.MultiSelect = False
		Me.lvOperators.Name = "lvOperators"
		Me.lvOperators.Size = New System.Drawing.Size(979, 131)
		Me.lvOperators.TabIndex = 44
		Me.lvOperators.UseCompatibleStateImageBehavior = False
		Me.lvOperators.View = System.Windows.Forms.View.Details
		'
		'ColumnHeader1
		'
		Me.ColumnHeader1.Text = "Operator"
		'
		'ColumnHeader2
		'
		Me.ColumnHeader2.Text = "Terminal"
		Me.ColumnHeader2.Width = 108
		'
		'ColumnHeader3
		'
		Me.ColumnHeader3.Text = "SaleID"
		'
		'ColumnHeader4
		'
		Me.ColumnHeader4.Text = "Total"
		'
		'ColumnHeader5
		'
		Me.ColumnHeader5.Text = "InTender"
		'
		'frmServer
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.ClientSize = New System.Drawing.Size(1003, 591)
		Me.Controls.Add(Me.lvOperators)
		Me.Controls.Add(Me.cbDebug)
		Me.Controls.Add(Me.sllLog)
		Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
		Me.Name = "frmServer"
		Me.Text = "POS Sync Server"
		Me.ResumeLayout(False)
		Me.PerformLayout

End Sub
    Friend WithEvents sllLog As Valtatia.Logging.ScreenLogListener
    Friend WithEvents cbDebug As System.Windows.Forms.CheckBox
    Friend WithEvents lvOperators As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader3 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader4 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader5 As System.Windows.Forms.ColumnHeader

End Class
