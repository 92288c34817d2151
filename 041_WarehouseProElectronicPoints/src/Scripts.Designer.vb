<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Scripts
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
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.DGV = New System.Windows.Forms.DataGridView()
        Me.CbScripts = New System.Windows.Forms.ComboBox()
        Me.LblAvailableScripts = New System.Windows.Forms.Label()
        Me.TreeView1 = New System.Windows.Forms.TreeView()
        Me.ButtCancel = New System.Windows.Forms.Button()
        Me.buttSave = New System.Windows.Forms.Button()
        Me.ButtNew = New System.Windows.Forms.Button()
        Me.BoxName = New System.Windows.Forms.TextBox()
        Me.LblScriptName = New System.Windows.Forms.Label()
        Me.ButtDown = New System.Windows.Forms.Button()
        Me.ButtUp = New System.Windows.Forms.Button()
        Me.ButtEdit = New System.Windows.Forms.Button()
        Me.LblPartnersGroups = New System.Windows.Forms.Label()
        Me.ButtDelete = New System.Windows.Forms.Button()
        Me.ID = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Priority = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.NName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.PG = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.GroupPartners = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Sum = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column1 = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.Period = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.OperType = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Action = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column2 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column3 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        CType(Me.DGV, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'DGV
        '
        Me.DGV.AllowUserToAddRows = False
        Me.DGV.BackgroundColor = System.Drawing.Color.White
        Me.DGV.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DGV.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.ID, Me.Priority, Me.NName, Me.PG, Me.GroupPartners, Me.Sum, Me.Column1, Me.Period, Me.OperType, Me.Action, Me.Column2, Me.Column3})
        Me.DGV.Enabled = False
        Me.DGV.Location = New System.Drawing.Point(12, 39)
        Me.DGV.MultiSelect = False
        Me.DGV.Name = "DGV"
        Me.DGV.RowHeadersWidth = 15
        Me.DGV.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.DGV.Size = New System.Drawing.Size(619, 231)
        Me.DGV.TabIndex = 0
        '
        'CbScripts
        '
        Me.CbScripts.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CbScripts.FormattingEnabled = True
        Me.CbScripts.Location = New System.Drawing.Point(133, 12)
        Me.CbScripts.MaxDropDownItems = 20
        Me.CbScripts.Name = "CbScripts"
        Me.CbScripts.Size = New System.Drawing.Size(498, 21)
        Me.CbScripts.TabIndex = 2
        '
        'LblAvailableScripts
        '
        Me.LblAvailableScripts.AutoSize = True
        Me.LblAvailableScripts.Location = New System.Drawing.Point(11, 16)
        Me.LblAvailableScripts.Name = "LblAvailableScripts"
        Me.LblAvailableScripts.Size = New System.Drawing.Size(106, 13)
        Me.LblAvailableScripts.TabIndex = 3
        Me.LblAvailableScripts.Text = "Налични скриптове"
        '
        'TreeView1
        '
        Me.TreeView1.Location = New System.Drawing.Point(12, 289)
        Me.TreeView1.Name = "TreeView1"
        Me.TreeView1.Size = New System.Drawing.Size(619, 151)
        Me.TreeView1.TabIndex = 6
        '
        'ButtCancel
        '
        Me.ButtCancel.Enabled = False
        Me.ButtCancel.Location = New System.Drawing.Point(674, 131)
        Me.ButtCancel.Name = "ButtCancel"
        Me.ButtCancel.Size = New System.Drawing.Size(107, 23)
        Me.ButtCancel.TabIndex = 8
        Me.ButtCancel.Text = "Отказ"
        Me.ButtCancel.UseVisualStyleBackColor = True
        '
        'buttSave
        '
        Me.buttSave.Enabled = False
        Me.buttSave.Location = New System.Drawing.Point(674, 102)
        Me.buttSave.Name = "buttSave"
        Me.buttSave.Size = New System.Drawing.Size(107, 23)
        Me.buttSave.TabIndex = 7
        Me.buttSave.Text = "Запис"
        Me.buttSave.UseVisualStyleBackColor = True
        '
        'ButtNew
        '
        Me.ButtNew.Location = New System.Drawing.Point(674, 11)
        Me.ButtNew.Name = "ButtNew"
        Me.ButtNew.Size = New System.Drawing.Size(107, 23)
        Me.ButtNew.TabIndex = 9
        Me.ButtNew.Text = "Нов"
        Me.ButtNew.UseVisualStyleBackColor = True
        '
        'BoxName
        '
        Me.BoxName.Location = New System.Drawing.Point(133, 39)
        Me.BoxName.Name = "BoxName"
        Me.BoxName.Size = New System.Drawing.Size(498, 20)
        Me.BoxName.TabIndex = 10
        '
        'LblScriptName
        '
        Me.LblScriptName.AutoSize = True
        Me.LblScriptName.Location = New System.Drawing.Point(24, 42)
        Me.LblScriptName.Name = "LblScriptName"
        Me.LblScriptName.Size = New System.Drawing.Size(88, 13)
        Me.LblScriptName.TabIndex = 11
        Me.LblScriptName.Text = "Име на скрипта"
        '
        'ButtDown
        '
        Me.ButtDown.BackColor = System.Drawing.Color.White
        Me.ButtDown.BackgroundImage = Global.WarehouseProElectronicPoints.My.Resources.Resources.arrow_down_48
        Me.ButtDown.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.ButtDown.Enabled = False
        Me.ButtDown.Location = New System.Drawing.Point(635, 204)
        Me.ButtDown.Name = "ButtDown"
        Me.ButtDown.Size = New System.Drawing.Size(34, 64)
        Me.ButtDown.TabIndex = 13
        Me.ButtDown.UseVisualStyleBackColor = False
        '
        'ButtUp
        '
        Me.ButtUp.BackColor = System.Drawing.Color.White
        Me.ButtUp.BackgroundImage = Global.WarehouseProElectronicPoints.My.Resources.Resources.arrow_up_48
        Me.ButtUp.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.ButtUp.Enabled = False
        Me.ButtUp.Location = New System.Drawing.Point(635, 113)
        Me.ButtUp.Name = "ButtUp"
        Me.ButtUp.Size = New System.Drawing.Size(34, 64)
        Me.ButtUp.TabIndex = 12
        Me.ButtUp.UseVisualStyleBackColor = False
        '
        'ButtEdit
        '
        Me.ButtEdit.Location = New System.Drawing.Point(674, 41)
        Me.ButtEdit.Name = "ButtEdit"
        Me.ButtEdit.Size = New System.Drawing.Size(107, 23)
        Me.ButtEdit.TabIndex = 14
        Me.ButtEdit.Text = "Редакция"
        Me.ButtEdit.UseVisualStyleBackColor = True
        '
        'LblPartnersGroups
        '
        Me.LblPartnersGroups.AutoSize = True
        Me.LblPartnersGroups.Location = New System.Drawing.Point(12, 273)
        Me.LblPartnersGroups.Name = "LblPartnersGroups"
        Me.LblPartnersGroups.Size = New System.Drawing.Size(92, 13)
        Me.LblPartnersGroups.TabIndex = 15
        Me.LblPartnersGroups.Text = "Група партньори"
        '
        'ButtDelete
        '
        Me.ButtDelete.Location = New System.Drawing.Point(674, 71)
        Me.ButtDelete.Name = "ButtDelete"
        Me.ButtDelete.Size = New System.Drawing.Size(107, 23)
        Me.ButtDelete.TabIndex = 16
        Me.ButtDelete.Text = "Изтриване"
        Me.ButtDelete.UseVisualStyleBackColor = True
        '
        'ID
        '
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        DataGridViewCellStyle1.Format = "N0"
        DataGridViewCellStyle1.NullValue = Nothing
        Me.ID.DefaultCellStyle = DataGridViewCellStyle1
        Me.ID.FillWeight = 30.0!
        Me.ID.HeaderText = "ID"
        Me.ID.MaxInputLength = 2
        Me.ID.MinimumWidth = 30
        Me.ID.Name = "ID"
        Me.ID.ReadOnly = True
        Me.ID.Visible = False
        Me.ID.Width = 30
        '
        'Priority
        '
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.Priority.DefaultCellStyle = DataGridViewCellStyle2
        Me.Priority.FillWeight = 35.0!
        Me.Priority.HeaderText = "Стъп- ка"
        Me.Priority.MaxInputLength = 2
        Me.Priority.MinimumWidth = 35
        Me.Priority.Name = "Priority"
        Me.Priority.ReadOnly = True
        Me.Priority.Width = 35
        '
        'NName
        '
        Me.NName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.NName.HeaderText = "Име стъпка"
        Me.NName.MinimumWidth = 100
        Me.NName.Name = "NName"
        '
        'PG
        '
        Me.PG.HeaderText = "HiddenPartnersGroups"
        Me.PG.Name = "PG"
        Me.PG.ReadOnly = True
        Me.PG.Visible = False
        Me.PG.Width = 50
        '
        'GroupPartners
        '
        Me.GroupPartners.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.GroupPartners.HeaderText = "Група партньори"
        Me.GroupPartners.MinimumWidth = 100
        Me.GroupPartners.Name = "GroupPartners"
        Me.GroupPartners.ReadOnly = True
        '
        'Sum
        '
        Me.Sum.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        DataGridViewCellStyle3.Format = "N2"
        DataGridViewCellStyle3.NullValue = "0"
        Me.Sum.DefaultCellStyle = DataGridViewCellStyle3
        Me.Sum.FillWeight = 50.0!
        Me.Sum.HeaderText = "Сума"
        Me.Sum.MaxInputLength = 10
        Me.Sum.MinimumWidth = 50
        Me.Sum.Name = "Sum"
        '
        'Column1
        '
        Me.Column1.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.Column1.DefaultCellStyle = DataGridViewCellStyle4
        Me.Column1.FillWeight = 150.0!
        Me.Column1.HeaderText = "Събитие"
        Me.Column1.MinimumWidth = 150
        Me.Column1.Name = "Column1"
        Me.Column1.Visible = False
        '
        'Period
        '
        Me.Period.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.Period.FillWeight = 150.0!
        Me.Period.HeaderText = "Действие"
        Me.Period.MinimumWidth = 150
        Me.Period.Name = "Period"
        Me.Period.Visible = False
        '
        'OperType
        '
        Me.OperType.HeaderText = "OperType"
        Me.OperType.MaxInputLength = 3
        Me.OperType.Name = "OperType"
        Me.OperType.ReadOnly = True
        Me.OperType.Visible = False
        '
        'Action
        '
        Me.Action.HeaderText = "Action"
        Me.Action.MaxInputLength = 3
        Me.Action.Name = "Action"
        Me.Action.ReadOnly = True
        Me.Action.Visible = False
        '
        'Column2
        '
        DataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.Column2.DefaultCellStyle = DataGridViewCellStyle5
        Me.Column2.FillWeight = 150.0!
        Me.Column2.HeaderText = "Събитие"
        Me.Column2.MinimumWidth = 150
        Me.Column2.Name = "Column2"
        Me.Column2.ReadOnly = True
        Me.Column2.Width = 150
        '
        'Column3
        '
        DataGridViewCellStyle6.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.Column3.DefaultCellStyle = DataGridViewCellStyle6
        Me.Column3.FillWeight = 150.0!
        Me.Column3.HeaderText = "Действие"
        Me.Column3.MinimumWidth = 150
        Me.Column3.Name = "Column3"
        Me.Column3.ReadOnly = True
        Me.Column3.Width = 150
        '
        'Scripts
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(786, 444)
        Me.Controls.Add(Me.ButtDelete)
        Me.Controls.Add(Me.LblPartnersGroups)
        Me.Controls.Add(Me.ButtEdit)
        Me.Controls.Add(Me.ButtDown)
        Me.Controls.Add(Me.ButtUp)
        Me.Controls.Add(Me.ButtNew)
        Me.Controls.Add(Me.ButtCancel)
        Me.Controls.Add(Me.buttSave)
        Me.Controls.Add(Me.TreeView1)
        Me.Controls.Add(Me.LblAvailableScripts)
        Me.Controls.Add(Me.CbScripts)
        Me.Controls.Add(Me.DGV)
        Me.Controls.Add(Me.LblScriptName)
        Me.Controls.Add(Me.BoxName)
        Me.MaximumSize = New System.Drawing.Size(1000, 482)
        Me.MinimumSize = New System.Drawing.Size(802, 482)
        Me.Name = "Scripts"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Scripts"
        CType(Me.DGV, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents DGV As System.Windows.Forms.DataGridView
    Friend WithEvents CbScripts As System.Windows.Forms.ComboBox
    Friend WithEvents LblAvailableScripts As System.Windows.Forms.Label
    Friend WithEvents TreeView1 As System.Windows.Forms.TreeView
    Friend WithEvents ButtCancel As System.Windows.Forms.Button
    Friend WithEvents buttSave As System.Windows.Forms.Button
    Friend WithEvents ButtNew As System.Windows.Forms.Button
    Friend WithEvents BoxName As System.Windows.Forms.TextBox
    Friend WithEvents LblScriptName As System.Windows.Forms.Label
    Friend WithEvents ButtUp As System.Windows.Forms.Button
    Friend WithEvents ButtDown As System.Windows.Forms.Button
    Friend WithEvents ButtEdit As System.Windows.Forms.Button
    Friend WithEvents LblPartnersGroups As System.Windows.Forms.Label
    Friend WithEvents ButtDelete As System.Windows.Forms.Button
    Friend WithEvents ID As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Priority As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents NName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents PG As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents GroupPartners As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Sum As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column1 As System.Windows.Forms.DataGridViewComboBoxColumn
    Friend WithEvents Period As System.Windows.Forms.DataGridViewComboBoxColumn
    Friend WithEvents OperType As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Action As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column2 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column3 As System.Windows.Forms.DataGridViewTextBoxColumn
End Class
