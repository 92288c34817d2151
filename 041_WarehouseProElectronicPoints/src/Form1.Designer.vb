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
        Me.components = New System.ComponentModel.Container
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Me.RadioButtonEN = New System.Windows.Forms.RadioButton
        Me.RadioButtonRU = New System.Windows.Forms.RadioButton
        Me.GroupBoxLanguage = New System.Windows.Forms.GroupBox
        Me.RadioButtonRO = New System.Windows.Forms.RadioButton
        Me.RadioButtonBG = New System.Windows.Forms.RadioButton
        Me.ButtCheckOut = New System.Windows.Forms.Button
        Me.LabelChooseObject = New System.Windows.Forms.Label
        Me.Objects = New System.Windows.Forms.ComboBox
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.SummAdvancePayment = New System.Windows.Forms.TextBox
        Me.LabelChoosePartner = New System.Windows.Forms.CheckBox
        Me.SumMarkedObligations = New System.Windows.Forms.TextBox
        Me.LabelTodate = New System.Windows.Forms.Label
        Me.ButtMinusMoneyToGroup = New System.Windows.Forms.Button
        Me.DateTimePicker1 = New System.Windows.Forms.DateTimePicker
        Me.LabelTotalMarked = New System.Windows.Forms.Label
        Me.BoxPartnersName = New System.Windows.Forms.TextBox
        Me.ButtAddMoneyToGroup = New System.Windows.Forms.Button
        Me.GroupBoxPartners = New System.Windows.Forms.GroupBox
        Me.DataGridView1 = New System.Windows.Forms.DataGridView
        Me.ButtDeMarkAll = New System.Windows.Forms.Button
        Me.ButtMarkAll = New System.Windows.Forms.Button
        Me.Timer2 = New System.Windows.Forms.Timer(Me.components)
        Me.ButtCreateEditScript = New System.Windows.Forms.Button
        Me.ButtRefresh = New System.Windows.Forms.Button
        Me.Column1 = New System.Windows.Forms.DataGridViewCheckBoxColumn
        Me.Column2 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Column3 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Column4 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.AdvPayment = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.GroupBoxLanguage.SuspendLayout()
        Me.GroupBoxPartners.SuspendLayout()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'RadioButtonEN
        '
        Me.RadioButtonEN.AutoSize = True
        Me.RadioButtonEN.Location = New System.Drawing.Point(14, 55)
        Me.RadioButtonEN.Name = "RadioButtonEN"
        Me.RadioButtonEN.Size = New System.Drawing.Size(59, 17)
        Me.RadioButtonEN.TabIndex = 2
        Me.RadioButtonEN.TabStop = True
        Me.RadioButtonEN.Text = "English"
        Me.RadioButtonEN.UseVisualStyleBackColor = True
        '
        'RadioButtonRU
        '
        Me.RadioButtonRU.AutoSize = True
        Me.RadioButtonRU.Location = New System.Drawing.Point(14, 34)
        Me.RadioButtonRU.Name = "RadioButtonRU"
        Me.RadioButtonRU.Size = New System.Drawing.Size(67, 17)
        Me.RadioButtonRU.TabIndex = 1
        Me.RadioButtonRU.TabStop = True
        Me.RadioButtonRU.Text = "Русский"
        Me.RadioButtonRU.UseVisualStyleBackColor = True
        '
        'GroupBoxLanguage
        '
        Me.GroupBoxLanguage.Controls.Add(Me.RadioButtonRO)
        Me.GroupBoxLanguage.Controls.Add(Me.RadioButtonEN)
        Me.GroupBoxLanguage.Controls.Add(Me.RadioButtonRU)
        Me.GroupBoxLanguage.Controls.Add(Me.RadioButtonBG)
        Me.GroupBoxLanguage.Location = New System.Drawing.Point(588, 6)
        Me.GroupBoxLanguage.Name = "GroupBoxLanguage"
        Me.GroupBoxLanguage.Size = New System.Drawing.Size(115, 102)
        Me.GroupBoxLanguage.TabIndex = 30
        Me.GroupBoxLanguage.TabStop = False
        Me.GroupBoxLanguage.Text = "Език"
        '
        'RadioButtonRO
        '
        Me.RadioButtonRO.AutoSize = True
        Me.RadioButtonRO.Location = New System.Drawing.Point(14, 76)
        Me.RadioButtonRO.Name = "RadioButtonRO"
        Me.RadioButtonRO.Size = New System.Drawing.Size(65, 17)
        Me.RadioButtonRO.TabIndex = 3
        Me.RadioButtonRO.TabStop = True
        Me.RadioButtonRO.Text = "Română"
        Me.RadioButtonRO.UseVisualStyleBackColor = True
        '
        'RadioButtonBG
        '
        Me.RadioButtonBG.AutoSize = True
        Me.RadioButtonBG.Location = New System.Drawing.Point(14, 14)
        Me.RadioButtonBG.Name = "RadioButtonBG"
        Me.RadioButtonBG.Size = New System.Drawing.Size(80, 17)
        Me.RadioButtonBG.TabIndex = 0
        Me.RadioButtonBG.TabStop = True
        Me.RadioButtonBG.Text = "Български"
        Me.RadioButtonBG.UseVisualStyleBackColor = True
        '
        'ButtCheckOut
        '
        Me.ButtCheckOut.Location = New System.Drawing.Point(592, 236)
        Me.ButtCheckOut.Name = "ButtCheckOut"
        Me.ButtCheckOut.Size = New System.Drawing.Size(111, 48)
        Me.ButtCheckOut.TabIndex = 29
        Me.ButtCheckOut.Text = "Разплащане на Задължения"
        Me.ButtCheckOut.UseVisualStyleBackColor = True
        '
        'LabelChooseObject
        '
        Me.LabelChooseObject.AutoSize = True
        Me.LabelChooseObject.Location = New System.Drawing.Point(9, 60)
        Me.LabelChooseObject.Name = "LabelChooseObject"
        Me.LabelChooseObject.Size = New System.Drawing.Size(88, 13)
        Me.LabelChooseObject.TabIndex = 28
        Me.LabelChooseObject.Text = "Избор на Обект"
        '
        'Objects
        '
        Me.Objects.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.Objects.FormattingEnabled = True
        Me.Objects.Location = New System.Drawing.Point(6, 76)
        Me.Objects.Name = "Objects"
        Me.Objects.Size = New System.Drawing.Size(325, 21)
        Me.Objects.TabIndex = 27
        '
        'Timer1
        '
        Me.Timer1.Interval = 500
        '
        'SummAdvancePayment
        '
        Me.SummAdvancePayment.Location = New System.Drawing.Point(469, 345)
        Me.SummAdvancePayment.Name = "SummAdvancePayment"
        Me.SummAdvancePayment.ReadOnly = True
        Me.SummAdvancePayment.Size = New System.Drawing.Size(92, 20)
        Me.SummAdvancePayment.TabIndex = 21
        Me.SummAdvancePayment.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'LabelChoosePartner
        '
        Me.LabelChoosePartner.AutoSize = True
        Me.LabelChoosePartner.Location = New System.Drawing.Point(12, 12)
        Me.LabelChoosePartner.Name = "LabelChoosePartner"
        Me.LabelChoosePartner.Size = New System.Drawing.Size(148, 17)
        Me.LabelChoosePartner.TabIndex = 31
        Me.LabelChoosePartner.Text = "Избор Група Партньори"
        Me.LabelChoosePartner.UseVisualStyleBackColor = True
        '
        'SumMarkedObligations
        '
        Me.SumMarkedObligations.Location = New System.Drawing.Point(371, 345)
        Me.SumMarkedObligations.Name = "SumMarkedObligations"
        Me.SumMarkedObligations.ReadOnly = True
        Me.SumMarkedObligations.Size = New System.Drawing.Size(92, 20)
        Me.SumMarkedObligations.TabIndex = 20
        Me.SumMarkedObligations.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'LabelTodate
        '
        Me.LabelTodate.AutoSize = True
        Me.LabelTodate.Location = New System.Drawing.Point(214, 21)
        Me.LabelTodate.Name = "LabelTodate"
        Me.LabelTodate.Size = New System.Drawing.Size(58, 13)
        Me.LabelTodate.TabIndex = 18
        Me.LabelTodate.Text = "Към Дата"
        Me.LabelTodate.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'ButtMinusMoneyToGroup
        '
        Me.ButtMinusMoneyToGroup.Location = New System.Drawing.Point(592, 173)
        Me.ButtMinusMoneyToGroup.Name = "ButtMinusMoneyToGroup"
        Me.ButtMinusMoneyToGroup.Size = New System.Drawing.Size(111, 48)
        Me.ButtMinusMoneyToGroup.TabIndex = 25
        Me.ButtMinusMoneyToGroup.Text = "Нулиране на начислени суми по партньори"
        Me.ButtMinusMoneyToGroup.UseVisualStyleBackColor = True
        '
        'DateTimePicker1
        '
        Me.DateTimePicker1.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.DateTimePicker1.Location = New System.Drawing.Point(275, 18)
        Me.DateTimePicker1.MaxDate = New Date(2020, 12, 31, 0, 0, 0, 0)
        Me.DateTimePicker1.MinDate = New Date(2000, 1, 1, 0, 0, 0, 0)
        Me.DateTimePicker1.Name = "DateTimePicker1"
        Me.DateTimePicker1.Size = New System.Drawing.Size(116, 20)
        Me.DateTimePicker1.TabIndex = 19
        Me.DateTimePicker1.Value = New Date(2010, 12, 31, 0, 0, 0, 0)
        '
        'LabelTotalMarked
        '
        Me.LabelTotalMarked.AutoSize = True
        Me.LabelTotalMarked.Location = New System.Drawing.Point(269, 348)
        Me.LabelTotalMarked.Name = "LabelTotalMarked"
        Me.LabelTotalMarked.Size = New System.Drawing.Size(96, 13)
        Me.LabelTotalMarked.TabIndex = 18
        Me.LabelTotalMarked.Text = "Сума Маркирани:"
        '
        'BoxPartnersName
        '
        Me.BoxPartnersName.Location = New System.Drawing.Point(6, 33)
        Me.BoxPartnersName.Name = "BoxPartnersName"
        Me.BoxPartnersName.ReadOnly = True
        Me.BoxPartnersName.Size = New System.Drawing.Size(325, 20)
        Me.BoxPartnersName.TabIndex = 33
        '
        'ButtAddMoneyToGroup
        '
        Me.ButtAddMoneyToGroup.Location = New System.Drawing.Point(592, 114)
        Me.ButtAddMoneyToGroup.Name = "ButtAddMoneyToGroup"
        Me.ButtAddMoneyToGroup.Size = New System.Drawing.Size(111, 49)
        Me.ButtAddMoneyToGroup.TabIndex = 24
        Me.ButtAddMoneyToGroup.Text = "Начисляване на суми по партньори"
        Me.ButtAddMoneyToGroup.UseVisualStyleBackColor = True
        '
        'GroupBoxPartners
        '
        Me.GroupBoxPartners.Controls.Add(Me.SummAdvancePayment)
        Me.GroupBoxPartners.Controls.Add(Me.SumMarkedObligations)
        Me.GroupBoxPartners.Controls.Add(Me.LabelTodate)
        Me.GroupBoxPartners.Controls.Add(Me.DateTimePicker1)
        Me.GroupBoxPartners.Controls.Add(Me.LabelTotalMarked)
        Me.GroupBoxPartners.Controls.Add(Me.DataGridView1)
        Me.GroupBoxPartners.Controls.Add(Me.ButtDeMarkAll)
        Me.GroupBoxPartners.Controls.Add(Me.ButtMarkAll)
        Me.GroupBoxPartners.Location = New System.Drawing.Point(-2, 103)
        Me.GroupBoxPartners.Name = "GroupBoxPartners"
        Me.GroupBoxPartners.Size = New System.Drawing.Size(588, 367)
        Me.GroupBoxPartners.TabIndex = 23
        Me.GroupBoxPartners.TabStop = False
        Me.GroupBoxPartners.Text = "Партньори в Групата"
        '
        'DataGridView1
        '
        Me.DataGridView1.AllowUserToAddRows = False
        Me.DataGridView1.AllowUserToDeleteRows = False
        Me.DataGridView1.BackgroundColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.DataGridView1.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.DataGridView1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridView1.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Column1, Me.Column2, Me.Column3, Me.Column4, Me.AdvPayment})
        Me.DataGridView1.Location = New System.Drawing.Point(8, 46)
        Me.DataGridView1.Name = "DataGridView1"
        Me.DataGridView1.RowHeadersVisible = False
        Me.DataGridView1.Size = New System.Drawing.Size(573, 294)
        Me.DataGridView1.TabIndex = 7
        '
        'ButtDeMarkAll
        '
        Me.ButtDeMarkAll.Enabled = False
        Me.ButtDeMarkAll.Location = New System.Drawing.Point(510, 11)
        Me.ButtDeMarkAll.Name = "ButtDeMarkAll"
        Me.ButtDeMarkAll.Size = New System.Drawing.Size(71, 34)
        Me.ButtDeMarkAll.TabIndex = 6
        Me.ButtDeMarkAll.Text = "Размарк Всички"
        Me.ButtDeMarkAll.UseVisualStyleBackColor = True
        '
        'ButtMarkAll
        '
        Me.ButtMarkAll.Enabled = False
        Me.ButtMarkAll.Location = New System.Drawing.Point(434, 11)
        Me.ButtMarkAll.Name = "ButtMarkAll"
        Me.ButtMarkAll.Size = New System.Drawing.Size(68, 34)
        Me.ButtMarkAll.TabIndex = 5
        Me.ButtMarkAll.Text = "Марк Всички"
        Me.ButtMarkAll.UseVisualStyleBackColor = True
        '
        'Timer2
        '
        Me.Timer2.Interval = 1000
        '
        'ButtCreateEditScript
        '
        Me.ButtCreateEditScript.Location = New System.Drawing.Point(592, 296)
        Me.ButtCreateEditScript.Name = "ButtCreateEditScript"
        Me.ButtCreateEditScript.Size = New System.Drawing.Size(111, 48)
        Me.ButtCreateEditScript.TabIndex = 34
        Me.ButtCreateEditScript.Text = "Създаване / Редактиране на скриптове"
        Me.ButtCreateEditScript.UseVisualStyleBackColor = True
        '
        'ButtRefresh
        '
        Me.ButtRefresh.BackgroundImage = My.Resources.Resources.refresh_icon
        Me.ButtRefresh.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.ButtRefresh.Location = New System.Drawing.Point(345, 35)
        Me.ButtRefresh.Name = "ButtRefresh"
        Me.ButtRefresh.Size = New System.Drawing.Size(63, 56)
        Me.ButtRefresh.TabIndex = 26
        Me.ButtRefresh.UseVisualStyleBackColor = True
        '
        'Column1
        '
        Me.Column1.HeaderText = "Марк"
        Me.Column1.Name = "Column1"
        Me.Column1.Width = 60
        '
        'Column2
        '
        Me.Column2.HeaderText = "Партньор"
        Me.Column2.Name = "Column2"
        Me.Column2.Width = 310
        '
        'Column3
        '
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        DataGridViewCellStyle1.NullValue = Nothing
        Me.Column3.DefaultCellStyle = DataGridViewCellStyle1
        Me.Column3.HeaderText = "Задължение"
        Me.Column3.Name = "Column3"
        '
        'Column4
        '
        Me.Column4.HeaderText = "ID"
        Me.Column4.Name = "Column4"
        Me.Column4.Visible = False
        '
        'AdvPayment
        '
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        DataGridViewCellStyle2.NullValue = Nothing
        Me.AdvPayment.DefaultCellStyle = DataGridViewCellStyle2
        Me.AdvPayment.HeaderText = "Авансово Плащане"
        Me.AdvPayment.Name = "AdvPayment"
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(715, 476)
        Me.Controls.Add(Me.ButtCreateEditScript)
        Me.Controls.Add(Me.GroupBoxLanguage)
        Me.Controls.Add(Me.ButtCheckOut)
        Me.Controls.Add(Me.LabelChooseObject)
        Me.Controls.Add(Me.Objects)
        Me.Controls.Add(Me.ButtRefresh)
        Me.Controls.Add(Me.LabelChoosePartner)
        Me.Controls.Add(Me.ButtMinusMoneyToGroup)
        Me.Controls.Add(Me.BoxPartnersName)
        Me.Controls.Add(Me.ButtAddMoneyToGroup)
        Me.Controls.Add(Me.GroupBoxPartners)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "Form1"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Form1"
        Me.GroupBoxLanguage.ResumeLayout(False)
        Me.GroupBoxLanguage.PerformLayout()
        Me.GroupBoxPartners.ResumeLayout(False)
        Me.GroupBoxPartners.PerformLayout()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents RadioButtonEN As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonRU As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBoxLanguage As System.Windows.Forms.GroupBox
    Friend WithEvents RadioButtonBG As System.Windows.Forms.RadioButton
    Friend WithEvents ButtCheckOut As System.Windows.Forms.Button
    Friend WithEvents LabelChooseObject As System.Windows.Forms.Label
    Friend WithEvents Objects As System.Windows.Forms.ComboBox
    Friend WithEvents ButtRefresh As System.Windows.Forms.Button
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents SummAdvancePayment As System.Windows.Forms.TextBox
    Friend WithEvents LabelChoosePartner As System.Windows.Forms.CheckBox
    Friend WithEvents SumMarkedObligations As System.Windows.Forms.TextBox
    Friend WithEvents LabelTodate As System.Windows.Forms.Label
    Friend WithEvents ButtMinusMoneyToGroup As System.Windows.Forms.Button
    Friend WithEvents DateTimePicker1 As System.Windows.Forms.DateTimePicker
    Friend WithEvents LabelTotalMarked As System.Windows.Forms.Label
    Friend WithEvents BoxPartnersName As System.Windows.Forms.TextBox
    Friend WithEvents ButtAddMoneyToGroup As System.Windows.Forms.Button
    Friend WithEvents GroupBoxPartners As System.Windows.Forms.GroupBox
    Friend WithEvents DataGridView1 As System.Windows.Forms.DataGridView
    Friend WithEvents ButtDeMarkAll As System.Windows.Forms.Button
    Friend WithEvents ButtMarkAll As System.Windows.Forms.Button
    Friend WithEvents Timer2 As System.Windows.Forms.Timer
    Friend WithEvents ButtCreateEditScript As System.Windows.Forms.Button
    Friend WithEvents RadioButtonRO As System.Windows.Forms.RadioButton
    Friend WithEvents Column1 As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents Column2 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column3 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column4 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents AdvPayment As System.Windows.Forms.DataGridViewTextBoxColumn

End Class
