Partial Class Main
    Inherits System.Windows.Forms.Form

    'NOTE: следующая процедура является обязательной для конструктора форм Windows Forms
    'Для ее изменения используйте конструктор форм Windows Form.  
    'Не изменяйте ее в редакторе исходного кода.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim DataGridViewCellStyle23 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle41 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle42 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle43 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle44 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle45 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle46 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle24 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle25 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle26 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle12 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle13 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle14 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle15 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle16 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle17 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle18 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle19 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle20 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Me.CheckPrint = New System.Windows.Forms.CheckBox
        Me.ButtOK = New System.Windows.Forms.Button
        Me.ComboPrinters = New System.Windows.Forms.ComboBox
        Me.ComboPeriod = New System.Windows.Forms.ComboBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.CheckXMlExport = New System.Windows.Forms.CheckBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.ComboYear = New System.Windows.Forms.ComboBox
        Me.DataGridLicenses = New System.Windows.Forms.DataGridView
        Me.Serial = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Number = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DateFrom = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DateTo = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Type = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.License = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.ButtRefreshLicenses = New System.Windows.Forms.Button
        Me.ButtCancel = New System.Windows.Forms.Button
        Me.ButtSave = New System.Windows.Forms.Button
        Me.ButtDelLicense = New System.Windows.Forms.Button
        Me.ButtEditLicense = New System.Windows.Forms.Button
        Me.ButtAddLicense = New System.Windows.Forms.Button
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.ButtRefreshLicensesSuppliers = New System.Windows.Forms.Button
        Me.ButtAddSupplierToTable = New System.Windows.Forms.Button
        Me.ComboPartners = New System.Windows.Forms.ComboBox
        Me.ButtCancelSupplier = New System.Windows.Forms.Button
        Me.ButtSaveSupplier = New System.Windows.Forms.Button
        Me.ButtDelLicenseSupplier = New System.Windows.Forms.Button
        Me.ButtEditLicenseSupplier = New System.Windows.Forms.Button
        Me.ButtAddLicenseSupplier = New System.Windows.Forms.Button
        Me.DataGridLicensesSuppliers = New System.Windows.Forms.DataGridView
        Me.GroupBox3 = New System.Windows.Forms.GroupBox
        Me.ButtRefresh = New System.Windows.Forms.Button
        Me.LblPhone = New System.Windows.Forms.Label
        Me.LblEmail = New System.Windows.Forms.Label
        Me.ButtChangeAddress = New System.Windows.Forms.Button
        Me.LblKPP = New System.Windows.Forms.Label
        Me.LblNN = New System.Windows.Forms.Label
        Me.LblCompany = New System.Windows.Forms.Label
        Me.LblAccountant = New System.Windows.Forms.Label
        Me.LblMol = New System.Windows.Forms.Label
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.ButtReadObjects = New System.Windows.Forms.Button
        Me.GroupBox4 = New System.Windows.Forms.GroupBox
        Me.BoxCorrectionNumber = New System.Windows.Forms.TextBox
        Me.Label5 = New System.Windows.Forms.Label
        Me.CheckChange = New System.Windows.Forms.CheckBox
        Me.CheckFirstDecl = New System.Windows.Forms.CheckBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.CbDeclarationType = New System.Windows.Forms.ComboBox
        Me.GroupBox5 = New System.Windows.Forms.GroupBox
        Me.TextBox2 = New System.Windows.Forms.TextBox
        Me.TextBox1 = New System.Windows.Forms.TextBox
        Me.ButtDeleteObject = New System.Windows.Forms.Button
        Me.DataGridObjects = New System.Windows.Forms.DataGridView
        Me.Id = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.ObjectiD = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.NName = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Address = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.KPPPP = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.ButtEditObject = New System.Windows.Forms.Button
        Me.ButtAddObject = New System.Windows.Forms.Button
        Me.BackgroundWorker1 = New System.ComponentModel.BackgroundWorker
        Me.LabelInfo = New System.Windows.Forms.Label
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.DataGridViewTextBoxColumn1 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DataGridViewTextBoxColumn2 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DataGridViewTextBoxColumn3 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DataGridViewTextBoxColumn4 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DataGridViewTextBoxColumn5 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DataGridViewTextBoxColumn6 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Supplyer = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.SupplierID = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.INNN = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.KPPP = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Producer = New System.Windows.Forms.DataGridViewCheckBoxColumn
        CType(Me.DataGridLicenses, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        CType(Me.DataGridLicensesSuppliers, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.GroupBox5.SuspendLayout()
        CType(Me.DataGridObjects, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'CheckPrint
        '
        Me.CheckPrint.AutoSize = True
        Me.CheckPrint.Location = New System.Drawing.Point(590, 565)
        Me.CheckPrint.Name = "CheckPrint"
        Me.CheckPrint.Size = New System.Drawing.Size(62, 17)
        Me.CheckPrint.TabIndex = 2
        Me.CheckPrint.Text = "Печать"
        Me.CheckPrint.UseVisualStyleBackColor = True
        '
        'ButtOK
        '
        Me.ButtOK.Location = New System.Drawing.Point(622, 588)
        Me.ButtOK.Name = "ButtOK"
        Me.ButtOK.Size = New System.Drawing.Size(98, 23)
        Me.ButtOK.TabIndex = 3
        Me.ButtOK.Text = "OK"
        Me.ButtOK.UseVisualStyleBackColor = True
        '
        'ComboPrinters
        '
        Me.ComboPrinters.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.ComboPrinters.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems
        Me.ComboPrinters.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboPrinters.Enabled = False
        Me.ComboPrinters.FormattingEnabled = True
        Me.ComboPrinters.Items.AddRange(New Object() {"Коми"})
        Me.ComboPrinters.Location = New System.Drawing.Point(71, 563)
        Me.ComboPrinters.Name = "ComboPrinters"
        Me.ComboPrinters.Size = New System.Drawing.Size(503, 21)
        Me.ComboPrinters.TabIndex = 4
        '
        'ComboPeriod
        '
        Me.ComboPeriod.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.ComboPeriod.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems
        Me.ComboPeriod.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboPeriod.FormattingEnabled = True
        Me.ComboPeriod.Items.AddRange(New Object() {"I квартал", "II квартал", "III квартал", "IV квартал"})
        Me.ComboPeriod.Location = New System.Drawing.Point(139, 110)
        Me.ComboPeriod.Name = "ComboPeriod"
        Me.ComboPeriod.Size = New System.Drawing.Size(126, 21)
        Me.ComboPeriod.TabIndex = 5
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(84, 114)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(45, 13)
        Me.Label2.TabIndex = 6
        Me.Label2.Text = "Период"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(15, 566)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(50, 13)
        Me.Label3.TabIndex = 7
        Me.Label3.Text = "Принтер"
        '
        'CheckXMlExport
        '
        Me.CheckXMlExport.AutoSize = True
        Me.CheckXMlExport.Location = New System.Drawing.Point(658, 564)
        Me.CheckXMlExport.Name = "CheckXMlExport"
        Me.CheckXMlExport.Size = New System.Drawing.Size(93, 17)
        Me.CheckXMlExport.TabIndex = 8
        Me.CheckXMlExport.Text = "Экспорт XML"
        Me.CheckXMlExport.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(328, 114)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(25, 13)
        Me.Label4.TabIndex = 9
        Me.Label4.Text = "Год"
        '
        'ComboYear
        '
        Me.ComboYear.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.ComboYear.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems
        Me.ComboYear.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboYear.FormattingEnabled = True
        Me.ComboYear.Items.AddRange(New Object() {"2012", "2013", "2014", "2015", "2016", "2017", "2018", "2019", "2020"})
        Me.ComboYear.Location = New System.Drawing.Point(356, 110)
        Me.ComboYear.Name = "ComboYear"
        Me.ComboYear.Size = New System.Drawing.Size(93, 21)
        Me.ComboYear.TabIndex = 10
        '
        'DataGridLicenses
        '
        Me.DataGridLicenses.AllowUserToAddRows = False
        Me.DataGridLicenses.AllowUserToDeleteRows = False
        Me.DataGridLicenses.AllowUserToResizeRows = False
        Me.DataGridLicenses.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.DataGridLicenses.BackgroundColor = System.Drawing.Color.White
        DataGridViewCellStyle23.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle23.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle23.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle23.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle23.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle23.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle23.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridLicenses.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle23
        Me.DataGridLicenses.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        ' The columns' ReadOnly is False: .NET ignores a column's ReadOnly set while its grid is read-only; Mono keeps it and the grid would stay read-only when the code opens it for editing.
        Me.DataGridLicenses.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Serial, Me.Number, Me.DateFrom, Me.DateTo, Me.Type, Me.License})
        DataGridViewCellStyle41.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle41.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle41.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle41.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle41.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle41.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle41.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DataGridLicenses.DefaultCellStyle = DataGridViewCellStyle41
        Me.DataGridLicenses.Location = New System.Drawing.Point(8, 40)
        Me.DataGridLicenses.Name = "DataGridLicenses"
        Me.DataGridLicenses.ReadOnly = True
        Me.DataGridLicenses.RowHeadersVisible = False
        Me.DataGridLicenses.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.DataGridLicenses.Size = New System.Drawing.Size(555, 99)
        Me.DataGridLicenses.TabIndex = 12
        '
        'Serial
        '
        DataGridViewCellStyle42.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.Serial.DefaultCellStyle = DataGridViewCellStyle42
        Me.Serial.FillWeight = 78.0!
        Me.Serial.HeaderText = "Серия"
        Me.Serial.MaxInputLength = 10
        Me.Serial.MinimumWidth = 78
        Me.Serial.Name = "Serial"
        Me.Serial.ReadOnly = False
        '
        'Number
        '
        DataGridViewCellStyle43.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.Number.DefaultCellStyle = DataGridViewCellStyle43
        Me.Number.FillWeight = 79.0!
        Me.Number.HeaderText = "Номер"
        Me.Number.MaxInputLength = 20
        Me.Number.MinimumWidth = 79
        Me.Number.Name = "Number"
        Me.Number.ReadOnly = False
        '
        'DateFrom
        '
        DataGridViewCellStyle44.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle44.Format = "d"
        DataGridViewCellStyle44.NullValue = Nothing
        Me.DateFrom.DefaultCellStyle = DataGridViewCellStyle44
        Me.DateFrom.FillWeight = 78.0!
        Me.DateFrom.HeaderText = "Дата выдачи"
        Me.DateFrom.MaxInputLength = 10
        Me.DateFrom.MinimumWidth = 78
        Me.DateFrom.Name = "DateFrom"
        Me.DateFrom.ReadOnly = False
        '
        'DateTo
        '
        DataGridViewCellStyle45.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle45.Format = "d"
        DataGridViewCellStyle45.NullValue = Nothing
        Me.DateTo.DefaultCellStyle = DataGridViewCellStyle45
        Me.DateTo.FillWeight = 78.0!
        Me.DateTo.HeaderText = "Дата окончания"
        Me.DateTo.MaxInputLength = 10
        Me.DateTo.MinimumWidth = 78
        Me.DateTo.Name = "DateTo"
        Me.DateTo.ReadOnly = False
        '
        'Type
        '
        DataGridViewCellStyle46.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.Type.DefaultCellStyle = DataGridViewCellStyle46
        Me.Type.FillWeight = 79.0!
        Me.Type.HeaderText = "Тип"
        Me.Type.MaxInputLength = 40
        Me.Type.MinimumWidth = 79
        Me.Type.Name = "Type"
        Me.Type.ReadOnly = False
        '
        'License
        '
        DataGridViewCellStyle24.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle24.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.License.DefaultCellStyle = DataGridViewCellStyle24
        Me.License.FillWeight = 78.0!
        Me.License.HeaderText = "Кем выдана"
        Me.License.MaxInputLength = 100
        Me.License.MinimumWidth = 78
        Me.License.Name = "License"
        Me.License.ReadOnly = False
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.ButtRefreshLicenses)
        Me.GroupBox1.Controls.Add(Me.ButtCancel)
        Me.GroupBox1.Controls.Add(Me.ButtSave)
        Me.GroupBox1.Controls.Add(Me.ButtDelLicense)
        Me.GroupBox1.Controls.Add(Me.ButtEditLicense)
        Me.GroupBox1.Controls.Add(Me.ButtAddLicense)
        Me.GroupBox1.Controls.Add(Me.DataGridLicenses)
        Me.GroupBox1.Location = New System.Drawing.Point(5, 132)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(569, 143)
        Me.GroupBox1.TabIndex = 13
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Лицензии "
        '
        'ButtRefreshLicenses
        '
        Me.ButtRefreshLicenses.BackgroundImage = Global.WarehouseProAlcoholicDeclarations.My.Resources.Resources.refresh_48
        Me.ButtRefreshLicenses.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.ButtRefreshLicenses.Font = New System.Drawing.Font("Symbol", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(2, Byte))
        Me.ButtRefreshLicenses.Location = New System.Drawing.Point(6, 15)
        Me.ButtRefreshLicenses.Name = "ButtRefreshLicenses"
        Me.ButtRefreshLicenses.Size = New System.Drawing.Size(27, 23)
        Me.ButtRefreshLicenses.TabIndex = 22
        Me.ToolTip1.SetToolTip(Me.ButtRefreshLicenses, "Добавить партнера")
        Me.ButtRefreshLicenses.UseVisualStyleBackColor = True
        '
        'ButtCancel
        '
        Me.ButtCancel.Location = New System.Drawing.Point(320, 15)
        Me.ButtCancel.Name = "ButtCancel"
        Me.ButtCancel.Size = New System.Drawing.Size(65, 23)
        Me.ButtCancel.TabIndex = 18
        Me.ButtCancel.Text = "Отказ"
        Me.ButtCancel.UseVisualStyleBackColor = True
        Me.ButtCancel.Visible = False
        '
        'ButtSave
        '
        Me.ButtSave.Location = New System.Drawing.Point(248, 15)
        Me.ButtSave.Name = "ButtSave"
        Me.ButtSave.Size = New System.Drawing.Size(65, 23)
        Me.ButtSave.TabIndex = 17
        Me.ButtSave.Text = "Запись"
        Me.ButtSave.UseVisualStyleBackColor = True
        Me.ButtSave.Visible = False
        '
        'ButtDelLicense
        '
        Me.ButtDelLicense.Location = New System.Drawing.Point(177, 15)
        Me.ButtDelLicense.Name = "ButtDelLicense"
        Me.ButtDelLicense.Size = New System.Drawing.Size(65, 23)
        Me.ButtDelLicense.TabIndex = 16
        Me.ButtDelLicense.Text = "Удалить"
        Me.ButtDelLicense.UseVisualStyleBackColor = True
        '
        'ButtEditLicense
        '
        Me.ButtEditLicense.Location = New System.Drawing.Point(105, 15)
        Me.ButtEditLicense.Name = "ButtEditLicense"
        Me.ButtEditLicense.Size = New System.Drawing.Size(66, 23)
        Me.ButtEditLicense.TabIndex = 15
        Me.ButtEditLicense.Text = "Изменить"
        Me.ButtEditLicense.UseVisualStyleBackColor = True
        '
        'ButtAddLicense
        '
        Me.ButtAddLicense.Location = New System.Drawing.Point(36, 15)
        Me.ButtAddLicense.Name = "ButtAddLicense"
        Me.ButtAddLicense.Size = New System.Drawing.Size(65, 23)
        Me.ButtAddLicense.TabIndex = 14
        Me.ButtAddLicense.Text = "Добавить"
        Me.ButtAddLicense.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.ButtRefreshLicensesSuppliers)
        Me.GroupBox2.Controls.Add(Me.ButtAddSupplierToTable)
        Me.GroupBox2.Controls.Add(Me.ComboPartners)
        Me.GroupBox2.Controls.Add(Me.ButtCancelSupplier)
        Me.GroupBox2.Controls.Add(Me.ButtSaveSupplier)
        Me.GroupBox2.Controls.Add(Me.ButtDelLicenseSupplier)
        Me.GroupBox2.Controls.Add(Me.ButtEditLicenseSupplier)
        Me.GroupBox2.Controls.Add(Me.ButtAddLicenseSupplier)
        Me.GroupBox2.Controls.Add(Me.DataGridLicensesSuppliers)
        Me.GroupBox2.Location = New System.Drawing.Point(5, 274)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(751, 152)
        Me.GroupBox2.TabIndex = 19
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Лицензии поставщиков/производителей "
        '
        'ButtRefreshLicensesSuppliers
        '
        Me.ButtRefreshLicensesSuppliers.BackgroundImage = Global.WarehouseProAlcoholicDeclarations.My.Resources.Resources.refresh_48
        Me.ButtRefreshLicensesSuppliers.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.ButtRefreshLicensesSuppliers.Font = New System.Drawing.Font("Symbol", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(2, Byte))
        Me.ButtRefreshLicensesSuppliers.Location = New System.Drawing.Point(8, 16)
        Me.ButtRefreshLicensesSuppliers.Name = "ButtRefreshLicensesSuppliers"
        Me.ButtRefreshLicensesSuppliers.Size = New System.Drawing.Size(27, 23)
        Me.ButtRefreshLicensesSuppliers.TabIndex = 23
        Me.ToolTip1.SetToolTip(Me.ButtRefreshLicensesSuppliers, "Добавить партнера")
        Me.ButtRefreshLicensesSuppliers.UseVisualStyleBackColor = True
        '
        'ButtAddSupplierToTable
        '
        Me.ButtAddSupplierToTable.BackgroundImage = Global.WarehouseProAlcoholicDeclarations.My.Resources.Resources.arrow_down_48
        Me.ButtAddSupplierToTable.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.ButtAddSupplierToTable.Font = New System.Drawing.Font("Symbol", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(2, Byte))
        Me.ButtAddSupplierToTable.Location = New System.Drawing.Point(715, 17)
        Me.ButtAddSupplierToTable.Name = "ButtAddSupplierToTable"
        Me.ButtAddSupplierToTable.Size = New System.Drawing.Size(27, 23)
        Me.ButtAddSupplierToTable.TabIndex = 21
        Me.ToolTip1.SetToolTip(Me.ButtAddSupplierToTable, "Добавить партнера")
        Me.ButtAddSupplierToTable.UseVisualStyleBackColor = True
        Me.ButtAddSupplierToTable.Visible = False
        '
        'ComboPartners
        '
        Me.ComboPartners.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.ComboPartners.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems
        Me.ComboPartners.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboPartners.FormattingEnabled = True
        Me.ComboPartners.Items.AddRange(New Object() {"I квартал", "I-II квартал", "I-II-III квартал", "I-II-III-IV квартал"})
        Me.ComboPartners.Location = New System.Drawing.Point(394, 18)
        Me.ComboPartners.Name = "ComboPartners"
        Me.ComboPartners.Size = New System.Drawing.Size(315, 21)
        Me.ComboPartners.TabIndex = 20
        Me.ComboPartners.Visible = False
        '
        'ButtCancelSupplier
        '
        Me.ButtCancelSupplier.Location = New System.Drawing.Point(319, 17)
        Me.ButtCancelSupplier.Name = "ButtCancelSupplier"
        Me.ButtCancelSupplier.Size = New System.Drawing.Size(65, 23)
        Me.ButtCancelSupplier.TabIndex = 18
        Me.ButtCancelSupplier.Text = "Отказ"
        Me.ButtCancelSupplier.UseVisualStyleBackColor = True
        Me.ButtCancelSupplier.Visible = False
        '
        'ButtSaveSupplier
        '
        Me.ButtSaveSupplier.Location = New System.Drawing.Point(247, 17)
        Me.ButtSaveSupplier.Name = "ButtSaveSupplier"
        Me.ButtSaveSupplier.Size = New System.Drawing.Size(65, 23)
        Me.ButtSaveSupplier.TabIndex = 17
        Me.ButtSaveSupplier.Text = "Запись"
        Me.ButtSaveSupplier.UseVisualStyleBackColor = True
        Me.ButtSaveSupplier.Visible = False
        '
        'ButtDelLicenseSupplier
        '
        Me.ButtDelLicenseSupplier.Location = New System.Drawing.Point(176, 17)
        Me.ButtDelLicenseSupplier.Name = "ButtDelLicenseSupplier"
        Me.ButtDelLicenseSupplier.Size = New System.Drawing.Size(65, 23)
        Me.ButtDelLicenseSupplier.TabIndex = 16
        Me.ButtDelLicenseSupplier.Text = "Удалить"
        Me.ButtDelLicenseSupplier.UseVisualStyleBackColor = True
        '
        'ButtEditLicenseSupplier
        '
        Me.ButtEditLicenseSupplier.Location = New System.Drawing.Point(105, 17)
        Me.ButtEditLicenseSupplier.Name = "ButtEditLicenseSupplier"
        Me.ButtEditLicenseSupplier.Size = New System.Drawing.Size(66, 23)
        Me.ButtEditLicenseSupplier.TabIndex = 15
        Me.ButtEditLicenseSupplier.Text = "Изменить"
        Me.ButtEditLicenseSupplier.UseVisualStyleBackColor = True
        '
        'ButtAddLicenseSupplier
        '
        Me.ButtAddLicenseSupplier.Location = New System.Drawing.Point(36, 17)
        Me.ButtAddLicenseSupplier.Name = "ButtAddLicenseSupplier"
        Me.ButtAddLicenseSupplier.Size = New System.Drawing.Size(65, 23)
        Me.ButtAddLicenseSupplier.TabIndex = 14
        Me.ButtAddLicenseSupplier.Text = "Добавить"
        Me.ButtAddLicenseSupplier.UseVisualStyleBackColor = True
        '
        'DataGridLicensesSuppliers
        '
        Me.DataGridLicensesSuppliers.AllowUserToAddRows = False
        Me.DataGridLicensesSuppliers.AllowUserToDeleteRows = False
        Me.DataGridLicensesSuppliers.AllowUserToResizeRows = False
        Me.DataGridLicensesSuppliers.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.DataGridLicensesSuppliers.BackgroundColor = System.Drawing.Color.White
        DataGridViewCellStyle25.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle25.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle25.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle25.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle25.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle25.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle25.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridLicensesSuppliers.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle25
        Me.DataGridLicensesSuppliers.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        ' Columns' ReadOnly False, as for DataGridLicenses.
        Me.DataGridLicensesSuppliers.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.DataGridViewTextBoxColumn1, Me.DataGridViewTextBoxColumn2, Me.DataGridViewTextBoxColumn3, Me.DataGridViewTextBoxColumn4, Me.DataGridViewTextBoxColumn5, Me.DataGridViewTextBoxColumn6, Me.Supplyer, Me.SupplierID, Me.INNN, Me.KPPP, Me.Producer})
        DataGridViewCellStyle26.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle26.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle26.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle26.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle26.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle26.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle26.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DataGridLicensesSuppliers.DefaultCellStyle = DataGridViewCellStyle26
        Me.DataGridLicensesSuppliers.Location = New System.Drawing.Point(8, 43)
        Me.DataGridLicensesSuppliers.Name = "DataGridLicensesSuppliers"
        Me.DataGridLicensesSuppliers.ReadOnly = True
        Me.DataGridLicensesSuppliers.RowHeadersVisible = False
        Me.DataGridLicensesSuppliers.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.DataGridLicensesSuppliers.Size = New System.Drawing.Size(737, 99)
        Me.DataGridLicensesSuppliers.TabIndex = 12
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.ButtRefresh)
        Me.GroupBox3.Controls.Add(Me.LblPhone)
        Me.GroupBox3.Controls.Add(Me.LblEmail)
        Me.GroupBox3.Controls.Add(Me.ButtChangeAddress)
        Me.GroupBox3.Controls.Add(Me.LblKPP)
        Me.GroupBox3.Controls.Add(Me.LblNN)
        Me.GroupBox3.Controls.Add(Me.LblCompany)
        Me.GroupBox3.Controls.Add(Me.LblAccountant)
        Me.GroupBox3.Controls.Add(Me.LblMol)
        Me.GroupBox3.Location = New System.Drawing.Point(5, 4)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(751, 74)
        Me.GroupBox3.TabIndex = 20
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Данные по организации "
        '
        'ButtRefresh
        '
        Me.ButtRefresh.BackgroundImage = Global.WarehouseProAlcoholicDeclarations.My.Resources.Resources.refresh_48
        Me.ButtRefresh.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.ButtRefresh.Location = New System.Drawing.Point(714, 10)
        Me.ButtRefresh.Name = "ButtRefresh"
        Me.ButtRefresh.Size = New System.Drawing.Size(27, 23)
        Me.ButtRefresh.TabIndex = 26
        Me.ButtRefresh.UseVisualStyleBackColor = True
        '
        'LblPhone
        '
        Me.LblPhone.AutoSize = True
        Me.LblPhone.Location = New System.Drawing.Point(356, 54)
        Me.LblPhone.Name = "LblPhone"
        Me.LblPhone.Size = New System.Drawing.Size(29, 13)
        Me.LblPhone.TabIndex = 25
        Me.LblPhone.Text = "Тел:"
        '
        'LblEmail
        '
        Me.LblEmail.AutoSize = True
        Me.LblEmail.Location = New System.Drawing.Point(350, 34)
        Me.LblEmail.Name = "LblEmail"
        Me.LblEmail.Size = New System.Drawing.Size(38, 13)
        Me.LblEmail.TabIndex = 24
        Me.LblEmail.Text = "E-mail:"
        '
        'ButtChangeAddress
        '
        Me.ButtChangeAddress.Location = New System.Drawing.Point(670, 44)
        Me.ButtChangeAddress.Name = "ButtChangeAddress"
        Me.ButtChangeAddress.Size = New System.Drawing.Size(72, 23)
        Me.ButtChangeAddress.TabIndex = 23
        Me.ButtChangeAddress.Text = "Изменить"
        Me.ButtChangeAddress.UseVisualStyleBackColor = True
        '
        'LblKPP
        '
        Me.LblKPP.AutoSize = True
        Me.LblKPP.Location = New System.Drawing.Point(489, 16)
        Me.LblKPP.Name = "LblKPP"
        Me.LblKPP.Size = New System.Drawing.Size(33, 13)
        Me.LblKPP.TabIndex = 4
        Me.LblKPP.Text = "КПП:"
        '
        'LblNN
        '
        Me.LblNN.AutoSize = True
        Me.LblNN.Location = New System.Drawing.Point(353, 16)
        Me.LblNN.Name = "LblNN"
        Me.LblNN.Size = New System.Drawing.Size(34, 13)
        Me.LblNN.TabIndex = 3
        Me.LblNN.Text = "ИНН:"
        '
        'LblCompany
        '
        Me.LblCompany.AutoSize = True
        Me.LblCompany.Location = New System.Drawing.Point(6, 16)
        Me.LblCompany.Name = "LblCompany"
        Me.LblCompany.Size = New System.Drawing.Size(47, 13)
        Me.LblCompany.TabIndex = 2
        Me.LblCompany.Text = "Фирма:"
        '
        'LblAccountant
        '
        Me.LblAccountant.AutoSize = True
        Me.LblAccountant.Location = New System.Drawing.Point(8, 54)
        Me.LblAccountant.Name = "LblAccountant"
        Me.LblAccountant.Size = New System.Drawing.Size(107, 13)
        Me.LblAccountant.TabIndex = 1
        Me.LblAccountant.Text = "Главный бухгалтер:"
        '
        'LblMol
        '
        Me.LblMol.AutoSize = True
        Me.LblMol.Location = New System.Drawing.Point(8, 34)
        Me.LblMol.Name = "LblMol"
        Me.LblMol.Size = New System.Drawing.Size(81, 13)
        Me.LblMol.TabIndex = 0
        Me.LblMol.Text = "Руководитель:"
        '
        'ButtReadObjects
        '
        Me.ButtReadObjects.BackgroundImage = Global.WarehouseProAlcoholicDeclarations.My.Resources.Resources.refresh_48
        Me.ButtReadObjects.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.ButtReadObjects.Font = New System.Drawing.Font("Symbol", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(2, Byte))
        Me.ButtReadObjects.Location = New System.Drawing.Point(8, 14)
        Me.ButtReadObjects.Name = "ButtReadObjects"
        Me.ButtReadObjects.Size = New System.Drawing.Size(27, 23)
        Me.ButtReadObjects.TabIndex = 24
        Me.ToolTip1.SetToolTip(Me.ButtReadObjects, "Добавить партнера")
        Me.ButtReadObjects.UseVisualStyleBackColor = True
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.BoxCorrectionNumber)
        Me.GroupBox4.Controls.Add(Me.Label5)
        Me.GroupBox4.Controls.Add(Me.CheckChange)
        Me.GroupBox4.Controls.Add(Me.CheckFirstDecl)
        Me.GroupBox4.Location = New System.Drawing.Point(580, 133)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(172, 143)
        Me.GroupBox4.TabIndex = 21
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "Вид документа"
        '
        'BoxCorrectionNumber
        '
        Me.BoxCorrectionNumber.Location = New System.Drawing.Point(42, 117)
        Me.BoxCorrectionNumber.MaxLength = 15
        Me.BoxCorrectionNumber.Name = "BoxCorrectionNumber"
        Me.BoxCorrectionNumber.Size = New System.Drawing.Size(84, 20)
        Me.BoxCorrectionNumber.TabIndex = 3
        Me.BoxCorrectionNumber.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(21, 98)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(119, 13)
        Me.Label5.TabIndex = 2
        Me.Label5.Text = "номер корректировки"
        '
        'CheckChange
        '
        Me.CheckChange.AutoSize = True
        Me.CheckChange.Location = New System.Drawing.Point(42, 69)
        Me.CheckChange.Name = "CheckChange"
        Me.CheckChange.Size = New System.Drawing.Size(116, 17)
        Me.CheckChange.TabIndex = 1
        Me.CheckChange.Text = "корректирующий,"
        Me.CheckChange.UseVisualStyleBackColor = True
        '
        'CheckFirstDecl
        '
        Me.CheckFirstDecl.AutoSize = True
        Me.CheckFirstDecl.Checked = True
        Me.CheckFirstDecl.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckFirstDecl.Location = New System.Drawing.Point(42, 35)
        Me.CheckFirstDecl.Name = "CheckFirstDecl"
        Me.CheckFirstDecl.Size = New System.Drawing.Size(84, 17)
        Me.CheckFirstDecl.TabIndex = 0
        Me.CheckFirstDecl.Text = "первичный;"
        Me.CheckFirstDecl.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(38, 86)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(89, 13)
        Me.Label1.TabIndex = 23
        Me.Label1.Text = "Вид декларации"
        '
        'CbDeclarationType
        '
        Me.CbDeclarationType.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.CbDeclarationType.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems
        Me.CbDeclarationType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CbDeclarationType.FormattingEnabled = True
        Me.CbDeclarationType.Items.AddRange(New Object() {"11 Декларация об объемах розничной продажи алкогольной и спиртосодержащей продукции", "12 Декларация об объемах розничной продажи пива и пивных напитков"})
        Me.CbDeclarationType.Location = New System.Drawing.Point(139, 83)
        Me.CbDeclarationType.Name = "CbDeclarationType"
        Me.CbDeclarationType.Size = New System.Drawing.Size(511, 21)
        Me.CbDeclarationType.TabIndex = 22
        '
        'GroupBox5
        '
        Me.GroupBox5.Controls.Add(Me.TextBox2)
        Me.GroupBox5.Controls.Add(Me.TextBox1)
        Me.GroupBox5.Controls.Add(Me.ButtReadObjects)
        Me.GroupBox5.Controls.Add(Me.ButtDeleteObject)
        Me.GroupBox5.Controls.Add(Me.DataGridObjects)
        Me.GroupBox5.Controls.Add(Me.ButtEditObject)
        Me.GroupBox5.Controls.Add(Me.ButtAddObject)
        Me.GroupBox5.Location = New System.Drawing.Point(5, 432)
        Me.GroupBox5.Name = "GroupBox5"
        Me.GroupBox5.Size = New System.Drawing.Size(751, 116)
        Me.GroupBox5.TabIndex = 24
        Me.GroupBox5.TabStop = False
        Me.GroupBox5.Text = "Подразделения"
        '
        'TextBox2
        '
        Me.TextBox2.Location = New System.Drawing.Point(522, 11)
        Me.TextBox2.Multiline = True
        Me.TextBox2.Name = "TextBox2"
        Me.TextBox2.Size = New System.Drawing.Size(211, 26)
        Me.TextBox2.TabIndex = 28
        Me.TextBox2.Visible = False
        '
        'TextBox1
        '
        Me.TextBox1.Location = New System.Drawing.Point(284, 11)
        Me.TextBox1.Multiline = True
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New System.Drawing.Size(221, 25)
        Me.TextBox1.TabIndex = 27
        Me.TextBox1.Visible = False
        '
        'ButtDeleteObject
        '
        Me.ButtDeleteObject.Location = New System.Drawing.Point(177, 15)
        Me.ButtDeleteObject.Name = "ButtDeleteObject"
        Me.ButtDeleteObject.Size = New System.Drawing.Size(65, 23)
        Me.ButtDeleteObject.TabIndex = 26
        Me.ButtDeleteObject.Text = "Удалить"
        Me.ButtDeleteObject.UseVisualStyleBackColor = True
        '
        'DataGridObjects
        '
        Me.DataGridObjects.AllowUserToAddRows = False
        Me.DataGridObjects.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.DataGridObjects.BackgroundColor = System.Drawing.Color.White
        DataGridViewCellStyle12.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle12.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle12.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle12.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle12.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle12.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle12.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridObjects.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle12
        Me.DataGridObjects.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridObjects.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Id, Me.ObjectiD, Me.NName, Me.Address, Me.KPPPP})
        DataGridViewCellStyle13.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle13.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle13.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle13.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle13.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle13.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle13.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DataGridObjects.DefaultCellStyle = DataGridViewCellStyle13
        Me.DataGridObjects.Location = New System.Drawing.Point(9, 42)
        Me.DataGridObjects.Name = "DataGridObjects"
        Me.DataGridObjects.RowHeadersVisible = False
        Me.DataGridObjects.Size = New System.Drawing.Size(733, 69)
        Me.DataGridObjects.TabIndex = 0
        '
        'Id
        '
        Me.Id.HeaderText = "IID"
        Me.Id.MaxInputLength = 15
        Me.Id.Name = "Id"
        Me.Id.ReadOnly = True
        Me.Id.Visible = False
        '
        'ObjectiD
        '
        Me.ObjectiD.HeaderText = "ОбектID"
        Me.ObjectiD.Name = "ObjectiD"
        Me.ObjectiD.Visible = False
        '
        'NName
        '
        Me.NName.FillWeight = 350.0!
        Me.NName.HeaderText = "Наименование"
        Me.NName.MaxInputLength = 254
        Me.NName.MinimumWidth = 350
        Me.NName.Name = "NName"
        Me.NName.ReadOnly = True
        '
        'Address
        '
        Me.Address.HeaderText = "Адрес"
        Me.Address.MaxInputLength = 512
        Me.Address.Name = "Address"
        Me.Address.Visible = False
        '
        'KPPPP
        '
        Me.KPPPP.HeaderText = "КПП"
        Me.KPPPP.MaxInputLength = 9
        Me.KPPPP.MinimumWidth = 100
        Me.KPPPP.Name = "KPPPP"
        '
        'ButtEditObject
        '
        Me.ButtEditObject.Location = New System.Drawing.Point(105, 15)
        Me.ButtEditObject.Name = "ButtEditObject"
        Me.ButtEditObject.Size = New System.Drawing.Size(66, 23)
        Me.ButtEditObject.TabIndex = 25
        Me.ButtEditObject.Text = "Изменить"
        Me.ButtEditObject.UseVisualStyleBackColor = True
        '
        'ButtAddObject
        '
        Me.ButtAddObject.Location = New System.Drawing.Point(36, 15)
        Me.ButtAddObject.Name = "ButtAddObject"
        Me.ButtAddObject.Size = New System.Drawing.Size(65, 23)
        Me.ButtAddObject.TabIndex = 24
        Me.ButtAddObject.Text = "Добавить"
        Me.ButtAddObject.UseVisualStyleBackColor = True
        '
        'BackgroundWorker1
        '
        Me.BackgroundWorker1.WorkerReportsProgress = True
        Me.BackgroundWorker1.WorkerSupportsCancellation = True
        '
        'LabelInfo
        '
        Me.LabelInfo.AutoSize = True
        Me.LabelInfo.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.LabelInfo.Location = New System.Drawing.Point(14, 591)
        Me.LabelInfo.Name = "LabelInfo"
        Me.LabelInfo.Size = New System.Drawing.Size(584, 16)
        Me.LabelInfo.TabIndex = 26
        Me.LabelInfo.Text = "!!! Перезапустите Telbebex Склад Pro, чтобы изменения вступили в силу. !!!"
        Me.LabelInfo.Visible = False
        '
        'Timer1
        '
        Me.Timer1.Interval = 600
        '
        'DataGridViewTextBoxColumn1
        '
        DataGridViewCellStyle14.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.DataGridViewTextBoxColumn1.DefaultCellStyle = DataGridViewCellStyle14
        Me.DataGridViewTextBoxColumn1.FillWeight = 40.0!
        Me.DataGridViewTextBoxColumn1.HeaderText = "Серия"
        Me.DataGridViewTextBoxColumn1.MaxInputLength = 10
        Me.DataGridViewTextBoxColumn1.MinimumWidth = 40
        Me.DataGridViewTextBoxColumn1.Name = "DataGridViewTextBoxColumn1"
        Me.DataGridViewTextBoxColumn1.ReadOnly = False
        '
        'DataGridViewTextBoxColumn2
        '
        DataGridViewCellStyle15.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.DataGridViewTextBoxColumn2.DefaultCellStyle = DataGridViewCellStyle15
        Me.DataGridViewTextBoxColumn2.FillWeight = 60.0!
        Me.DataGridViewTextBoxColumn2.HeaderText = "Номер"
        Me.DataGridViewTextBoxColumn2.MaxInputLength = 20
        Me.DataGridViewTextBoxColumn2.MinimumWidth = 60
        Me.DataGridViewTextBoxColumn2.Name = "DataGridViewTextBoxColumn2"
        Me.DataGridViewTextBoxColumn2.ReadOnly = False
        '
        'DataGridViewTextBoxColumn3
        '
        DataGridViewCellStyle16.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle16.Format = "d"
        DataGridViewCellStyle16.NullValue = Nothing
        Me.DataGridViewTextBoxColumn3.DefaultCellStyle = DataGridViewCellStyle16
        Me.DataGridViewTextBoxColumn3.FillWeight = 60.0!
        Me.DataGridViewTextBoxColumn3.HeaderText = "Дата выдачи"
        Me.DataGridViewTextBoxColumn3.MaxInputLength = 10
        Me.DataGridViewTextBoxColumn3.MinimumWidth = 60
        Me.DataGridViewTextBoxColumn3.Name = "DataGridViewTextBoxColumn3"
        Me.DataGridViewTextBoxColumn3.ReadOnly = False
        '
        'DataGridViewTextBoxColumn4
        '
        DataGridViewCellStyle17.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle17.Format = "d"
        DataGridViewCellStyle17.NullValue = Nothing
        Me.DataGridViewTextBoxColumn4.DefaultCellStyle = DataGridViewCellStyle17
        Me.DataGridViewTextBoxColumn4.FillWeight = 60.0!
        Me.DataGridViewTextBoxColumn4.HeaderText = "Дата окончания"
        Me.DataGridViewTextBoxColumn4.MaxInputLength = 10
        Me.DataGridViewTextBoxColumn4.MinimumWidth = 60
        Me.DataGridViewTextBoxColumn4.Name = "DataGridViewTextBoxColumn4"
        Me.DataGridViewTextBoxColumn4.ReadOnly = False
        '
        'DataGridViewTextBoxColumn5
        '
        DataGridViewCellStyle18.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.DataGridViewTextBoxColumn5.DefaultCellStyle = DataGridViewCellStyle18
        Me.DataGridViewTextBoxColumn5.FillWeight = 45.0!
        Me.DataGridViewTextBoxColumn5.HeaderText = "Тип"
        Me.DataGridViewTextBoxColumn5.MaxInputLength = 40
        Me.DataGridViewTextBoxColumn5.MinimumWidth = 45
        Me.DataGridViewTextBoxColumn5.Name = "DataGridViewTextBoxColumn5"
        Me.DataGridViewTextBoxColumn5.ReadOnly = False
        '
        'DataGridViewTextBoxColumn6
        '
        DataGridViewCellStyle19.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle19.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridViewTextBoxColumn6.DefaultCellStyle = DataGridViewCellStyle19
        Me.DataGridViewTextBoxColumn6.FillWeight = 105.0!
        Me.DataGridViewTextBoxColumn6.HeaderText = "Кем выдана"
        Me.DataGridViewTextBoxColumn6.MaxInputLength = 100
        Me.DataGridViewTextBoxColumn6.MinimumWidth = 105
        Me.DataGridViewTextBoxColumn6.Name = "DataGridViewTextBoxColumn6"
        Me.DataGridViewTextBoxColumn6.ReadOnly = False
        '
        'Supplyer
        '
        DataGridViewCellStyle20.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.Supplyer.DefaultCellStyle = DataGridViewCellStyle20
        Me.Supplyer.FillWeight = 170.0!
        Me.Supplyer.HeaderText = "Поставщик"
        Me.Supplyer.MaxInputLength = 150
        Me.Supplyer.MinimumWidth = 170
        Me.Supplyer.Name = "Supplyer"
        Me.Supplyer.ReadOnly = False
        '
        'SupplierID
        '
        Me.SupplierID.FillWeight = 20.0!
        Me.SupplierID.HeaderText = "SupplierID"
        Me.SupplierID.MaxInputLength = 100
        Me.SupplierID.MinimumWidth = 20
        Me.SupplierID.Name = "SupplierID"
        Me.SupplierID.ReadOnly = False
        Me.SupplierID.Visible = False
        '
        'INNN
        '
        Me.INNN.HeaderText = "ИНН"
        Me.INNN.MaxInputLength = 50
        Me.INNN.MinimumWidth = 100
        Me.INNN.Name = "INNN"
        Me.INNN.ReadOnly = False
        '
        'KPPP
        '
        Me.KPPP.HeaderText = "КПП"
        Me.KPPP.MaxInputLength = 50
        Me.KPPP.MinimumWidth = 100
        Me.KPPP.Name = "KPPP"
        Me.KPPP.ReadOnly = False
        '
        'Producer
        '
        Me.Producer.FalseValue = "0"
        Me.Producer.FillWeight = 50.0!
        Me.Producer.HeaderText = "Произво- дитель"
        Me.Producer.IndeterminateValue = "0"
        Me.Producer.MinimumWidth = 50
        Me.Producer.Name = "Producer"
        Me.Producer.ReadOnly = False
        Me.Producer.TrueValue = "1"
        '
        'Main
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(757, 616)
        Me.Controls.Add(Me.LabelInfo)
        Me.Controls.Add(Me.GroupBox5)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.CbDeclarationType)
        Me.Controls.Add(Me.GroupBox4)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.ComboYear)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.CheckXMlExport)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.ComboPeriod)
        Me.Controls.Add(Me.ComboPrinters)
        Me.Controls.Add(Me.ButtOK)
        Me.Controls.Add(Me.CheckPrint)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.MaximizeBox = False
        Me.Name = "Main"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Aлкогольные декларации v1.00"
        CType(Me.DataGridLicenses, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        CType(Me.DataGridLicensesSuppliers, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        Me.GroupBox5.ResumeLayout(False)
        Me.GroupBox5.PerformLayout()
        CType(Me.DataGridObjects, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
