' Shows a grid of goods lines, lets the user adjust quantities, prices and discounts, and saves
' them as one warehouse document whose type comes from Opertype. The caller fills the public
' fields before the form loads. Load translates the captions, picks the numeric formats, fills the
' partner, object, user and payment-type lists, decides whether the payment panel is shown, and
' then runs the first CalculateGrid. Every cell change or row deletion runs CalculateGrid again,
' which refreshes the per-row VAT and line sums and the sum, VAT and total boxes. Save builds the
' matching operation object, copies each grid row and any payment into it, validates it, saves it
' and exits the application.
Imports JalreTia
Imports Telbebex.Operations
Imports Telbebex.Common

Public Class Operation
    ''' <summary>
    ''' Picks the caption set in Translate. Only bg, en, ru and ro are recognised. Any other value
    ''' keeps the designer texts and leaves the Str fields Nothing, so messages then appear without
    ''' their localised prefix.
    ''' </summary>
    Public Language As String
    ''' <summary>
    ''' Compared with the TOperType values in CheckForPayment and ButtSave_Click. A value not listed
    ''' there is reported as unsupported, and no operation object is built.
    ''' </summary>
    Public Opertype As Integer
    ''' <summary>
    ''' Gives the initial selection for ComboPartners. After load, the combo handler writes the
    ''' user's choice back here, and CreateOperation copies it to the document. ObjectID and
    ''' OperatorID follow the same path.
    ''' </summary>
    Public PartnerID As Integer
    Public ObjectID As Integer
    Public OperatorID As Integer
    ''' <summary>
    ''' When this equals "pricein", the purchase price column is shown and used for line sums and
    ''' VAT. Any other value uses the selling price column instead.
    ''' </summary>
    Public ShowInOperation As String

    ''' <summary>
    ''' Holds a standard numeric format string such as N3 (three decimals with group separators).
    ''' Load sets it from the configured precision, and CalculateGrid applies it to the grid
    ''' columns.
    ''' </summary>
    Public QttyString As String
    Public PriceString As String

    ''' <summary>
    ''' Localised prefixes and messages filled by Translate. CalculateGrid and CreateOperation join
    ''' them with numbers or error text.
    ''' </summary>
    Public StrSum As String
    Public StrVat As String
    Public StrTotal As String
    Public StrError As String
    Public StrPayedSumMoreThanDocSum As String
    Public StrClose As String
    Public StrSuccesfullSave As String

    ''' <summary>
    ''' Stays False until Load has bound the combos and set their values. Until then CalculateGrid
    ''' does nothing, and the combo handlers do not overwrite the ID fields with the first row
    ''' picked while a list is bound.
    ''' </summary>
    Public Loaded As Boolean = False
    ''' <summary>
    ''' Mirrors Options.HasPayment of the operation type, as read in CheckForPayment2.
    ''' </summary>
    Public HasPayment As Boolean = False
    ''' <summary>
    ''' True while CalculateGrid writes its cells. Mono raises CellValueChanged on every assignment
    ''' (.NET only when the value changes), so those writes must not start it again.
    ''' </summary>
    Private Calculating As Boolean = False

    ''' <summary>
    ''' The order of steps matters. Translate runs while the grid columns exist, the lists are bound
    ''' before their SelectedValue is set, and Loaded turns True only afterwards, so the caller's
    ''' IDs survive. The first calculation then runs with the formats already chosen.
    ''' </summary>
    Private Sub Operation_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Translate()

        ' Exactly one price column stays visible, matching the price that CalculateGrid uses for
        ' sums.
        If ShowInOperation = "pricein" Then  'Виждаме от кой документ сме си дошли за да си покажем съответната цена
            DataGridView1.Columns(6).Visible = False
        Else
            DataGridView1.Columns(5).Visible = False
        End If
        ' Each If is tested in turn, so a later match replaces an earlier one. A value matching
        ' none keeps whatever the string held before.
        If GlobalData.WHPro.config.QttyFormat = 0 Then QttyString = "N2"
        If GlobalData.WHPro.config.QttyFormat = Telbebex.Setup.Configuration.TNumericPrecision.np0DigitsAfterPoint Then QttyString = "N0"
        If GlobalData.WHPro.config.QttyFormat = Telbebex.Setup.Configuration.TNumericPrecision.np1DigitsAfterPoint Then QttyString = "N1"
        If GlobalData.WHPro.config.QttyFormat = Telbebex.Setup.Configuration.TNumericPrecision.np2DigitsAfterPoint Then QttyString = "N2"
        If GlobalData.WHPro.config.QttyFormat = Telbebex.Setup.Configuration.TNumericPrecision.np3DigitsAfterPoint Then QttyString = "N3"
        If GlobalData.WHPro.config.QttyFormat = Telbebex.Setup.Configuration.TNumericPrecision.np4DigitsAfterPoint Then QttyString = "N4"
        If GlobalData.WHPro.config.QttyFormat = Telbebex.Setup.Configuration.TNumericPrecision.np5DigitsAfterPoint Then QttyString = "N5"
        If GlobalData.WHPro.config.QttyFormat = Telbebex.Setup.Configuration.TNumericPrecision.np6DigitsAfterPoint Then QttyString = "N6"

        ' The same mapping is used for prices. Both price columns receive this format.
        If GlobalData.WHPro.config.PriceFormat = 0 Then PriceString = "N2"
        If GlobalData.WHPro.config.PriceFormat = Telbebex.Setup.Configuration.TNumericPrecision.np0DigitsAfterPoint Then PriceString = "N0"
        If GlobalData.WHPro.config.PriceFormat = Telbebex.Setup.Configuration.TNumericPrecision.np1DigitsAfterPoint Then PriceString = "N1"
        If GlobalData.WHPro.config.PriceFormat = Telbebex.Setup.Configuration.TNumericPrecision.np2DigitsAfterPoint Then PriceString = "N2"
        If GlobalData.WHPro.config.PriceFormat = Telbebex.Setup.Configuration.TNumericPrecision.np3DigitsAfterPoint Then PriceString = "N3"
        If GlobalData.WHPro.config.PriceFormat = Telbebex.Setup.Configuration.TNumericPrecision.np4DigitsAfterPoint Then PriceString = "N4"
        If GlobalData.WHPro.config.PriceFormat = Telbebex.Setup.Configuration.TNumericPrecision.np5DigitsAfterPoint Then PriceString = "N5"
        If GlobalData.WHPro.config.PriceFormat = Telbebex.Setup.Configuration.TNumericPrecision.np6DigitsAfterPoint Then PriceString = "N6"

        ' The lists must be bound before the SelectedValue assignments below, or there is nothing
        ' to select.
        LoadPaymentTypes()
        LoadPartnersObjectsUsers()
        ComboPartners.SelectedValue = PartnerID
        ComboObjects.SelectedValue = ObjectID
        ComboUsers.SelectedValue = OperatorID

        ' Runs before Loaded is set and before any saving, so the payment panel matches the
        ' operation type from the start.
        CheckForPayment() 'Проверяваме дали операцията поддържа плащане
        Loaded = True
        CalculateGrid()
    End Sub
    ''' <summary>
    ''' Sets the captions in separate If blocks, one per recognised language. Columns 2 to 8 carry
    ''' the item, measure, quantity, purchase price, selling price, discount and sum headers, and
    ''' the rest of the form reads them by the same indexes.
    ''' </summary>
    Private Sub Translate()
        If Language = "bg" Then
            ButtSave.Text = "Запис"
            ButtCancel.Text = "Отказ"
            LblPartner.Text = "Партньор"
            LblObject.Text = "Обект"
            lblUser.Text = "Оператор"
            LblNote.Text = "Забележка"
            lblSum.Text = "Сума"
            LblStrDocNum.Text = "Документ"
            PaymentBox.Text = "Разплащане"
            DataGridView1.Columns(2).HeaderText = "Стока"
            DataGridView1.Columns(3).HeaderText = "Мярка"
            DataGridView1.Columns(4).HeaderText = "Кол."
            DataGridView1.Columns(5).HeaderText = "Дост. цена"
            DataGridView1.Columns(6).HeaderText = "Прод. цена"
            DataGridView1.Columns(7).HeaderText = "Т.О. "
            DataGridView1.Columns(8).HeaderText = "Сума"

            StrSum = "Сума: "
            StrVat = "ДДС: "
            StrTotal = "Тотал: "
            StrPayedSumMoreThanDocSum = "Сумата за плащане е по-голяма от сумата на документа"
            StrError = "Грешка. Описание на грешката:"
            StrClose = "Затвори"
            StrSuccesfullSave = "Успешен запис." & ControlChars.NewLine & "Документ "
        End If

        If Language = "en" Then
            ButtSave.Text = "Save"
            ButtCancel.Text = "Cancel"
            LblPartner.Text = "Partner"
            LblObject.Text = "Object"
            lblUser.Text = "Operator"
            LblNote.Text = "Note"
            lblSum.Text = "Sum"
            LblStrDocNum.Text = "Document"
            PaymentBox.Text = "Payment"
            DataGridView1.Columns(2).HeaderText = "Item"
            DataGridView1.Columns(3).HeaderText = "Measure"
            DataGridView1.Columns(4).HeaderText = "Qtty"
            DataGridView1.Columns(5).HeaderText = "Purc. price"
            DataGridView1.Columns(6).HeaderText = "Sell price"
            DataGridView1.Columns(7).HeaderText = "Discount"
            DataGridView1.Columns(8).HeaderText = "Sum"

            StrSum = "Sum: "
            StrVat = "Vat: "
            StrTotal = "Total: "
            StrPayedSumMoreThanDocSum = "Payment amount is greater than the sum of document"
            StrError = "Error.Description of the error:"
            StrClose = "Close"
            StrSuccesfullSave = "Succesfull." & ControlChars.NewLine & "Document "
        End If

        ' Only the Russian set also renames the window.
        If Language = "ru" Then
            Me.Text = " Трансформация документов"
            ButtSave.Text = "Сохранить"
            ButtCancel.Text = "Отмена"
            LblPartner.Text = "Партнер"
            LblObject.Text = "Объект"
            lblUser.Text = "Пользователь"
            LblNote.Text = "Примечание"
            lblSum.Text = "Сумма"
            LblStrDocNum.Text = "Документ"
            PaymentBox.Text = "Оплата"
            DataGridView1.Columns(2).HeaderText = "Товар"
            DataGridView1.Columns(3).HeaderText = "Ед. Изм."
            DataGridView1.Columns(4).HeaderText = "Кол."
            DataGridView1.Columns(5).HeaderText = "Прих. цена"
            DataGridView1.Columns(6).HeaderText = "Прод. цена"
            DataGridView1.Columns(7).HeaderText = "Скидка"
            DataGridView1.Columns(8).HeaderText = "Сумма"

            StrSum = "Сумма: "
            StrVat = "НДС: "
            StrTotal = "Итого: "
            StrPayedSumMoreThanDocSum = "Сумма платежа больше, чем сумма документа"
            StrError = "Ошибка.Описание ошибки:"
            StrClose = "Затвори"
            StrSuccesfullSave = "Успешная запись." & ControlChars.NewLine & "Документ "
        End If

        If Language = "ro" Then
            ButtSave.Text = "Inregistrare"
            ButtCancel.Text = "Refuz"
            LblPartner.Text = "Partener"
            LblObject.Text = "Locatie"
            lblUser.Text = "Utilizator"
            LblNote.Text = "Mentiune"
            lblSum.Text = "Sumă"
            LblStrDocNum.Text = "Document"
            PaymentBox.Text = "Plată"
            DataGridView1.Columns(2).HeaderText = "Marfa"
            DataGridView1.Columns(3).HeaderText = "U.M."
            DataGridView1.Columns(4).HeaderText = "Cant."
            DataGridView1.Columns(5).HeaderText = "Pret de achiz."
            DataGridView1.Columns(6).HeaderText = "Pret de vanz."
            DataGridView1.Columns(7).HeaderText = "Discount"
            DataGridView1.Columns(8).HeaderText = "Valoare"

            StrSum = "Suma: "
            StrVat = "TVA: "
            StrTotal = "Total: "
            StrPayedSumMoreThanDocSum = "Suma de plată este mai mare decât suma a documentului"
            StrError = "Eroare. Descrierea erorii:"
            StrClose = "Inchide"
            StrSuccesfullSave = "Succes piesa." & ControlChars.NewLine & "Document "
        End If
    End Sub

    ''' <summary>
    ''' Recomputes every row in place, then derives the three totals. It runs after load, after each
    ''' cell change and after each row deletion.
    ''' </summary>
    Private Sub CalculateGrid()
        If Not Loaded Or Calculating Then Exit Sub
        Calculating = True

        ' The formats are applied again on every run. Only quantity and prices use the configured
        ' precision.
        DataGridView1.Columns(4).DefaultCellStyle.Format = QttyString
        DataGridView1.Columns(5).DefaultCellStyle.Format = PriceString
        DataGridView1.Columns(6).DefaultCellStyle.Format = PriceString

        Dim TotalSumWithVat As Double = 0
        Dim VatSum As Double = 0
        Dim TotalSumWithoutVat As Double = 0

        '***------добавено на 28.11.2011 ------!!!!
        Dim vatprice As Boolean = GlobalData.WHPro.config.VATPrice
        ' D is only the target of TryParse. Its value is not used, and the cells are read again
        ' below through late binding.
        Dim D As Double = 0
        ' For each row, the per-unit VAT is computed for both prices after the discount. When
        ' prices include VAT (config VATPrice), the VAT is net minus net/(1+rate): price 120,
        ' discount 10 and rate 20 give net 108 and VAT 108 − 90 = 18. Otherwise it is net times
        ' rate: 100 with discount 10 and rate 20 gives 90 × 0.2 = 18.
        For i = 0 To DataGridView1.Rows.Count - 1
            ' Empty or non-numeric quantity, price and discount cells are set to 0 so the
            ' arithmetic below has numbers. These writes raise CellValueChanged, which the
            ' Calculating flag absorbs.
            If Not Double.TryParse(DataGridView1.Rows(i).Cells(4).Value, D) Then DataGridView1.Rows(i).Cells(4).Value = 0
            If Not Double.TryParse(DataGridView1.Rows(i).Cells(5).Value, D) Then DataGridView1.Rows(i).Cells(5).Value = 0
            If Not Double.TryParse(DataGridView1.Rows(i).Cells(6).Value, D) Then DataGridView1.Rows(i).Cells(6).Value = 0
            If Not Double.TryParse(DataGridView1.Rows(i).Cells(7).Value, D) Then DataGridView1.Rows(i).Cells(7).Value = 0

            'следващите два реда - копирано от grid.vb
            'при въвеждане на главна цена
            If vatprice = True Then
                'при въвеждане на  дост. цена
                DataGridView1.Rows(i).Cells("VatIN").Value = DataGridView1.Rows(i).Cells(5).Value - (DataGridView1.Rows(i).Cells(5).Value * DataGridView1.Rows(i).Cells(7).Value / 100) - ((DataGridView1.Rows(i).Cells(5).Value - (DataGridView1.Rows(i).Cells(5).Value * DataGridView1.Rows(i).Cells(7).Value / 100)) / (1 + (DataGridView1.Rows(i).Cells("VatValue").Value / 100)))
                'при въвеждане на  прод. цена
                DataGridView1.Rows(i).Cells("VatOut").Value = DataGridView1.Rows(i).Cells(6).Value - (DataGridView1.Rows(i).Cells(6).Value * DataGridView1.Rows(i).Cells(7).Value / 100) - ((DataGridView1.Rows(i).Cells(6).Value - (DataGridView1.Rows(i).Cells(6).Value * DataGridView1.Rows(i).Cells(7).Value / 100)) / (1 + (DataGridView1.Rows(i).Cells("VatValue").Value / 100)))
            Else
                'при въвеждане на дост. цена
                DataGridView1.Rows(i).Cells("VatIN").Value = ((DataGridView1.Rows(i).Cells(5).Value - (DataGridView1.Rows(i).Cells(5).Value * DataGridView1.Rows(i).Cells(7).Value / 100)) * (DataGridView1.Rows(i).Cells("VatValue").Value / 100))
                'при въвеждане на прод. цена
                DataGridView1.Rows(i).Cells("VatOut").Value = ((DataGridView1.Rows(i).Cells(6).Value - (DataGridView1.Rows(i).Cells(6).Value * DataGridView1.Rows(i).Cells(7).Value / 100)) * (DataGridView1.Rows(i).Cells("VatValue").Value / 100))
            End If

            ' The line sum is the quantity times the discounted chosen price, and VAT is added as
            ' per-unit VAT times quantity. For example, quantity 3 at 120 with a 10% discount
            ' gives 324, and at 20% included VAT adds 54.
            If ShowInOperation = "pricein" Then  'Виждаме от кой документ сме си дошли за да си покажем съответната цена
                DataGridView1.Rows(i).Cells("Suma").Value = DataGridView1.Rows(i).Cells(4).Value _
                        * (DataGridView1.Rows(i).Cells(5).Value - (DataGridView1.Rows(i).Cells(5).Value * DataGridView1.Rows(i).Cells(7).Value / 100))
                VatSum += DataGridView1.Rows(i).Cells("VatIN").Value * DataGridView1.Rows(i).Cells(4).Value

            Else
                DataGridView1.Rows(i).Cells("Suma").Value = DataGridView1.Rows(i).Cells(4).Value _
                        * (DataGridView1.Rows(i).Cells(6).Value - (DataGridView1.Rows(i).Cells(6).Value * DataGridView1.Rows(i).Cells(7).Value / 100))
                VatSum += DataGridView1.Rows(i).Cells("VatOut").Value * DataGridView1.Rows(i).Cells(4).Value

            End If

            ' Column 8 is added to whichever total the prices are expressed in. The other total is
            ' derived after the loop.
            If vatprice = True Then
                TotalSumWithVat += DataGridView1.Rows(i).Cells(8).Value
            Else
                TotalSumWithoutVat += DataGridView1.Rows(i).Cells(8).Value
            End If
        Next

        ' Continuing the example with VAT included: the total is 324 and the VAT is 54, so the sum
        ' without VAT is 270. With VAT-exclusive prices, the VAT is added to the net total
        ' instead.
        If vatprice = True Then
            TotalSumWithoutVat = TotalSumWithVat - VatSum
        Else
            TotalSumWithVat = TotalSumWithoutVat + VatSum
        End If

        ' The totals always show two decimals, whatever price format is configured.
        BoxSum.Text = StrSum & TotalSumWithoutVat.ToString("0.00")
        BoxVat.Text = StrVat & VatSum.ToString("0.00")
        BoxTotal.Text = StrTotal & TotalSumWithVat.ToString("0.00")
        ' The paid amount is reset to the full total on every recalculation, so an amount typed
        ' earlier is replaced after the next cell change.
        BoxPayedSum.Text = TotalSumWithVat.ToString("0.00")
        Calculating = False
    End Sub


    ''' <summary>
    ''' Binds every payment type, showing name and returning id as SelectedValue. CreateOperation
    ''' stores that id as the payment's type.
    ''' </summary>
    Private Sub LoadPaymentTypes()
        Dim PT As New DataTable
        PT = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT name,id from paymenttypes").Tables(0)
        ComboPaymentTypes.DataSource = PT
        ComboPaymentTypes.DisplayMember = "name"
        ComboPaymentTypes.ValueMember = "id"
    End Sub
    ''' <summary>
    ''' Fills the partner, object and user lists with rows whose deleted flag is 0. Each list shows
    ''' one text column and returns id as SelectedValue, which the combo handlers copy into the ID
    ''' fields.
    ''' </summary>
    Private Sub LoadPartnersObjectsUsers()
        Dim PartnersTable As New DataTable
        Dim ObjectsTable As New DataTable
        Dim UsersTable As New DataTable

        PartnersTable = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT company,id from partners where deleted=0").Tables(0)
        ComboPartners.DataSource = PartnersTable
        ComboPartners.DisplayMember = "company"
        ComboPartners.ValueMember = "id"

        ' Clearing the local variable does not unbind the combo, which still holds the table as
        ' its DataSource.
        PartnersTable = Nothing
        ObjectsTable = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT name,id from objects where deleted=0").Tables(0)
        ComboObjects.DataSource = ObjectsTable
        ComboObjects.DisplayMember = "name"
        ComboObjects.ValueMember = "id"

        ObjectsTable = Nothing
        UsersTable = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT name,id from users where deleted=0").Tables(0)
        ComboUsers.DataSource = UsersTable
        ComboUsers.DisplayMember = "name"
        ComboUsers.ValueMember = "id"

        UsersTable = Nothing

    End Sub
    ''' <summary>
    ''' Builds a throwaway operation object of the matching type only to read its
    ''' Options.HasPayment. The mapping from Opertype to class is repeated in ButtSave_Click, so a
    ''' new type must be added in both places.
    ''' </summary>
    Private Sub CheckForPayment()
        Try

            Select Case Opertype
                Case OperationData.OperType.TOperType.ptDelivery
                    CheckForPayment2(New Telbebex.Operations.Delivery(GlobalData.WHPro.dbApp, GlobalData.WHPro.dbApp, GlobalData.WHPro.config))
                Case OperationData.OperType.TOperType.ptSale
                    CheckForPayment2(New Telbebex.Operations.Sale(GlobalData.WHPro.dbApp, GlobalData.WHPro.dbApp, GlobalData.WHPro.config, CommonModule.TOperType.ptSale))
                Case OperationData.OperType.TOperType.ptWaste
                    CheckForPayment2(New Telbebex.Operations.Waste(GlobalData.WHPro.dbApp, GlobalData.WHPro.dbApp, GlobalData.WHPro.config))

                Case OperationData.OperType.TOperType.ptWriteOff
                    CheckForPayment2(New Telbebex.Operations.WriteOff(GlobalData.WHPro.dbApp, GlobalData.WHPro.dbApp, GlobalData.WHPro.config))
                Case OperationData.OperType.TOperType.ptRequest
                    CheckForPayment2(New Telbebex.Operations.Request(GlobalData.WHPro.dbApp, GlobalData.WHPro.dbApp, GlobalData.WHPro.config))
                Case OperationData.OperType.TOperType.ptOffer
                    CheckForPayment2(New Telbebex.Operations.Offer(GlobalData.WHPro.dbApp, GlobalData.WHPro.dbApp, GlobalData.WHPro.config))
                Case OperationData.OperType.TOperType.ptProformInvoice
                    CheckForPayment2(New Telbebex.Operations.ProformInvoice(GlobalData.WHPro.dbApp, GlobalData.WHPro.dbApp, GlobalData.WHPro.config))
                Case OperationData.OperType.TOperType.ptConsign
                    CheckForPayment2(New Telbebex.Operations.Consign(GlobalData.WHPro.dbApp, GlobalData.WHPro.dbApp, GlobalData.WHPro.config))
                Case OperationData.OperType.TOperType.ptOrder
                    CheckForPayment2(New Telbebex.Operations.Order(GlobalData.WHPro.dbApp, GlobalData.WHPro.dbApp, GlobalData.WHPro.config))
                Case OperationData.OperType.TOperType.ptDebitNote
                    CheckForPayment2(New Telbebex.Operations.DebitNote(GlobalData.WHPro.dbApp, GlobalData.WHPro.dbApp, GlobalData.WHPro.config, False))
                Case OperationData.OperType.TOperType.ptCreditNote
                    CheckForPayment2(New Telbebex.Operations.CreditNote(GlobalData.WHPro.dbApp, GlobalData.WHPro.dbApp, GlobalData.WHPro.config, False))
                Case OperationData.OperType.TOperType.ptRefund
                    CheckForPayment2(New Telbebex.Operations.Refund(GlobalData.WHPro.dbApp, GlobalData.WHPro.dbApp, GlobalData.WHPro.config))
                ' An unsupported type shows a message and leaves the payment panel as the designer
                ' set it.
                Case Else
                    MsgBox("Not supported Operation!")
                    Exit Sub
            End Select
        Catch ex As Exception
            MsgBox("Error:" & ControlChars.NewLine & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Shows or hides the payment panel and records the same choice in HasPayment.
    ''' </summary>
    Private Sub CheckForPayment2(ByVal a As Telbebex.Operations.operations)
        If a.Options.HasPayment = False Then
            PaymentBox.Visible = False
            HasPayment = False
        Else
            PaymentBox.Visible = True
            HasPayment = True
        End If
    End Sub

    Private Sub ButtCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Lays out the controls relative to the form size. For example, at 800×600 the grid becomes
    ''' 770×400, and Save and Cancel sit at x 620 and 700, y 525.
    ''' </summary>
    Private Sub Operation_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        DataGridView1.Size = New Size(Me.Width - 30, Me.Height - 200)
        LblNote.Location = New Point(LblNote.Location.X, Me.Height - 90)
        BoxNote.Size = New Size(Me.Width - 500, BoxNote.Size.Height)
        BoxNote.Location = New Point(BoxNote.Location.X, Me.Height - 75)
        ButtSave.Location = New Point(Me.Width - 180, Me.Height - 75)
        ButtCancel.Location = New Point(Me.Width - 100, Me.Height - 75)
        PaymentBox.Location = New Point(Me.Width - 490, Me.Height - 90)
    End Sub

    ''' <summary>
    ''' Only chooses the operation class. Copying, validation and saving happen in CreateOperation,
    ''' which catches its own errors, so this catch mainly sees constructor failures.
    ''' </summary>
    Private Sub ButtSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtSave.Click
        Try
            ' Записваме съответната операция
            Select Case Opertype
                Case OperationData.OperType.TOperType.ptDelivery
                    CreateOperation(New Telbebex.Operations.Delivery(GlobalData.WHPro.dbApp, GlobalData.WHPro.dbApp, GlobalData.WHPro.config), OperationData.OperType.TOperType.ptDelivery)

                Case OperationData.OperType.TOperType.ptSale
                    CreateOperation(New Telbebex.Operations.Sale(GlobalData.WHPro.dbApp, GlobalData.WHPro.dbApp, GlobalData.WHPro.config, CommonModule.TOperType.ptSale), OperationData.OperType.TOperType.ptSale)

                Case OperationData.OperType.TOperType.ptWaste
                    CreateOperation(New Telbebex.Operations.Waste(GlobalData.WHPro.dbApp, GlobalData.WHPro.dbApp, GlobalData.WHPro.config), OperationData.OperType.TOperType.ptWaste)

                Case OperationData.OperType.TOperType.ptWriteOff
                    CreateOperation(New Telbebex.Operations.WriteOff(GlobalData.WHPro.dbApp, GlobalData.WHPro.dbApp, GlobalData.WHPro.config), OperationData.OperType.TOperType.ptWriteOff)
                Case OperationData.OperType.TOperType.ptRequest
                    CreateOperation(New Telbebex.Operations.Request(GlobalData.WHPro.dbApp, GlobalData.WHPro.dbApp, GlobalData.WHPro.config), OperationData.OperType.TOperType.ptRequest)
                Case OperationData.OperType.TOperType.ptOffer
                    CreateOperation(New Telbebex.Operations.Offer(GlobalData.WHPro.dbApp, GlobalData.WHPro.dbApp, GlobalData.WHPro.config), OperationData.OperType.TOperType.ptOffer)
                Case OperationData.OperType.TOperType.ptProformInvoice
                    CreateOperation(New Telbebex.Operations.ProformInvoice(GlobalData.WHPro.dbApp, GlobalData.WHPro.dbApp, GlobalData.WHPro.config), OperationData.OperType.TOperType.ptProformInvoice)
                Case OperationData.OperType.TOperType.ptConsign
                    CreateOperation(New Telbebex.Operations.Consign(GlobalData.WHPro.dbApp, GlobalData.WHPro.dbApp, GlobalData.WHPro.config), OperationData.OperType.TOperType.ptConsign)
                Case OperationData.OperType.TOperType.ptOrder
                    CreateOperation(New Telbebex.Operations.Order(GlobalData.WHPro.dbApp, GlobalData.WHPro.dbApp, GlobalData.WHPro.config), OperationData.OperType.TOperType.ptOrder)
                Case OperationData.OperType.TOperType.ptDebitNote
                    CreateOperation(New Telbebex.Operations.DebitNote(GlobalData.WHPro.dbApp, GlobalData.WHPro.dbApp, GlobalData.WHPro.config, False), OperationData.OperType.TOperType.ptDebitNote)
                Case OperationData.OperType.TOperType.ptCreditNote
                    CreateOperation(New Telbebex.Operations.CreditNote(GlobalData.WHPro.dbApp, GlobalData.WHPro.dbApp, GlobalData.WHPro.config, False), OperationData.OperType.TOperType.ptCreditNote)

                Case OperationData.OperType.TOperType.ptRefund
                    CreateOperation(New Telbebex.Operations.Refund(GlobalData.WHPro.dbApp, GlobalData.WHPro.dbApp, GlobalData.WHPro.config), OperationData.OperType.TOperType.ptRefund)
                Case Else
                    MsgBox("Not supported Operation!")
                    Exit Sub
            End Select


        Catch ex As Exception
            MsgBox(StrError & ControlChars.NewLine & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' ClearOperation runs first so the object starts empty. The header then takes today's date,
    ''' the note and the three IDs last chosen in the combos.
    ''' </summary>
    Private Sub CreateOperation(ByVal a As Telbebex.Operations.operations, ByVal ot As Short)
        Try
            a.ClearOperation()
            a.DocDate = Date.Today
            a.DocNote = BoxNote.Text
            a.PartnerID = PartnerID
            a.ObjectID = ObjectID
            a.OperatorID = OperatorID
            ' One OperationData instance is refilled for each row and passed to AddOperationRow.
            ' Ratio, item ratio, currency id and rate are fixed at 1, and the end date is today.
            Dim AddOp As New OperationData
            For i = 0 To DataGridView1.Rows.Count - 1
                AddOp.GoodID = DataGridView1.Rows(i).Cells(0).Value
                AddOp.Code = DataGridView1.Rows(i).Cells(9).Value
                AddOp.Barcode1 = DataGridView1.Rows(i).Cells(10).Value
                AddOp.Catalog1 = DataGridView1.Rows(i).Cells(11).Value
                AddOp.Name = DataGridView1.Rows(i).Cells(2).Value
                AddOp.Measure = DataGridView1.Rows(i).Cells(3).Value
                AddOp.Ratio = 1
                AddOp.Quantity = DataGridView1.Rows(i).Cells(4).Value
                AddOp.Discount = DataGridView1.Rows(i).Cells(7).Value
                AddOp.PriceIn = DataGridView1.Rows(i).Cells(5).Value
                AddOp.PriceOut = DataGridView1.Rows(i).Cells(6).Value
                AddOp.VATIn = DataGridView1.Rows(i).Cells("VatIN").Value
                AddOp.VATOut = DataGridView1.Rows(i).Cells("VatOut").Value
                AddOp.VATValue = DataGridView1.Rows(i).Cells(12).Value
                AddOp.CurrencyID = 1
                AddOp.CurrencyRate = 1
                AddOp.Currency = ""
                AddOp.IsRecipe = False
                ' FixedPrice takes the selling price, while IsFixedPrice stays False.
                AddOp.FixedPrice = DataGridView1.Rows(i).Cells(6).Value
                AddOp.IsFixedPrice = False
                AddOp.ItemRatio = 1
                AddOp.EndDate = Date.Today
                a.AddOperationRow(AddOp)
            Next i

            ' A payment is attached only for types that support it. InitPayment prepares it with
            ' the supposed next account, and only the last row of its table receives the amount
            ' and type.
            If a.Options.HasPayment = True Then
                a.InitPayment(True, a.GetSupposedNextAcct())
                Dim lastrow As Int16 = a.Payment.PaymentTable.Rows.Count - 1
                ' An entered amount above SumToPay stops the save with a message, and nothing is
                ' written. Equal or smaller amounts are accepted. CDbl parses the box text using
                ' the current culture.
                If a.SumToPay < CDbl(BoxPayedSum.Text) Then
                    MsgBox(StrPayedSumMoreThanDocSum, MsgBoxStyle.Critical, Me.Text)
                    Exit Sub
                End If
                a.Payment.PaymentTable.Rows(lastrow)("Qtty") = CDbl(BoxPayedSum.Text)
                a.Payment.PaymentTable.Rows(lastrow)("Type") = ComboPaymentTypes.SelectedValue
            End If

            ' Validate runs before Save. An exception from either lands in the catch below, and
            ' the form stays editable.
            a.Validate()
            a.Save()
            ' DocNumber is zero-padded to ten digits, so 42 becomes 0000000042.
            lblDocNum.Text = "№" & a.DocNumber.ToString("0000000000")
            lblDocNum.Visible = True
            LblStrDocNum.Visible = True
            ' Locks every input so the saved document cannot be edited or saved again from this
            ' form.
            ButtSave.Enabled = False
            ButtCancel.Text = StrClose
            DataGridView1.Enabled = False
            BoxNote.Enabled = False
            ComboPaymentTypes.Enabled = False
            ComboPartners.Enabled = False
            ComboObjects.Enabled = False
            ComboUsers.Enabled = False
            BoxPayedSum.Enabled = False
            MsgBox(StrSuccesfullSave & " №" & a.DocNumber.ToString("0000000000"), , Me.Text)
            ' After the confirmation box closes, the whole application exits, not just this form.
            Application.Exit()
        Catch exp As Exception
            MsgBox(StrError & ControlChars.NewLine & exp.Message, MsgBoxStyle.Critical, Me.Text)
        End Try
    End Sub

    ''' <summary>
    ''' Edits to any column, including the VAT and sum columns written by the calculation itself,
    ''' lead here. The Calculating flag stops those nested calls.
    ''' </summary>
    Private Sub DataGridView1_CellValueChanged(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles DataGridView1.CellValueChanged
        CalculateGrid()
    End Sub

    ''' <summary>
    ''' Suppresses every key except digits and backspace that reaches the grid's KeyPress event, so
    ''' separators and a minus sign are rejected there.
    ''' </summary>
    Private Sub DataGridView1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles DataGridView1.KeyPress
        If Not Char.IsDigit(e.KeyChar) Then
            If e.KeyChar <> ChrW(Keys.Back) Then
                e.Handled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' A removed row drops out of the loop, so the totals shrink straight away.
    ''' </summary>
    Private Sub DataGridView1_UserDeletedRow(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewRowEventArgs) Handles DataGridView1.UserDeletedRow
        CalculateGrid()
    End Sub

    ''' <summary>
    ''' Ignored until Loaded, so binding the list does not replace the caller's PartnerID. The two
    ''' handlers below follow the same rule.
    ''' </summary>
    Private Sub ComboPartners_SelectedValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboPartners.SelectedValueChanged
        If Loaded Then PartnerID = CInt(ComboPartners.SelectedValue)
    End Sub
    Private Sub ComboObjects_SelectedValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboObjects.SelectedValueChanged
        If Loaded Then ObjectID = CInt(ComboObjects.SelectedValue)
    End Sub
    Private Sub ComboUsers_SelectedValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboUsers.SelectedValueChanged
        If Loaded Then OperatorID = CInt(ComboUsers.SelectedValue)
    End Sub

    ''' <summary>
    ''' Lets through number characters, backspace (8), comma (44) and period (46), so either decimal
    ''' separator can be typed. Any other key is suppressed.
    ''' </summary>
    Private Sub BoxPayedSum_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles BoxPayedSum.KeyPress
        If Not Char.IsNumber(e.KeyChar) And Not e.KeyChar = ChrW(8) And Not e.KeyChar = ChrW(44) And Not e.KeyChar = ChrW(46) Then
            e.Handled = True
        End If
    End Sub
End Class
