<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucClient
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.butLoginSmash = New System.Windows.Forms.Button()
        Me.butOperatorsRefresh = New System.Windows.Forms.Button()
        Me.lvOperators = New System.Windows.Forms.ListView()
        Me.ColumnHeader1 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader2 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader3 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader4 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader5 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.lblCurrentTotal = New System.Windows.Forms.Label()
        Me.butTotalUpdate = New System.Windows.Forms.Button()
        Me.txtTotal = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.lblCurrentOperator = New System.Windows.Forms.Label()
        Me.butOperatorForce = New System.Windows.Forms.Button()
        Me.butLogOut = New System.Windows.Forms.Button()
        Me.butLogIn = New System.Windows.Forms.Button()
        Me.txtOperatorCode = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.butSaleForce = New System.Windows.Forms.Button()
        Me.lblCurrentTenderMode = New System.Windows.Forms.Label()
        Me.lblCurrentSaleID = New System.Windows.Forms.Label()
        Me.butComplete = New System.Windows.Forms.Button()
        Me.butUntender = New System.Windows.Forms.Button()
        Me.butTender = New System.Windows.Forms.Button()
        Me.butUnload = New System.Windows.Forms.Button()
        Me.butLoad = New System.Windows.Forms.Button()
        Me.txtSaleID = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.butKill = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'butLoginSmash
        '
        Me.butLoginSmash.Location = New System.Drawing.Point(331, 29)
        Me.butLoginSmash.Name = "butLoginSmash"
        Me.butLoginSmash.Size = New System.Drawing.Size(75, 23)
        Me.butLoginSmash.TabIndex = 45
        Me.butLoginSmash.Text = "Smash"
        Me.butLoginSmash.UseVisualStyleBackColor = True
        '
        'butOperatorsRefresh
        '
        Me.butOperatorsRefresh.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.butOperatorsRefresh.Location = New System.Drawing.Point(365, 212)
        Me.butOperatorsRefresh.Name = "butOperatorsRefresh"
        Me.butOperatorsRefresh.Size = New System.Drawing.Size(75, 23)
        Me.butOperatorsRefresh.TabIndex = 44
        Me.butOperatorsRefresh.Text = "Refresh"
        Me.butOperatorsRefresh.UseVisualStyleBackColor = True
        '
        'lvOperators
        '
        Me.lvOperators.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvOperators.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader2, Me.ColumnHeader3, Me.ColumnHeader4, Me.ColumnHeader5})
        Me.lvOperators.FullRowSelect = True
        Me.lvOperators.GridLines = True
        Me.lvOperators.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.lvOperators.Location = New System.Drawing.Point(3, 241)
        Me.lvOperators.MultiSelect = False
        Me.lvOperators.Name = "lvOperators"
        Me.lvOperators.Size = New System.Drawing.Size(437, 150)
        Me.lvOperators.TabIndex = 43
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
        'lblCurrentTotal
        '
        Me.lblCurrentTotal.AutoSize = True
        Me.lblCurrentTotal.BackColor = System.Drawing.Color.Transparent
        Me.lblCurrentTotal.Location = New System.Drawing.Point(3, 203)
        Me.lblCurrentTotal.Margin = New System.Windows.Forms.Padding(3)
        Me.lblCurrentTotal.Name = "lblCurrentTotal"
        Me.lblCurrentTotal.Size = New System.Drawing.Size(77, 13)
        Me.lblCurrentTotal.TabIndex = 42
        Me.lblCurrentTotal.Text = "Current Total: -"
        '
        'butTotalUpdate
        '
        Me.butTotalUpdate.Location = New System.Drawing.Point(88, 139)
        Me.butTotalUpdate.Name = "butTotalUpdate"
        Me.butTotalUpdate.Size = New System.Drawing.Size(75, 23)
        Me.butTotalUpdate.TabIndex = 35
        Me.butTotalUpdate.Text = "Update"
        Me.butTotalUpdate.UseVisualStyleBackColor = True
        '
        'txtTotal
        '
        Me.txtTotal.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtTotal.Location = New System.Drawing.Point(88, 113)
        Me.txtTotal.Name = "txtTotal"
        Me.txtTotal.Size = New System.Drawing.Size(352, 20)
        Me.txtTotal.TabIndex = 34
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(3, 116)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(34, 13)
        Me.Label3.TabIndex = 33
        Me.Label3.Text = "Total:"
        '
        'lblCurrentOperator
        '
        Me.lblCurrentOperator.AutoSize = True
        Me.lblCurrentOperator.BackColor = System.Drawing.Color.Transparent
        Me.lblCurrentOperator.Location = New System.Drawing.Point(3, 165)
        Me.lblCurrentOperator.Margin = New System.Windows.Forms.Padding(3)
        Me.lblCurrentOperator.Name = "lblCurrentOperator"
        Me.lblCurrentOperator.Size = New System.Drawing.Size(94, 13)
        Me.lblCurrentOperator.TabIndex = 39
        Me.lblCurrentOperator.Text = "Current Operator: -"
        '
        'butOperatorForce
        '
        Me.butOperatorForce.Location = New System.Drawing.Point(169, 29)
        Me.butOperatorForce.Name = "butOperatorForce"
        Me.butOperatorForce.Size = New System.Drawing.Size(75, 23)
        Me.butOperatorForce.TabIndex = 26
        Me.butOperatorForce.Text = "Force"
        Me.butOperatorForce.UseVisualStyleBackColor = True
        '
        'butLogOut
        '
        Me.butLogOut.Location = New System.Drawing.Point(250, 29)
        Me.butLogOut.Name = "butLogOut"
        Me.butLogOut.Size = New System.Drawing.Size(75, 23)
        Me.butLogOut.TabIndex = 27
        Me.butLogOut.Text = "Log Out"
        Me.butLogOut.UseVisualStyleBackColor = True
        '
        'butLogIn
        '
        Me.butLogIn.Location = New System.Drawing.Point(88, 29)
        Me.butLogIn.Name = "butLogIn"
        Me.butLogIn.Size = New System.Drawing.Size(75, 23)
        Me.butLogIn.TabIndex = 25
        Me.butLogIn.Text = "Log In"
        Me.butLogIn.UseVisualStyleBackColor = True
        '
        'txtOperatorCode
        '
        Me.txtOperatorCode.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtOperatorCode.Location = New System.Drawing.Point(88, 3)
        Me.txtOperatorCode.Name = "txtOperatorCode"
        Me.txtOperatorCode.Size = New System.Drawing.Size(352, 20)
        Me.txtOperatorCode.TabIndex = 24
        Me.txtOperatorCode.Text = "0"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(3, 6)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(79, 13)
        Me.Label2.TabIndex = 23
        Me.Label2.Text = "Operator Code:"
        '
        'butSaleForce
        '
        Me.butSaleForce.Location = New System.Drawing.Point(169, 84)
        Me.butSaleForce.Name = "butSaleForce"
        Me.butSaleForce.Size = New System.Drawing.Size(75, 23)
        Me.butSaleForce.TabIndex = 31
        Me.butSaleForce.Text = "Force"
        Me.butSaleForce.UseVisualStyleBackColor = True
        '
        'lblCurrentTenderMode
        '
        Me.lblCurrentTenderMode.AutoSize = True
        Me.lblCurrentTenderMode.BackColor = System.Drawing.Color.Transparent
        Me.lblCurrentTenderMode.Location = New System.Drawing.Point(3, 222)
        Me.lblCurrentTenderMode.Margin = New System.Windows.Forms.Padding(3)
        Me.lblCurrentTenderMode.Name = "lblCurrentTenderMode"
        Me.lblCurrentTenderMode.Size = New System.Drawing.Size(139, 13)
        Me.lblCurrentTenderMode.TabIndex = 41
        Me.lblCurrentTenderMode.Text = "Current Tender Mode: False"
        '
        'lblCurrentSaleID
        '
        Me.lblCurrentSaleID.AutoSize = True
        Me.lblCurrentSaleID.BackColor = System.Drawing.Color.Transparent
        Me.lblCurrentSaleID.Location = New System.Drawing.Point(3, 184)
        Me.lblCurrentSaleID.Margin = New System.Windows.Forms.Padding(3)
        Me.lblCurrentSaleID.Name = "lblCurrentSaleID"
        Me.lblCurrentSaleID.Size = New System.Drawing.Size(88, 13)
        Me.lblCurrentSaleID.TabIndex = 40
        Me.lblCurrentSaleID.Text = "Current Sale ID: -"
        '
        'butComplete
        '
        Me.butComplete.Location = New System.Drawing.Point(331, 139)
        Me.butComplete.Name = "butComplete"
        Me.butComplete.Size = New System.Drawing.Size(75, 23)
        Me.butComplete.TabIndex = 37
        Me.butComplete.Text = "Complete"
        Me.butComplete.UseVisualStyleBackColor = True
        '
        'butUntender
        '
        Me.butUntender.Location = New System.Drawing.Point(250, 139)
        Me.butUntender.Name = "butUntender"
        Me.butUntender.Size = New System.Drawing.Size(75, 23)
        Me.butUntender.TabIndex = 38
        Me.butUntender.Text = "Untender"
        Me.butUntender.UseVisualStyleBackColor = True
        '
        'butTender
        '
        Me.butTender.Location = New System.Drawing.Point(169, 139)
        Me.butTender.Name = "butTender"
        Me.butTender.Size = New System.Drawing.Size(75, 23)
        Me.butTender.TabIndex = 36
        Me.butTender.Text = "Tender"
        Me.butTender.UseVisualStyleBackColor = True
        '
        'butUnload
        '
        Me.butUnload.Location = New System.Drawing.Point(250, 84)
        Me.butUnload.Name = "butUnload"
        Me.butUnload.Size = New System.Drawing.Size(75, 23)
        Me.butUnload.TabIndex = 32
        Me.butUnload.Text = "Unload"
        Me.butUnload.UseVisualStyleBackColor = True
        '
        'butLoad
        '
        Me.butLoad.Location = New System.Drawing.Point(88, 84)
        Me.butLoad.Name = "butLoad"
        Me.butLoad.Size = New System.Drawing.Size(75, 23)
        Me.butLoad.TabIndex = 30
        Me.butLoad.Text = "Load"
        Me.butLoad.UseVisualStyleBackColor = True
        '
        'txtSaleID
        '
        Me.txtSaleID.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSaleID.Location = New System.Drawing.Point(88, 58)
        Me.txtSaleID.Name = "txtSaleID"
        Me.txtSaleID.Size = New System.Drawing.Size(352, 20)
        Me.txtSaleID.TabIndex = 29
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(3, 61)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(45, 13)
        Me.Label1.TabIndex = 28
        Me.Label1.Text = "Sale ID:"
        '
        'butKill
        '
        Me.butKill.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.butKill.Location = New System.Drawing.Point(365, 184)
        Me.butKill.Name = "butKill"
        Me.butKill.Size = New System.Drawing.Size(75, 23)
        Me.butKill.TabIndex = 46
        Me.butKill.Text = "Kill"
        Me.butKill.UseVisualStyleBackColor = True
        '
        'ucClient
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.butKill)
        Me.Controls.Add(Me.butLoginSmash)
        Me.Controls.Add(Me.butOperatorsRefresh)
        Me.Controls.Add(Me.lvOperators)
        Me.Controls.Add(Me.lblCurrentTotal)
        Me.Controls.Add(Me.butTotalUpdate)
        Me.Controls.Add(Me.txtTotal)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.lblCurrentOperator)
        Me.Controls.Add(Me.butOperatorForce)
        Me.Controls.Add(Me.butLogOut)
        Me.Controls.Add(Me.butLogIn)
        Me.Controls.Add(Me.txtOperatorCode)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.butSaleForce)
        Me.Controls.Add(Me.lblCurrentTenderMode)
        Me.Controls.Add(Me.lblCurrentSaleID)
        Me.Controls.Add(Me.butComplete)
        Me.Controls.Add(Me.butUntender)
        Me.Controls.Add(Me.butTender)
        Me.Controls.Add(Me.butUnload)
        Me.Controls.Add(Me.butLoad)
        Me.Controls.Add(Me.txtSaleID)
        Me.Controls.Add(Me.Label1)
        Me.Name = "ucClient"
        Me.Size = New System.Drawing.Size(443, 394)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents butLoginSmash As System.Windows.Forms.Button
    Friend WithEvents butOperatorsRefresh As System.Windows.Forms.Button
    Friend WithEvents lvOperators As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader3 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader4 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader5 As System.Windows.Forms.ColumnHeader
    Friend WithEvents lblCurrentTotal As System.Windows.Forms.Label
    Friend WithEvents butTotalUpdate As System.Windows.Forms.Button
    Friend WithEvents txtTotal As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents lblCurrentOperator As System.Windows.Forms.Label
    Friend WithEvents butOperatorForce As System.Windows.Forms.Button
    Friend WithEvents butLogOut As System.Windows.Forms.Button
    Friend WithEvents butLogIn As System.Windows.Forms.Button
    Friend WithEvents txtOperatorCode As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents butSaleForce As System.Windows.Forms.Button
    Friend WithEvents lblCurrentTenderMode As System.Windows.Forms.Label
    Friend WithEvents lblCurrentSaleID As System.Windows.Forms.Label
    Friend WithEvents butComplete As System.Windows.Forms.Button
    Friend WithEvents butUntender As System.Windows.Forms.Button
    Friend WithEvents butTender As System.Windows.Forms.Button
    Friend WithEvents butUnload As System.Windows.Forms.Button
    Friend WithEvents butLoad As System.Windows.Forms.Button
    Friend WithEvents txtSaleID As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents butKill As System.Windows.Forms.Button

End Class
