<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Operation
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
        Dim DataGridViewCellStyle7 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle8 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Operation))
        Me.ButtSave = New System.Windows.Forms.Button()
        Me.ButtCancel = New System.Windows.Forms.Button()
        Me.LblPartner = New System.Windows.Forms.Label()
        Me.LblObject = New System.Windows.Forms.Label()
        Me.lblUser = New System.Windows.Forms.Label()
        Me.LblNote = New System.Windows.Forms.Label()
        Me.BoxOperator = New System.Windows.Forms.TextBox()
        Me.BoxObject = New System.Windows.Forms.TextBox()
        Me.BoxPartner = New System.Windows.Forms.TextBox()
        Me.BoxNote = New System.Windows.Forms.TextBox()
        Me.DataGridView1 = New System.Windows.Forms.DataGridView()
        Me.lblDocNum = New System.Windows.Forms.Label()
        Me.BoxSum = New System.Windows.Forms.TextBox()
        Me.BoxVat = New System.Windows.Forms.TextBox()
        Me.BoxTotal = New System.Windows.Forms.TextBox()
        Me.PaymentBox = New System.Windows.Forms.GroupBox()
        Me.ComboPaymentTypes = New System.Windows.Forms.ComboBox()
        Me.lblSum = New System.Windows.Forms.Label()
        Me.BoxPayedSum = New System.Windows.Forms.TextBox()
        Me.ComboPartners = New System.Windows.Forms.ComboBox()
        Me.ComboObjects = New System.Windows.Forms.ComboBox()
        Me.ComboUsers = New System.Windows.Forms.ComboBox()
        Me.LblStrDocNum = New System.Windows.Forms.Label()
        Me.ID = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn1 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn2 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn3 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn4 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.PriceIn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.PriceOut = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.TOO = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Suma = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Code = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Barcode1 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Catalog1 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.VatValue = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.VatIN = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.VatOut = New System.Windows.Forms.DataGridViewTextBoxColumn()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PaymentBox.SuspendLayout()
        Me.SuspendLayout()
        '
        'ButtSave
        '
        Me.ButtSave.Location = New System.Drawing.Point(680, 422)
        Me.ButtSave.Name = "ButtSave"
        Me.ButtSave.Size = New System.Drawing.Size(75, 23)
        Me.ButtSave.TabIndex = 22
        Me.ButtSave.Text = "Запис"
        Me.ButtSave.UseVisualStyleBackColor = True
        '
        'ButtCancel
        '
        Me.ButtCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.ButtCancel.Location = New System.Drawing.Point(761, 422)
        Me.ButtCancel.Name = "ButtCancel"
        Me.ButtCancel.Size = New System.Drawing.Size(75, 23)
        Me.ButtCancel.TabIndex = 23
        Me.ButtCancel.Text = "Отказ"
        Me.ButtCancel.UseVisualStyleBackColor = True
        '
        'LblPartner
        '
        Me.LblPartner.AutoSize = True
        Me.LblPartner.Location = New System.Drawing.Point(30, 22)
        Me.LblPartner.Name = "LblPartner"
        Me.LblPartner.Size = New System.Drawing.Size(56, 13)
        Me.LblPartner.TabIndex = 24
        Me.LblPartner.Text = "Партньор"
        '
        'LblObject
        '
        Me.LblObject.AutoSize = True
        Me.LblObject.Location = New System.Drawing.Point(30, 52)
        Me.LblObject.Name = "LblObject"
        Me.LblObject.Size = New System.Drawing.Size(38, 13)
        Me.LblObject.TabIndex = 25
        Me.LblObject.Text = "Обект"
        '
        'lblUser
        '
        Me.lblUser.AutoSize = True
        Me.lblUser.Location = New System.Drawing.Point(30, 82)
        Me.lblUser.Name = "lblUser"
        Me.lblUser.Size = New System.Drawing.Size(67, 13)
        Me.lblUser.TabIndex = 26
        Me.lblUser.Text = "Потребител"
        '
        'LblNote
        '
        Me.LblNote.AutoSize = True
        Me.LblNote.Location = New System.Drawing.Point(4, 403)
        Me.LblNote.Name = "LblNote"
        Me.LblNote.Size = New System.Drawing.Size(64, 13)
        Me.LblNote.TabIndex = 27
        Me.LblNote.Text = "Забележка"
        '
        'BoxOperator
        '
        Me.BoxOperator.Location = New System.Drawing.Point(108, 79)
        Me.BoxOperator.MaxLength = 254
        Me.BoxOperator.Name = "BoxOperator"
        Me.BoxOperator.Size = New System.Drawing.Size(291, 20)
        Me.BoxOperator.TabIndex = 28
        '
        'BoxObject
        '
        Me.BoxObject.Location = New System.Drawing.Point(108, 49)
        Me.BoxObject.MaxLength = 254
        Me.BoxObject.Name = "BoxObject"
        Me.BoxObject.Size = New System.Drawing.Size(291, 20)
        Me.BoxObject.TabIndex = 30
        '
        'BoxPartner
        '
        Me.BoxPartner.Location = New System.Drawing.Point(108, 19)
        Me.BoxPartner.MaxLength = 254
        Me.BoxPartner.Name = "BoxPartner"
        Me.BoxPartner.Size = New System.Drawing.Size(291, 20)
        Me.BoxPartner.TabIndex = 31
        '
        'BoxNote
        '
        Me.BoxNote.Location = New System.Drawing.Point(3, 419)
        Me.BoxNote.MaxLength = 253
        Me.BoxNote.Multiline = True
        Me.BoxNote.Name = "BoxNote"
        Me.BoxNote.Size = New System.Drawing.Size(353, 32)
        Me.BoxNote.TabIndex = 34
        '
        'DataGridView1
        '
        Me.DataGridView1.AllowUserToAddRows = False
        Me.DataGridView1.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.DataGridView1.BackgroundColor = System.Drawing.Color.White
        Me.DataGridView1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridView1.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.ID, Me.DataGridViewTextBoxColumn1, Me.DataGridViewTextBoxColumn2, Me.DataGridViewTextBoxColumn3, Me.DataGridViewTextBoxColumn4, Me.PriceIn, Me.PriceOut, Me.TOO, Me.Suma, Me.Code, Me.Barcode1, Me.Catalog1, Me.VatValue, Me.VatIN, Me.VatOut})
        Me.DataGridView1.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnF2
        Me.DataGridView1.Location = New System.Drawing.Point(6, 105)
        Me.DataGridView1.Name = "DataGridView1"
        Me.DataGridView1.RowHeadersWidth = 15
        Me.DataGridView1.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.DataGridView1.Size = New System.Drawing.Size(839, 295)
        Me.DataGridView1.TabIndex = 35
        '
        'lblDocNum
        '
        Me.lblDocNum.AutoSize = True
        Me.lblDocNum.Font = New System.Drawing.Font("Times New Roman", 15.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.lblDocNum.Location = New System.Drawing.Point(446, 49)
        Me.lblDocNum.Name = "lblDocNum"
        Me.lblDocNum.Size = New System.Drawing.Size(120, 24)
        Me.lblDocNum.TabIndex = 36
        Me.lblDocNum.Text = "0000000000"
        Me.lblDocNum.Visible = False
        '
        'BoxSum
        '
        Me.BoxSum.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BoxSum.BackColor = System.Drawing.Color.White
        Me.BoxSum.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.BoxSum.Enabled = False
        Me.BoxSum.Font = New System.Drawing.Font("Times New Roman", 15.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.BoxSum.Location = New System.Drawing.Point(581, 10)
        Me.BoxSum.MaxLength = 254
        Me.BoxSum.Name = "BoxSum"
        Me.BoxSum.Size = New System.Drawing.Size(261, 25)
        Me.BoxSum.TabIndex = 40
        Me.BoxSum.Text = "Сума:"
        Me.BoxSum.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'BoxVat
        '
        Me.BoxVat.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BoxVat.BackColor = System.Drawing.Color.White
        Me.BoxVat.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.BoxVat.Enabled = False
        Me.BoxVat.Font = New System.Drawing.Font("Times New Roman", 15.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.BoxVat.Location = New System.Drawing.Point(581, 40)
        Me.BoxVat.MaxLength = 254
        Me.BoxVat.Name = "BoxVat"
        Me.BoxVat.Size = New System.Drawing.Size(261, 25)
        Me.BoxVat.TabIndex = 41
        Me.BoxVat.Text = "ДДС:"
        Me.BoxVat.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'BoxTotal
        '
        Me.BoxTotal.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BoxTotal.BackColor = System.Drawing.Color.White
        Me.BoxTotal.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.BoxTotal.Enabled = False
        Me.BoxTotal.Font = New System.Drawing.Font("Times New Roman", 15.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.BoxTotal.Location = New System.Drawing.Point(581, 71)
        Me.BoxTotal.MaxLength = 254
        Me.BoxTotal.Name = "BoxTotal"
        Me.BoxTotal.Size = New System.Drawing.Size(261, 25)
        Me.BoxTotal.TabIndex = 42
        Me.BoxTotal.Text = "Тотал:"
        Me.BoxTotal.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'PaymentBox
        '
        Me.PaymentBox.Controls.Add(Me.ComboPaymentTypes)
        Me.PaymentBox.Controls.Add(Me.lblSum)
        Me.PaymentBox.Controls.Add(Me.BoxPayedSum)
        Me.PaymentBox.Location = New System.Drawing.Point(379, 408)
        Me.PaymentBox.Name = "PaymentBox"
        Me.PaymentBox.Size = New System.Drawing.Size(295, 50)
        Me.PaymentBox.TabIndex = 43
        Me.PaymentBox.TabStop = False
        Me.PaymentBox.Text = "Разплащане"
        '
        'ComboPaymentTypes
        '
        Me.ComboPaymentTypes.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboPaymentTypes.FormattingEnabled = True
        Me.ComboPaymentTypes.Location = New System.Drawing.Point(129, 18)
        Me.ComboPaymentTypes.Name = "ComboPaymentTypes"
        Me.ComboPaymentTypes.Size = New System.Drawing.Size(160, 21)
        Me.ComboPaymentTypes.TabIndex = 45
        '
        'lblSum
        '
        Me.lblSum.AutoSize = True
        Me.lblSum.Location = New System.Drawing.Point(6, 22)
        Me.lblSum.Name = "lblSum"
        Me.lblSum.Size = New System.Drawing.Size(33, 13)
        Me.lblSum.TabIndex = 44
        Me.lblSum.Text = "Сума"
        '
        'BoxPayedSum
        '
        Me.BoxPayedSum.Location = New System.Drawing.Point(48, 19)
        Me.BoxPayedSum.MaxLength = 15
        Me.BoxPayedSum.Name = "BoxPayedSum"
        Me.BoxPayedSum.Size = New System.Drawing.Size(75, 20)
        Me.BoxPayedSum.TabIndex = 44
        Me.BoxPayedSum.Text = "0.00"
        Me.BoxPayedSum.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'ComboPartners
        '
        Me.ComboPartners.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.ComboPartners.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems
        Me.ComboPartners.FormattingEnabled = True
        Me.ComboPartners.Location = New System.Drawing.Point(108, 19)
        Me.ComboPartners.Name = "ComboPartners"
        Me.ComboPartners.Size = New System.Drawing.Size(291, 21)
        Me.ComboPartners.TabIndex = 46
        '
        'ComboObjects
        '
        Me.ComboObjects.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.ComboObjects.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems
        Me.ComboObjects.FormattingEnabled = True
        Me.ComboObjects.Location = New System.Drawing.Point(108, 49)
        Me.ComboObjects.Name = "ComboObjects"
        Me.ComboObjects.Size = New System.Drawing.Size(291, 21)
        Me.ComboObjects.TabIndex = 47
        '
        'ComboUsers
        '
        Me.ComboUsers.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.ComboUsers.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems
        Me.ComboUsers.FormattingEnabled = True
        Me.ComboUsers.Location = New System.Drawing.Point(108, 79)
        Me.ComboUsers.Name = "ComboUsers"
        Me.ComboUsers.Size = New System.Drawing.Size(291, 21)
        Me.ComboUsers.TabIndex = 48
        '
        'LblStrDocNum
        '
        Me.LblStrDocNum.AutoSize = True
        Me.LblStrDocNum.Font = New System.Drawing.Font("Times New Roman", 15.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.LblStrDocNum.Location = New System.Drawing.Point(451, 20)
        Me.LblStrDocNum.Name = "LblStrDocNum"
        Me.LblStrDocNum.Size = New System.Drawing.Size(102, 24)
        Me.LblStrDocNum.TabIndex = 49
        Me.LblStrDocNum.Text = "Документ"
        Me.LblStrDocNum.Visible = False
        '
        'ID
        '
        Me.ID.FillWeight = 25.0!
        Me.ID.HeaderText = "ID"
        Me.ID.MaxInputLength = 20
        Me.ID.MinimumWidth = 25
        Me.ID.Name = "ID"
        Me.ID.Visible = False
        '
        'DataGridViewTextBoxColumn1
        '
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.DataGridViewTextBoxColumn1.DefaultCellStyle = DataGridViewCellStyle1
        Me.DataGridViewTextBoxColumn1.FillWeight = 25.0!
        Me.DataGridViewTextBoxColumn1.HeaderText = "№"
        Me.DataGridViewTextBoxColumn1.MaxInputLength = 15
        Me.DataGridViewTextBoxColumn1.MinimumWidth = 25
        Me.DataGridViewTextBoxColumn1.Name = "DataGridViewTextBoxColumn1"
        Me.DataGridViewTextBoxColumn1.ReadOnly = True
        '
        'DataGridViewTextBoxColumn2
        '
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        Me.DataGridViewTextBoxColumn2.DefaultCellStyle = DataGridViewCellStyle2
        Me.DataGridViewTextBoxColumn2.FillWeight = 180.0!
        Me.DataGridViewTextBoxColumn2.HeaderText = "Стока"
        Me.DataGridViewTextBoxColumn2.MaxInputLength = 255
        Me.DataGridViewTextBoxColumn2.MinimumWidth = 180
        Me.DataGridViewTextBoxColumn2.Name = "DataGridViewTextBoxColumn2"
        Me.DataGridViewTextBoxColumn2.ReadOnly = True
        '
        'DataGridViewTextBoxColumn3
        '
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        Me.DataGridViewTextBoxColumn3.DefaultCellStyle = DataGridViewCellStyle3
        Me.DataGridViewTextBoxColumn3.FillWeight = 40.0!
        Me.DataGridViewTextBoxColumn3.HeaderText = "Мярка"
        Me.DataGridViewTextBoxColumn3.MaxInputLength = 255
        Me.DataGridViewTextBoxColumn3.MinimumWidth = 40
        Me.DataGridViewTextBoxColumn3.Name = "DataGridViewTextBoxColumn3"
        Me.DataGridViewTextBoxColumn3.ReadOnly = True
        '
        'DataGridViewTextBoxColumn4
        '
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        DataGridViewCellStyle4.Format = "N3"
        DataGridViewCellStyle4.NullValue = Nothing
        Me.DataGridViewTextBoxColumn4.DefaultCellStyle = DataGridViewCellStyle4
        Me.DataGridViewTextBoxColumn4.FillWeight = 70.0!
        Me.DataGridViewTextBoxColumn4.HeaderText = "Кол."
        Me.DataGridViewTextBoxColumn4.MaxInputLength = 20
        Me.DataGridViewTextBoxColumn4.MinimumWidth = 70
        Me.DataGridViewTextBoxColumn4.Name = "DataGridViewTextBoxColumn4"
        '
        'PriceIn
        '
        DataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        DataGridViewCellStyle5.Format = "N2"
        DataGridViewCellStyle5.NullValue = Nothing
        Me.PriceIn.DefaultCellStyle = DataGridViewCellStyle5
        Me.PriceIn.FillWeight = 90.0!
        Me.PriceIn.HeaderText = "Дост.Цена"
        Me.PriceIn.MaxInputLength = 20
        Me.PriceIn.MinimumWidth = 90
        Me.PriceIn.Name = "PriceIn"
        '
        'PriceOut
        '
        DataGridViewCellStyle6.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        DataGridViewCellStyle6.Format = "N2"
        DataGridViewCellStyle6.NullValue = Nothing
        Me.PriceOut.DefaultCellStyle = DataGridViewCellStyle6
        Me.PriceOut.FillWeight = 70.0!
        Me.PriceOut.HeaderText = "Прод.Цена"
        Me.PriceOut.MaxInputLength = 20
        Me.PriceOut.MinimumWidth = 70
        Me.PriceOut.Name = "PriceOut"
        '
        'TOO
        '
        DataGridViewCellStyle7.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        DataGridViewCellStyle7.Format = "N1"
        DataGridViewCellStyle7.NullValue = Nothing
        Me.TOO.DefaultCellStyle = DataGridViewCellStyle7
        Me.TOO.FillWeight = 40.0!
        Me.TOO.HeaderText = "Т.О."
        Me.TOO.MaxInputLength = 10
        Me.TOO.MinimumWidth = 40
        Me.TOO.Name = "TOO"
        '
        'Suma
        '
        DataGridViewCellStyle8.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        DataGridViewCellStyle8.Format = "N2"
        DataGridViewCellStyle8.NullValue = Nothing
        Me.Suma.DefaultCellStyle = DataGridViewCellStyle8
        Me.Suma.FillWeight = 70.0!
        Me.Suma.HeaderText = "Сума"
        Me.Suma.MaxInputLength = 20
        Me.Suma.MinimumWidth = 70
        Me.Suma.Name = "Suma"
        Me.Suma.ReadOnly = True
        '
        'Code
        '
        Me.Code.HeaderText = "Code"
        Me.Code.MaxInputLength = 255
        Me.Code.Name = "Code"
        Me.Code.ReadOnly = True
        Me.Code.Visible = False
        '
        'Barcode1
        '
        Me.Barcode1.HeaderText = "Barcode1"
        Me.Barcode1.MaxInputLength = 255
        Me.Barcode1.Name = "Barcode1"
        Me.Barcode1.ReadOnly = True
        Me.Barcode1.Visible = False
        '
        'Catalog1
        '
        Me.Catalog1.HeaderText = "Catalog1"
        Me.Catalog1.MaxInputLength = 255
        Me.Catalog1.Name = "Catalog1"
        Me.Catalog1.ReadOnly = True
        Me.Catalog1.Visible = False
        '
        'VatValue
        '
        Me.VatValue.FillWeight = 50.0!
        Me.VatValue.HeaderText = "VatValue"
        Me.VatValue.MaxInputLength = 10
        Me.VatValue.MinimumWidth = 50
        Me.VatValue.Name = "VatValue"
        Me.VatValue.Visible = False
        '
        'VatIN
        '
        Me.VatIN.FillWeight = 50.0!
        Me.VatIN.HeaderText = "VatIN"
        Me.VatIN.MaxInputLength = 20
        Me.VatIN.MinimumWidth = 50
        Me.VatIN.Name = "VatIN"
        Me.VatIN.Visible = False
        '
        'VatOut
        '
        Me.VatOut.FillWeight = 50.0!
        Me.VatOut.HeaderText = "VatOut"
        Me.VatOut.MaxInputLength = 20
        Me.VatOut.MinimumWidth = 50
        Me.VatOut.Name = "VatOut"
        Me.VatOut.Visible = False
        '
        'Operation
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(848, 463)
        Me.Controls.Add(Me.LblStrDocNum)
        Me.Controls.Add(Me.ComboUsers)
        Me.Controls.Add(Me.ComboObjects)
        Me.Controls.Add(Me.ComboPartners)
        Me.Controls.Add(Me.PaymentBox)
        Me.Controls.Add(Me.BoxTotal)
        Me.Controls.Add(Me.BoxVat)
        Me.Controls.Add(Me.BoxSum)
        Me.Controls.Add(Me.lblDocNum)
        Me.Controls.Add(Me.DataGridView1)
        Me.Controls.Add(Me.BoxNote)
        Me.Controls.Add(Me.BoxPartner)
        Me.Controls.Add(Me.BoxObject)
        Me.Controls.Add(Me.BoxOperator)
        Me.Controls.Add(Me.LblNote)
        Me.Controls.Add(Me.lblUser)
        Me.Controls.Add(Me.LblObject)
        Me.Controls.Add(Me.LblPartner)
        Me.Controls.Add(Me.ButtSave)
        Me.Controls.Add(Me.ButtCancel)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(864, 501)
        Me.Name = "Operation"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Operation"
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PaymentBox.ResumeLayout(False)
        Me.PaymentBox.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ButtSave As System.Windows.Forms.Button
    Friend WithEvents ButtCancel As System.Windows.Forms.Button
    Friend WithEvents LblPartner As System.Windows.Forms.Label
    Friend WithEvents LblObject As System.Windows.Forms.Label
    Friend WithEvents lblUser As System.Windows.Forms.Label
    Friend WithEvents LblNote As System.Windows.Forms.Label
    Friend WithEvents BoxOperator As System.Windows.Forms.TextBox
    Friend WithEvents BoxObject As System.Windows.Forms.TextBox
    Friend WithEvents BoxPartner As System.Windows.Forms.TextBox
    Friend WithEvents BoxNote As System.Windows.Forms.TextBox
    Friend WithEvents DataGridView1 As System.Windows.Forms.DataGridView
    Friend WithEvents lblDocNum As System.Windows.Forms.Label
    Friend WithEvents BoxSum As System.Windows.Forms.TextBox
    Friend WithEvents BoxVat As System.Windows.Forms.TextBox
    Friend WithEvents BoxTotal As System.Windows.Forms.TextBox
    Friend WithEvents PaymentBox As System.Windows.Forms.GroupBox
    Friend WithEvents BoxPayedSum As System.Windows.Forms.TextBox
    Friend WithEvents lblSum As System.Windows.Forms.Label
    Friend WithEvents ComboPaymentTypes As System.Windows.Forms.ComboBox
    Friend WithEvents ComboPartners As System.Windows.Forms.ComboBox
    Friend WithEvents ComboObjects As System.Windows.Forms.ComboBox
    Friend WithEvents ComboUsers As System.Windows.Forms.ComboBox
    Friend WithEvents LblStrDocNum As System.Windows.Forms.Label
    Friend WithEvents ID As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn1 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn2 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn3 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn4 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents PriceIn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents PriceOut As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents TOO As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Suma As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Code As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Barcode1 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Catalog1 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents VatValue As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents VatIN As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents VatOut As System.Windows.Forms.DataGridViewTextBoxColumn
End Class
