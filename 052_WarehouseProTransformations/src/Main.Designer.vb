<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Main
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Main))
        Me.ButtOK = New System.Windows.Forms.Button()
        Me.LblDate = New System.Windows.Forms.Label()
        Me.CheckFilter = New System.Windows.Forms.CheckBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.lblPeriod = New System.Windows.Forms.Label()
        Me.ComboPeriod = New System.Windows.Forms.ComboBox()
        Me.DateTo = New System.Windows.Forms.DateTimePicker()
        Me.DateFrom = New System.Windows.Forms.DateTimePicker()
        Me.LabelFastSearch = New System.Windows.Forms.Label()
        Me.ButtDelete = New System.Windows.Forms.Button()
        Me.BoxFastSearch = New System.Windows.Forms.TextBox()
        Me.ButtCancel = New System.Windows.Forms.Button()
        Me.LblTransformFrom = New System.Windows.Forms.Label()
        Me.ComboFromOperation = New System.Windows.Forms.ComboBox()
        Me.LblTo = New System.Windows.Forms.Label()
        Me.ComboToOperation = New System.Windows.Forms.ComboBox()
        Me.CheckMarked = New System.Windows.Forms.CheckBox()
        Me.ErrorBox = New System.Windows.Forms.TextBox()
        Me.DataGridView1 = New System.Windows.Forms.DataGridView()
        Me.NO = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.Kurs = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Bus = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Driver = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Data = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Operatorr = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Sum = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.PartnerID = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ObjectID = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.OperatorID = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.GroupBox1.SuspendLayout()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ButtOK
        '
        Me.ButtOK.Location = New System.Drawing.Point(703, 16)
        Me.ButtOK.Name = "ButtOK"
        Me.ButtOK.Size = New System.Drawing.Size(75, 23)
        Me.ButtOK.TabIndex = 9
        Me.ButtOK.Text = "OK"
        Me.ButtOK.UseVisualStyleBackColor = True
        '
        'LblDate
        '
        Me.LblDate.AutoSize = True
        Me.LblDate.Location = New System.Drawing.Point(17, 45)
        Me.LblDate.Name = "LblDate"
        Me.LblDate.Size = New System.Drawing.Size(33, 13)
        Me.LblDate.TabIndex = 9
        Me.LblDate.Text = "Дата"
        '
        'CheckFilter
        '
        Me.CheckFilter.AutoSize = True
        Me.CheckFilter.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.CheckFilter.Location = New System.Drawing.Point(700, 344)
        Me.CheckFilter.Name = "CheckFilter"
        Me.CheckFilter.Size = New System.Drawing.Size(59, 16)
        Me.CheckFilter.TabIndex = 14
        Me.CheckFilter.Text = "Филтър"
        Me.CheckFilter.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.LblDate)
        Me.GroupBox1.Controls.Add(Me.lblPeriod)
        Me.GroupBox1.Controls.Add(Me.ComboPeriod)
        Me.GroupBox1.Controls.Add(Me.DateTo)
        Me.GroupBox1.Controls.Add(Me.DateFrom)
        Me.GroupBox1.Location = New System.Drawing.Point(8, 30)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(689, 71)
        Me.GroupBox1.TabIndex = 13
        Me.GroupBox1.TabStop = False
        '
        'lblPeriod
        '
        Me.lblPeriod.AutoSize = True
        Me.lblPeriod.Location = New System.Drawing.Point(14, 14)
        Me.lblPeriod.Name = "lblPeriod"
        Me.lblPeriod.Size = New System.Drawing.Size(45, 13)
        Me.lblPeriod.TabIndex = 8
        Me.lblPeriod.Text = "Период"
        '
        'ComboPeriod
        '
        Me.ComboPeriod.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboPeriod.FormattingEnabled = True
        Me.ComboPeriod.Items.AddRange(New Object() {"Всички", "Днес", "Една седмица назад", "Един месец назад", "Една година назад", "По избор"})
        Me.ComboPeriod.Location = New System.Drawing.Point(112, 10)
        Me.ComboPeriod.Name = "ComboPeriod"
        Me.ComboPeriod.Size = New System.Drawing.Size(571, 21)
        Me.ComboPeriod.TabIndex = 2
        '
        'DateTo
        '
        Me.DateTo.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.DateTo.Location = New System.Drawing.Point(582, 41)
        Me.DateTo.Name = "DateTo"
        Me.DateTo.Size = New System.Drawing.Size(101, 20)
        Me.DateTo.TabIndex = 1
        Me.DateTo.Value = New Date(2013, 1, 10, 0, 0, 0, 0)
        '
        'DateFrom
        '
        Me.DateFrom.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.DateFrom.Location = New System.Drawing.Point(113, 41)
        Me.DateFrom.Name = "DateFrom"
        Me.DateFrom.Size = New System.Drawing.Size(101, 20)
        Me.DateFrom.TabIndex = 0
        Me.DateFrom.Value = New Date(2013, 1, 10, 0, 0, 0, 0)
        '
        'LabelFastSearch
        '
        Me.LabelFastSearch.AutoSize = True
        Me.LabelFastSearch.Location = New System.Drawing.Point(698, 302)
        Me.LabelFastSearch.Name = "LabelFastSearch"
        Me.LabelFastSearch.Size = New System.Drawing.Size(84, 13)
        Me.LabelFastSearch.TabIndex = 15
        Me.LabelFastSearch.Text = "Бързо търсене"
        '
        'ButtDelete
        '
        Me.ButtDelete.Location = New System.Drawing.Point(703, 74)
        Me.ButtDelete.Name = "ButtDelete"
        Me.ButtDelete.Size = New System.Drawing.Size(75, 23)
        Me.ButtDelete.TabIndex = 16
        Me.ButtDelete.Text = "Анулиране"
        Me.ButtDelete.UseVisualStyleBackColor = True
        Me.ButtDelete.Visible = False
        '
        'BoxFastSearch
        '
        Me.BoxFastSearch.Location = New System.Drawing.Point(703, 318)
        Me.BoxFastSearch.Name = "BoxFastSearch"
        Me.BoxFastSearch.Size = New System.Drawing.Size(75, 20)
        Me.BoxFastSearch.TabIndex = 11
        '
        'ButtCancel
        '
        Me.ButtCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.ButtCancel.Location = New System.Drawing.Point(703, 45)
        Me.ButtCancel.Name = "ButtCancel"
        Me.ButtCancel.Size = New System.Drawing.Size(75, 23)
        Me.ButtCancel.TabIndex = 10
        Me.ButtCancel.Text = "Отказ"
        Me.ButtCancel.UseVisualStyleBackColor = True
        '
        'LblTransformFrom
        '
        Me.LblTransformFrom.AutoSize = True
        Me.LblTransformFrom.Location = New System.Drawing.Point(25, 9)
        Me.LblTransformFrom.Name = "LblTransformFrom"
        Me.LblTransformFrom.Size = New System.Drawing.Size(113, 13)
        Me.LblTransformFrom.TabIndex = 10
        Me.LblTransformFrom.Text = "Трансформиране от:"
        '
        'ComboFromOperation
        '
        Me.ComboFromOperation.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboFromOperation.FormattingEnabled = True
        Me.ComboFromOperation.Location = New System.Drawing.Point(149, 6)
        Me.ComboFromOperation.Name = "ComboFromOperation"
        Me.ComboFromOperation.Size = New System.Drawing.Size(172, 21)
        Me.ComboFromOperation.TabIndex = 10
        '
        'LblTo
        '
        Me.LblTo.AutoSize = True
        Me.LblTo.Location = New System.Drawing.Point(333, 9)
        Me.LblTo.Name = "LblTo"
        Me.LblTo.Size = New System.Drawing.Size(28, 13)
        Me.LblTo.TabIndex = 18
        Me.LblTo.Text = "към"
        '
        'ComboToOperation
        '
        Me.ComboToOperation.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboToOperation.FormattingEnabled = True
        Me.ComboToOperation.Location = New System.Drawing.Point(375, 6)
        Me.ComboToOperation.Name = "ComboToOperation"
        Me.ComboToOperation.Size = New System.Drawing.Size(172, 21)
        Me.ComboToOperation.TabIndex = 19
        '
        'CheckMarked
        '
        Me.CheckMarked.AutoSize = True
        Me.CheckMarked.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.CheckMarked.Location = New System.Drawing.Point(700, 365)
        Me.CheckMarked.Name = "CheckMarked"
        Me.CheckMarked.Size = New System.Drawing.Size(73, 16)
        Me.CheckMarked.TabIndex = 20
        Me.CheckMarked.Text = "Маркирани"
        Me.CheckMarked.UseVisualStyleBackColor = True
        '
        'ErrorBox
        '
        Me.ErrorBox.BackColor = System.Drawing.Color.White
        Me.ErrorBox.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.ErrorBox.ForeColor = System.Drawing.Color.Black
        Me.ErrorBox.Location = New System.Drawing.Point(703, 107)
        Me.ErrorBox.Multiline = True
        Me.ErrorBox.Name = "ErrorBox"
        Me.ErrorBox.ReadOnly = True
        Me.ErrorBox.Size = New System.Drawing.Size(75, 192)
        Me.ErrorBox.TabIndex = 21
        Me.ErrorBox.Visible = False
        '
        'DataGridView1
        '
        Me.DataGridView1.AllowUserToAddRows = False
        Me.DataGridView1.AllowUserToDeleteRows = False
        Me.DataGridView1.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.DataGridView1.BackgroundColor = System.Drawing.Color.White
        Me.DataGridView1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridView1.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.NO, Me.Kurs, Me.Bus, Me.Driver, Me.Data, Me.Operatorr, Me.Sum, Me.PartnerID, Me.ObjectID, Me.OperatorID})
        Me.DataGridView1.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnF2
        Me.DataGridView1.Location = New System.Drawing.Point(8, 107)
        Me.DataGridView1.Name = "DataGridView1"
        Me.DataGridView1.RowHeadersWidth = 15
        Me.DataGridView1.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.DataGridView1.Size = New System.Drawing.Size(689, 273)
        Me.DataGridView1.TabIndex = 22
        '
        'NO
        '
        Me.NO.FillWeight = 20.0!
        Me.NO.HeaderText = ""
        Me.NO.MinimumWidth = 20
        Me.NO.Name = "NO"
        '
        'Kurs
        '
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.Kurs.DefaultCellStyle = DataGridViewCellStyle1
        Me.Kurs.FillWeight = 80.0!
        Me.Kurs.HeaderText = "Документ №"
        Me.Kurs.MaxInputLength = 15
        Me.Kurs.MinimumWidth = 80
        Me.Kurs.Name = "Kurs"
        Me.Kurs.ReadOnly = True
        '
        'Bus
        '
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        Me.Bus.DefaultCellStyle = DataGridViewCellStyle2
        Me.Bus.FillWeight = 140.0!
        Me.Bus.HeaderText = "Партньор"
        Me.Bus.MaxInputLength = 255
        Me.Bus.MinimumWidth = 140
        Me.Bus.Name = "Bus"
        Me.Bus.ReadOnly = True
        '
        'Driver
        '
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        Me.Driver.DefaultCellStyle = DataGridViewCellStyle3
        Me.Driver.FillWeight = 140.0!
        Me.Driver.HeaderText = "Обект"
        Me.Driver.MaxInputLength = 255
        Me.Driver.MinimumWidth = 140
        Me.Driver.Name = "Driver"
        Me.Driver.ReadOnly = True
        '
        'Data
        '
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle4.Format = "d"
        DataGridViewCellStyle4.NullValue = Nothing
        Me.Data.DefaultCellStyle = DataGridViewCellStyle4
        Me.Data.FillWeight = 70.0!
        Me.Data.HeaderText = "Дата"
        Me.Data.MaxInputLength = 20
        Me.Data.MinimumWidth = 70
        Me.Data.Name = "Data"
        Me.Data.ReadOnly = True
        '
        'Operatorr
        '
        Me.Operatorr.FillWeight = 90.0!
        Me.Operatorr.HeaderText = "Оператор"
        Me.Operatorr.MaxInputLength = 254
        Me.Operatorr.MinimumWidth = 90
        Me.Operatorr.Name = "Operatorr"
        Me.Operatorr.ReadOnly = True
        '
        'Sum
        '
        DataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        DataGridViewCellStyle5.Format = "N2"
        DataGridViewCellStyle5.NullValue = Nothing
        Me.Sum.DefaultCellStyle = DataGridViewCellStyle5
        Me.Sum.FillWeight = 70.0!
        Me.Sum.HeaderText = "Сума"
        Me.Sum.MaxInputLength = 20
        Me.Sum.MinimumWidth = 70
        Me.Sum.Name = "Sum"
        Me.Sum.ReadOnly = True
        '
        'PartnerID
        '
        Me.PartnerID.HeaderText = "PartnerID"
        Me.PartnerID.MaxInputLength = 20
        Me.PartnerID.Name = "PartnerID"
        Me.PartnerID.Visible = False
        '
        'ObjectID
        '
        Me.ObjectID.HeaderText = "ObjectID"
        Me.ObjectID.MaxInputLength = 20
        Me.ObjectID.Name = "ObjectID"
        Me.ObjectID.Visible = False
        '
        'OperatorID
        '
        Me.OperatorID.HeaderText = "OperatorID"
        Me.OperatorID.MaxInputLength = 20
        Me.OperatorID.Name = "OperatorID"
        Me.OperatorID.Visible = False
        '
        'Main
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(784, 392)
        Me.Controls.Add(Me.DataGridView1)
        Me.Controls.Add(Me.ErrorBox)
        Me.Controls.Add(Me.CheckMarked)
        Me.Controls.Add(Me.ComboToOperation)
        Me.Controls.Add(Me.LblTo)
        Me.Controls.Add(Me.ComboFromOperation)
        Me.Controls.Add(Me.LblTransformFrom)
        Me.Controls.Add(Me.ButtOK)
        Me.Controls.Add(Me.CheckFilter)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.LabelFastSearch)
        Me.Controls.Add(Me.ButtDelete)
        Me.Controls.Add(Me.BoxFastSearch)
        Me.Controls.Add(Me.ButtCancel)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(800, 430)
        Me.Name = "Main"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Трансформация на документи"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ButtOK As System.Windows.Forms.Button
    Friend WithEvents LblDate As System.Windows.Forms.Label
    Friend WithEvents CheckFilter As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents lblPeriod As System.Windows.Forms.Label
    Friend WithEvents ComboPeriod As System.Windows.Forms.ComboBox
    Friend WithEvents DateTo As System.Windows.Forms.DateTimePicker
    Friend WithEvents DateFrom As System.Windows.Forms.DateTimePicker
    Friend WithEvents LabelFastSearch As System.Windows.Forms.Label
    Friend WithEvents ButtDelete As System.Windows.Forms.Button
    Friend WithEvents BoxFastSearch As System.Windows.Forms.TextBox
    Friend WithEvents ButtCancel As System.Windows.Forms.Button
    Friend WithEvents LblTransformFrom As System.Windows.Forms.Label
    Friend WithEvents ComboFromOperation As System.Windows.Forms.ComboBox
    Friend WithEvents LblTo As System.Windows.Forms.Label
    Friend WithEvents ComboToOperation As System.Windows.Forms.ComboBox
    Friend WithEvents CheckMarked As System.Windows.Forms.CheckBox
    Friend WithEvents ErrorBox As System.Windows.Forms.TextBox
    Friend WithEvents DataGridView1 As System.Windows.Forms.DataGridView
    Friend WithEvents NO As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents Kurs As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Bus As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Driver As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Data As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Operatorr As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Sum As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents PartnerID As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ObjectID As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents OperatorID As System.Windows.Forms.DataGridViewTextBoxColumn

End Class
