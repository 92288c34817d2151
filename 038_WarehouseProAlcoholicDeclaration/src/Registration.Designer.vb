<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Registration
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
        Me.ComboRegion = New System.Windows.Forms.ComboBox
        Me.ComboRaion = New System.Windows.Forms.ComboBox
        Me.GroupCompany = New System.Windows.Forms.GroupBox
        Me.GroupObject = New System.Windows.Forms.GroupBox
        Me.Label11 = New System.Windows.Forms.Label
        Me.BoxObject = New System.Windows.Forms.TextBox
        Me.BBoxKPP = New System.Windows.Forms.TextBox
        Me.Label10 = New System.Windows.Forms.Label
        Me.ComboObjects = New System.Windows.Forms.ComboBox
        Me.BoxPhone = New System.Windows.Forms.TextBox
        Me.Label9 = New System.Windows.Forms.Label
        Me.BoxEmail = New System.Windows.Forms.TextBox
        Me.Label8 = New System.Windows.Forms.Label
        Me.BoxKPP = New System.Windows.Forms.TextBox
        Me.Label7 = New System.Windows.Forms.Label
        Me.BoxINN = New System.Windows.Forms.TextBox
        Me.Label6 = New System.Windows.Forms.Label
        Me.BoxAccountant = New System.Windows.Forms.TextBox
        Me.BoxMol = New System.Windows.Forms.TextBox
        Me.BoxCompany = New System.Windows.Forms.TextBox
        Me.LblCompany = New System.Windows.Forms.Label
        Me.LblAccountant = New System.Windows.Forms.Label
        Me.LblMol = New System.Windows.Forms.Label
        Me.ButSave = New System.Windows.Forms.Button
        Me.ButtCancel = New System.Windows.Forms.Button
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.BoxRaion = New System.Windows.Forms.TextBox
        Me.GroupBox4 = New System.Windows.Forms.GroupBox
        Me.BoxGrad = New System.Windows.Forms.TextBox
        Me.GroupBox5 = New System.Windows.Forms.GroupBox
        Me.BoxNasPunkt = New System.Windows.Forms.TextBox
        Me.GroupBox6 = New System.Windows.Forms.GroupBox
        Me.BoxUlica = New System.Windows.Forms.TextBox
        Me.GroupBox7 = New System.Windows.Forms.GroupBox
        Me.Label5 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.BoxKvartira = New System.Windows.Forms.TextBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.BoxKorpus = New System.Windows.Forms.TextBox
        Me.BoxDom = New System.Windows.Forms.TextBox
        Me.BoxLitera = New System.Windows.Forms.TextBox
        Me.BoxIndeks = New System.Windows.Forms.TextBox
        Me.ButtCanC = New System.Windows.Forms.Button
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.GroupCompany.SuspendLayout()
        Me.GroupObject.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.GroupBox5.SuspendLayout()
        Me.GroupBox6.SuspendLayout()
        Me.GroupBox7.SuspendLayout()
        Me.SuspendLayout()
        '
        'ComboRegion
        '
        Me.ComboRegion.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboRegion.FormattingEnabled = True
        Me.ComboRegion.Location = New System.Drawing.Point(10, 16)
        Me.ComboRegion.MaxDropDownItems = 28
        Me.ComboRegion.Name = "ComboRegion"
        Me.ComboRegion.Size = New System.Drawing.Size(479, 21)
        Me.ComboRegion.TabIndex = 0
        '
        'ComboRaion
        '
        Me.ComboRaion.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboRaion.FormattingEnabled = True
        Me.ComboRaion.Location = New System.Drawing.Point(153, 68)
        Me.ComboRaion.MaxDropDownItems = 30
        Me.ComboRaion.Name = "ComboRaion"
        Me.ComboRaion.Size = New System.Drawing.Size(121, 21)
        Me.ComboRaion.TabIndex = 0
        '
        'GroupCompany
        '
        Me.GroupCompany.Controls.Add(Me.GroupObject)
        Me.GroupCompany.Controls.Add(Me.BoxPhone)
        Me.GroupCompany.Controls.Add(Me.Label9)
        Me.GroupCompany.Controls.Add(Me.BoxEmail)
        Me.GroupCompany.Controls.Add(Me.Label8)
        Me.GroupCompany.Controls.Add(Me.BoxKPP)
        Me.GroupCompany.Controls.Add(Me.Label7)
        Me.GroupCompany.Controls.Add(Me.BoxINN)
        Me.GroupCompany.Controls.Add(Me.Label6)
        Me.GroupCompany.Controls.Add(Me.BoxAccountant)
        Me.GroupCompany.Controls.Add(Me.BoxMol)
        Me.GroupCompany.Controls.Add(Me.BoxCompany)
        Me.GroupCompany.Controls.Add(Me.LblCompany)
        Me.GroupCompany.Controls.Add(Me.LblAccountant)
        Me.GroupCompany.Controls.Add(Me.LblMol)
        Me.GroupCompany.Location = New System.Drawing.Point(2, 2)
        Me.GroupCompany.Name = "GroupCompany"
        Me.GroupCompany.Size = New System.Drawing.Size(498, 137)
        Me.GroupCompany.TabIndex = 21
        Me.GroupCompany.TabStop = False
        Me.GroupCompany.Text = "Данные по организации"
        '
        'GroupObject
        '
        Me.GroupObject.Controls.Add(Me.Label11)
        Me.GroupObject.Controls.Add(Me.BoxObject)
        Me.GroupObject.Controls.Add(Me.BBoxKPP)
        Me.GroupObject.Controls.Add(Me.Label10)
        Me.GroupObject.Controls.Add(Me.ComboObjects)
        Me.GroupObject.Location = New System.Drawing.Point(0, 0)
        Me.GroupObject.Name = "GroupObject"
        Me.GroupObject.Size = New System.Drawing.Size(498, 137)
        Me.GroupObject.TabIndex = 30
        Me.GroupObject.TabStop = False
        Me.GroupObject.Text = "Обьект"
        Me.GroupObject.Visible = False
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(16, 19)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(29, 13)
        Me.Label11.TabIndex = 31
        Me.Label11.Text = "Имя"
        Me.Label11.Visible = False
        '
        'BoxObject
        '
        Me.BoxObject.Location = New System.Drawing.Point(49, 16)
        Me.BoxObject.Name = "BoxObject"
        Me.BoxObject.Size = New System.Drawing.Size(437, 20)
        Me.BoxObject.TabIndex = 30
        Me.BoxObject.Visible = False
        '
        'BBoxKPP
        '
        Me.BBoxKPP.Location = New System.Drawing.Point(49, 49)
        Me.BBoxKPP.MaxLength = 9
        Me.BBoxKPP.Name = "BBoxKPP"
        Me.BBoxKPP.Size = New System.Drawing.Size(209, 20)
        Me.BBoxKPP.TabIndex = 29
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(13, 52)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(30, 13)
        Me.Label10.TabIndex = 28
        Me.Label10.Text = "КПП"
        '
        'ComboObjects
        '
        Me.ComboObjects.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.ComboObjects.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems
        Me.ComboObjects.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboObjects.FormattingEnabled = True
        Me.ComboObjects.Items.AddRange(New Object() {"I квартал", "I-II квартал", "I-II-III квартал", "I-II-III-IV квартал"})
        Me.ComboObjects.Location = New System.Drawing.Point(11, 15)
        Me.ComboObjects.Name = "ComboObjects"
        Me.ComboObjects.Size = New System.Drawing.Size(475, 21)
        Me.ComboObjects.TabIndex = 27
        Me.ComboObjects.Visible = False
        '
        'BoxPhone
        '
        Me.BoxPhone.Location = New System.Drawing.Point(328, 110)
        Me.BoxPhone.MaxLength = 20
        Me.BoxPhone.Name = "BoxPhone"
        Me.BoxPhone.Size = New System.Drawing.Size(159, 20)
        Me.BoxPhone.TabIndex = 7
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(289, 113)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(32, 13)
        Me.Label9.TabIndex = 14
        Me.Label9.Text = "Тел.:"
        '
        'BoxEmail
        '
        Me.BoxEmail.Location = New System.Drawing.Point(120, 111)
        Me.BoxEmail.MaxLength = 20
        Me.BoxEmail.Name = "BoxEmail"
        Me.BoxEmail.Size = New System.Drawing.Size(148, 20)
        Me.BoxEmail.TabIndex = 6
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(79, 114)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(38, 13)
        Me.Label8.TabIndex = 12
        Me.Label8.Text = "E-mail:"
        '
        'BoxKPP
        '
        Me.BoxKPP.Location = New System.Drawing.Point(328, 86)
        Me.BoxKPP.MaxLength = 9
        Me.BoxKPP.Name = "BoxKPP"
        Me.BoxKPP.Size = New System.Drawing.Size(159, 20)
        Me.BoxKPP.TabIndex = 5
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(289, 89)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(33, 13)
        Me.Label7.TabIndex = 10
        Me.Label7.Text = "КПП:"
        '
        'BoxINN
        '
        Me.BoxINN.Location = New System.Drawing.Point(119, 86)
        Me.BoxINN.MaxLength = 12
        Me.BoxINN.Name = "BoxINN"
        Me.BoxINN.Size = New System.Drawing.Size(149, 20)
        Me.BoxINN.TabIndex = 4
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(83, 89)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(34, 13)
        Me.Label6.TabIndex = 8
        Me.Label6.Text = "ИНН:"
        '
        'BoxAccountant
        '
        Me.BoxAccountant.Location = New System.Drawing.Point(119, 62)
        Me.BoxAccountant.MaxLength = 100
        Me.BoxAccountant.Name = "BoxAccountant"
        Me.BoxAccountant.Size = New System.Drawing.Size(370, 20)
        Me.BoxAccountant.TabIndex = 3
        '
        'BoxMol
        '
        Me.BoxMol.Location = New System.Drawing.Point(119, 39)
        Me.BoxMol.MaxLength = 100
        Me.BoxMol.Name = "BoxMol"
        Me.BoxMol.Size = New System.Drawing.Size(370, 20)
        Me.BoxMol.TabIndex = 2
        '
        'BoxCompany
        '
        Me.BoxCompany.Location = New System.Drawing.Point(119, 16)
        Me.BoxCompany.MaxLength = 100
        Me.BoxCompany.Name = "BoxCompany"
        Me.BoxCompany.Size = New System.Drawing.Size(370, 20)
        Me.BoxCompany.TabIndex = 1
        '
        'LblCompany
        '
        Me.LblCompany.AutoSize = True
        Me.LblCompany.Location = New System.Drawing.Point(59, 19)
        Me.LblCompany.Name = "LblCompany"
        Me.LblCompany.Size = New System.Drawing.Size(47, 13)
        Me.LblCompany.TabIndex = 2
        Me.LblCompany.Text = "Фирма:"
        '
        'LblAccountant
        '
        Me.LblAccountant.AutoSize = True
        Me.LblAccountant.Location = New System.Drawing.Point(8, 65)
        Me.LblAccountant.Name = "LblAccountant"
        Me.LblAccountant.Size = New System.Drawing.Size(107, 13)
        Me.LblAccountant.TabIndex = 1
        Me.LblAccountant.Text = "Главный бухгалтер:"
        '
        'LblMol
        '
        Me.LblMol.AutoSize = True
        Me.LblMol.Location = New System.Drawing.Point(30, 42)
        Me.LblMol.Name = "LblMol"
        Me.LblMol.Size = New System.Drawing.Size(81, 13)
        Me.LblMol.TabIndex = 0
        Me.LblMol.Text = "Руководитель:"
        '
        'ButSave
        '
        Me.ButSave.Location = New System.Drawing.Point(104, 518)
        Me.ButSave.Name = "ButSave"
        Me.ButSave.Size = New System.Drawing.Size(75, 23)
        Me.ButSave.TabIndex = 17
        Me.ButSave.Text = "Сохранить"
        Me.ButSave.UseVisualStyleBackColor = True
        '
        'ButtCancel
        '
        Me.ButtCancel.Location = New System.Drawing.Point(319, 518)
        Me.ButtCancel.Name = "ButtCancel"
        Me.ButtCancel.Size = New System.Drawing.Size(75, 23)
        Me.ButtCancel.TabIndex = 18
        Me.ButtCancel.Text = "Отмена"
        Me.ButtCancel.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.ComboRegion)
        Me.GroupBox1.Location = New System.Drawing.Point(2, 142)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(498, 45)
        Me.GroupBox1.TabIndex = 24
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Регион"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.BoxRaion)
        Me.GroupBox2.Location = New System.Drawing.Point(2, 188)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(498, 45)
        Me.GroupBox2.TabIndex = 25
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Район/Город/Нас.пункт"
        '
        'BoxRaion
        '
        Me.BoxRaion.Location = New System.Drawing.Point(12, 17)
        Me.BoxRaion.Name = "BoxRaion"
        Me.BoxRaion.Size = New System.Drawing.Size(477, 20)
        Me.BoxRaion.TabIndex = 8
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.BoxGrad)
        Me.GroupBox4.Location = New System.Drawing.Point(2, 235)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(498, 45)
        Me.GroupBox4.TabIndex = 26
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "Город"
        '
        'BoxGrad
        '
        Me.BoxGrad.Location = New System.Drawing.Point(12, 17)
        Me.BoxGrad.Name = "BoxGrad"
        Me.BoxGrad.Size = New System.Drawing.Size(477, 20)
        Me.BoxGrad.TabIndex = 9
        '
        'GroupBox5
        '
        Me.GroupBox5.Controls.Add(Me.BoxNasPunkt)
        Me.GroupBox5.Location = New System.Drawing.Point(2, 282)
        Me.GroupBox5.Name = "GroupBox5"
        Me.GroupBox5.Size = New System.Drawing.Size(498, 45)
        Me.GroupBox5.TabIndex = 27
        Me.GroupBox5.TabStop = False
        Me.GroupBox5.Text = "Населенный пункт"
        '
        'BoxNasPunkt
        '
        Me.BoxNasPunkt.Location = New System.Drawing.Point(12, 17)
        Me.BoxNasPunkt.Name = "BoxNasPunkt"
        Me.BoxNasPunkt.Size = New System.Drawing.Size(477, 20)
        Me.BoxNasPunkt.TabIndex = 10
        '
        'GroupBox6
        '
        Me.GroupBox6.Controls.Add(Me.BoxUlica)
        Me.GroupBox6.Location = New System.Drawing.Point(2, 329)
        Me.GroupBox6.Name = "GroupBox6"
        Me.GroupBox6.Size = New System.Drawing.Size(498, 45)
        Me.GroupBox6.TabIndex = 28
        Me.GroupBox6.TabStop = False
        Me.GroupBox6.Text = "Улица"
        '
        'BoxUlica
        '
        Me.BoxUlica.Location = New System.Drawing.Point(12, 17)
        Me.BoxUlica.Name = "BoxUlica"
        Me.BoxUlica.Size = New System.Drawing.Size(477, 20)
        Me.BoxUlica.TabIndex = 11
        '
        'GroupBox7
        '
        Me.GroupBox7.Controls.Add(Me.Label5)
        Me.GroupBox7.Controls.Add(Me.Label4)
        Me.GroupBox7.Controls.Add(Me.BoxKvartira)
        Me.GroupBox7.Controls.Add(Me.Label3)
        Me.GroupBox7.Controls.Add(Me.Label2)
        Me.GroupBox7.Controls.Add(Me.Label1)
        Me.GroupBox7.Controls.Add(Me.BoxKorpus)
        Me.GroupBox7.Controls.Add(Me.BoxDom)
        Me.GroupBox7.Controls.Add(Me.BoxLitera)
        Me.GroupBox7.Controls.Add(Me.BoxIndeks)
        Me.GroupBox7.Location = New System.Drawing.Point(2, 374)
        Me.GroupBox7.Name = "GroupBox7"
        Me.GroupBox7.Size = New System.Drawing.Size(498, 139)
        Me.GroupBox7.TabIndex = 29
        Me.GroupBox7.TabStop = False
        Me.GroupBox7.Text = "Дом/Корпус/Квартира/Литер"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(13, 93)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(58, 13)
        Me.Label5.TabIndex = 16
        Me.Label5.Text = "Квартира:"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(13, 118)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(47, 13)
        Me.Label4.TabIndex = 15
        Me.Label4.Text = "Литера:"
        '
        'BoxKvartira
        '
        Me.BoxKvartira.Location = New System.Drawing.Point(71, 90)
        Me.BoxKvartira.Name = "BoxKvartira"
        Me.BoxKvartira.Size = New System.Drawing.Size(418, 20)
        Me.BoxKvartira.TabIndex = 15
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(13, 69)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(46, 13)
        Me.Label3.TabIndex = 13
        Me.Label3.Text = "Корпус:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(13, 45)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(33, 13)
        Me.Label2.TabIndex = 12
        Me.Label2.Text = "Дом:"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(10, 20)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(48, 13)
        Me.Label1.TabIndex = 8
        Me.Label1.Text = "Индекс:"
        '
        'BoxKorpus
        '
        Me.BoxKorpus.Location = New System.Drawing.Point(71, 66)
        Me.BoxKorpus.Name = "BoxKorpus"
        Me.BoxKorpus.Size = New System.Drawing.Size(418, 20)
        Me.BoxKorpus.TabIndex = 14
        '
        'BoxDom
        '
        Me.BoxDom.Location = New System.Drawing.Point(71, 41)
        Me.BoxDom.Name = "BoxDom"
        Me.BoxDom.Size = New System.Drawing.Size(418, 20)
        Me.BoxDom.TabIndex = 13
        '
        'BoxLitera
        '
        Me.BoxLitera.Location = New System.Drawing.Point(71, 115)
        Me.BoxLitera.Name = "BoxLitera"
        Me.BoxLitera.Size = New System.Drawing.Size(418, 20)
        Me.BoxLitera.TabIndex = 16
        '
        'BoxIndeks
        '
        Me.BoxIndeks.Location = New System.Drawing.Point(71, 17)
        Me.BoxIndeks.Name = "BoxIndeks"
        Me.BoxIndeks.Size = New System.Drawing.Size(418, 20)
        Me.BoxIndeks.TabIndex = 12
        '
        'ButtCanC
        '
        Me.ButtCanC.Location = New System.Drawing.Point(319, 478)
        Me.ButtCanC.Name = "ButtCanC"
        Me.ButtCanC.Size = New System.Drawing.Size(75, 23)
        Me.ButtCanC.TabIndex = 23
        Me.ButtCanC.Text = "Отмена"
        Me.ButtCanC.UseVisualStyleBackColor = True
        '
        'Timer1
        '
        Me.Timer1.Interval = 3000
        '
        'Registration
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(503, 544)
        Me.Controls.Add(Me.GroupBox7)
        Me.Controls.Add(Me.GroupBox6)
        Me.Controls.Add(Me.GroupBox5)
        Me.Controls.Add(Me.GroupBox4)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.ButtCancel)
        Me.Controls.Add(Me.ButSave)
        Me.Controls.Add(Me.GroupCompany)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.MaximizeBox = False
        Me.Name = "Registration"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Обьект для регистрации"
        Me.GroupCompany.ResumeLayout(False)
        Me.GroupCompany.PerformLayout()
        Me.GroupObject.ResumeLayout(False)
        Me.GroupObject.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        Me.GroupBox5.ResumeLayout(False)
        Me.GroupBox5.PerformLayout()
        Me.GroupBox6.ResumeLayout(False)
        Me.GroupBox6.PerformLayout()
        Me.GroupBox7.ResumeLayout(False)
        Me.GroupBox7.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ComboRegion As System.Windows.Forms.ComboBox
    Friend WithEvents ComboRaion As System.Windows.Forms.ComboBox
    Friend WithEvents GroupCompany As System.Windows.Forms.GroupBox
    Friend WithEvents LblCompany As System.Windows.Forms.Label
    Friend WithEvents LblAccountant As System.Windows.Forms.Label
    Friend WithEvents LblMol As System.Windows.Forms.Label
    Friend WithEvents BoxAccountant As System.Windows.Forms.TextBox
    Friend WithEvents BoxMol As System.Windows.Forms.TextBox
    Friend WithEvents BoxCompany As System.Windows.Forms.TextBox
    Friend WithEvents ButSave As System.Windows.Forms.Button
    Friend WithEvents ButtCancel As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents BoxRaion As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents BoxGrad As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox5 As System.Windows.Forms.GroupBox
    Friend WithEvents BoxNasPunkt As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox6 As System.Windows.Forms.GroupBox
    Friend WithEvents BoxUlica As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox7 As System.Windows.Forms.GroupBox
    Friend WithEvents BoxIndeks As System.Windows.Forms.TextBox
    Friend WithEvents BoxLitera As System.Windows.Forms.TextBox
    Friend WithEvents BoxKorpus As System.Windows.Forms.TextBox
    Friend WithEvents BoxDom As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents BoxKvartira As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents ButtCanC As System.Windows.Forms.Button
    Friend WithEvents BoxKPP As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents BoxINN As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents BoxEmail As System.Windows.Forms.TextBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents BoxPhone As System.Windows.Forms.TextBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents ComboObjects As System.Windows.Forms.ComboBox
    Friend WithEvents GroupObject As System.Windows.Forms.GroupBox
    Friend WithEvents BBoxKPP As System.Windows.Forms.TextBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents BoxObject As System.Windows.Forms.TextBox
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
End Class
