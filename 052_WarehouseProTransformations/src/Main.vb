' Lets the user pick warehouse documents of one operation type and open them as a single new
' document of another type. Main_Load translates the form, binds both operation-type combos and
' picks the Today period before it sets Loaded, so UpdateGrid runs a query only from the final
' call in Main_Load onward. UpdateGrid loads one grid row per document, built from the grouped
' operation lines, for the chosen source type and date range. The period combo, the two date
' pickers and the source combo rebuild DateString and reload the grid, while the search and marked
' checkboxes only change row visibility. ButtOK_Click checks the marked rows, reads their goods
' lines and fills a new Operation form for the target type, passing along the price side kept in
' ShowInOperation.
Imports JalreTia

Public Class Main
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Set by the caller before the form loads. It picks the translation block in Translate and is
    ''' also used as the column name read from operationtype.
    ''' </summary>
    Public Language As String
    Dim ds As New DataSet
    ''' <summary>
    ''' Holds the bounds of the preset period chosen in ComboPeriod. Both start at today, and
    ''' ComboPeriod_SelectedIndexChanged overwrites them for every preset other than All and Custom.
    ''' </summary>
    Dim DataFrom As Date = Today.Date.ToString("yyyy-MM-dd")
    Dim Datato As Date = Today.Date.ToString("yyyy-MM-dd")
    Dim Loaded As Boolean = False
    ''' <summary>
    ''' SQL fragment appended after the opertype condition in the grid query. An empty value means
    ''' no date restriction. Otherwise it has the form " and o.date&gt;='from' and o.date&lt;='to'
    ''' ", with both ends inclusive.
    ''' </summary>
    Public DateString As String = String.Empty
    Public PriceWihVat As Boolean = False
    ''' <summary>
    ''' Holds "pricein" or "priceout". UpdateGrid sets it from the source type to choose the summed
    ''' price column. ButtOK_Click then overwrites it from the target type before passing it to the
    ''' Operation form.
    ''' </summary>
    Public ShowInOperation As String = String.Empty
    Dim StrDiffObjects As String = String.Empty
    Dim StrDiffPartners As String = String.Empty
    Dim StrAreYouSureToContinue As String = String.Empty
    Dim StrError As String = String.Empty
    Dim StrNoMarkedDocs As String = String.Empty
    ''' <summary>
    ''' Translate must run first because it fills ComboPeriod's items; setting index 1 on an empty
    ''' list would fail. Loaded is set only after the combo bindings and the period change have
    ''' fired their events, so the single real load happens in the explicit UpdateGrid call.
    ''' </summary>
    Private Sub Main_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Translate()
        ComboPeriod.SelectedIndex = 1
        Loaded = True
        UpdateGrid()
        BoxFastSearch.Focus()
    End Sub
    ''' <summary>
    ''' Each supported language code ("bg", "en", "ru", "ro") sets captions, grid headers, message
    ''' texts and period items. Any other code leaves the designer texts unchanged and skips
    ''' LoadOpertypes, so the operation combos stay unbound. The period items are added in a fixed
    ''' order (All, Today, week, month, year, Custom), and ComboPeriod_SelectedIndexChanged relies
    ''' on those index positions.
    ''' </summary>
    Private Sub Translate()
        If Language = "bg" Then
            Me.Text = "Трансформация на документи"
            LblTransformFrom.Text = "Трансформиране от:"
            LblTo.Text = "към"
            lblPeriod.Text = "Период"
            LblDate.Text = "Дата"
            ButtOK.Text = "OK"
            ButtCancel.Text = "Отказ"
            LabelFastSearch.Text = "Бързо търсене"
            CheckMarked.Text = "Маркирани"
            CheckFilter.Text = "Филтър"
            LoadOpertypes("bg")
            DataGridView1.Columns(1).HeaderText = "Документ №"
            DataGridView1.Columns(2).HeaderText = "Партньор"
            DataGridView1.Columns(3).HeaderText = "Обект"
            DataGridView1.Columns(4).HeaderText = "Дата"
            DataGridView1.Columns(5).HeaderText = "Оператор"
            DataGridView1.Columns(6).HeaderText = "Сума"
            StrDiffObjects = "Маркираните документи са от различни обекти."
            StrDiffPartners = "Маркираните документи са с различен партньор."
            StrAreYouSureToContinue = "          Желаете ли да продължите?"
            StrError = "Грешка!"
            StrNoMarkedDocs = "Няма маркирани документи"
            ComboPeriod.Items.Clear()
            ComboPeriod.Items.Add("Всички")
            ComboPeriod.Items.Add("Днес")
            ComboPeriod.Items.Add("Една седмица назад")
            ComboPeriod.Items.Add("Един месец назад")
            ComboPeriod.Items.Add("Една година назад")
            ComboPeriod.Items.Add("По избор")
        End If
        If Language = "en" Then
            Me.Text = "Transformation of documents"
            LblTransformFrom.Text = "Transformation from:"
            LblTo.Text = "to"
            lblPeriod.Text = "Period"
            LblDate.Text = "Date"
            ButtOK.Text = "OK"
            ButtCancel.Text = "Cancel"
            LabelFastSearch.Text = "Fast search"
            CheckFilter.Text = "Filter"
            CheckMarked.Text = "Marked"
            LoadOpertypes("en")
            DataGridView1.Columns(1).HeaderText = "Document №"
            DataGridView1.Columns(2).HeaderText = "Partner"
            DataGridView1.Columns(3).HeaderText = "Object"
            DataGridView1.Columns(4).HeaderText = "Date"
            DataGridView1.Columns(5).HeaderText = "Operator"
            DataGridView1.Columns(6).HeaderText = "Sum"
            StrDiffObjects = "Marked documents are from a different object."
            StrDiffPartners = "Marked documents are with a different partner."
            StrAreYouSureToContinue = "          Do you want to continue?"
            StrError = "Error!"
            StrNoMarkedDocs = "No marked documents"
            ComboPeriod.Items.Clear()
            ComboPeriod.Items.Add("All")
            ComboPeriod.Items.Add("Today")
            ComboPeriod.Items.Add("A week ago")
            ComboPeriod.Items.Add("A month ago")
            ComboPeriod.Items.Add("A year ago")
            ComboPeriod.Items.Add("Custom")
        End If
        If Language = "ru" Then
            Me.Text = " Трансформация документов"
            LblTransformFrom.Text = "Трансформировать:"
            LblTo.Text = "к"
            lblPeriod.Text = "Диапазон дат"
            LblDate.Text = "Дата"
            ButtOK.Text = "OK"
            ButtCancel.Text = "Отмена"
            LabelFastSearch.Text = "Быстрый поиск"
            CheckFilter.Text = "Фильтр"
            CheckMarked.Text = "Отмеченные"
            LoadOpertypes("ru")
            DataGridView1.Columns(1).HeaderText = "Документ №"
            DataGridView1.Columns(2).HeaderText = "Партнер"
            DataGridView1.Columns(3).HeaderText = "Объект"
            DataGridView1.Columns(4).HeaderText = "Дата"
            DataGridView1.Columns(5).HeaderText = "Оператор"
            DataGridView1.Columns(6).HeaderText = "Сумма"
            StrDiffObjects = " Отмеченные документы из разных объектов."
            StrDiffPartners = " Отмеченные документы от разных партнеров."
            StrAreYouSureToContinue = "          Вы хотите продолжить?"
            StrError = "Ошибка!"
            StrNoMarkedDocs = "Внимание! Отметьте документы"
            ComboPeriod.Items.Clear()
            ComboPeriod.Items.Add("Все")
            ComboPeriod.Items.Add("Сегодня")
            ComboPeriod.Items.Add("Неделю назад")
            ComboPeriod.Items.Add("Месяц назад")
            ComboPeriod.Items.Add("Год назад")
            ComboPeriod.Items.Add("Выбрать интервал")
        End If
        If Language = "ro" Then
            Me.Text = "Transformarea documentelor"
            LblTransformFrom.Text = "Transformarea:"
            LblTo.Text = "la"
            lblPeriod.Text = "Perioadă"
            LblDate.Text = "Data"
            ButtOK.Text = "OK"
            ButtCancel.Text = "Refuz"
            LabelFastSearch.Text = "Cautare rapida"
            CheckFilter.Text = "Se filtrează"
            CheckMarked.Text = "Tagged"
            LoadOpertypes("ro")
            DataGridView1.Columns(1).HeaderText = "Document №"
            DataGridView1.Columns(2).HeaderText = "Partener"
            DataGridView1.Columns(3).HeaderText = "Obiect"
            DataGridView1.Columns(4).HeaderText = "Data"
            DataGridView1.Columns(5).HeaderText = "Operator"
            DataGridView1.Columns(6).HeaderText = "Sumă"
            StrDiffObjects = "Marcat documente de la un alt obiect."
            StrDiffPartners = "Documentele marcate cu un partener diferit."
            StrAreYouSureToContinue = "          Vrei să continui?"
            StrError = "Еroare!"
            StrNoMarkedDocs = "Nu există documente marcate"
            ComboPeriod.Items.Clear()
            ComboPeriod.Items.Add("Toate")
            ComboPeriod.Items.Add("Azi")
            ComboPeriod.Items.Add("O săptămână în urmă")
            ComboPeriod.Items.Add("O lună în urmă")
            ComboPeriod.Items.Add("Un an în urmă")
            ComboPeriod.Items.Add("La alegere")
        End If
    End Sub
    ''' <summary>
    ''' Reads the operation-type names from the column named by the language code, limited to a
    ''' fixed set of type ids. Two separate tables are loaded so that each combo gets its own
    ''' binding position; if both combos were bound to one table, they would share a currency
    ''' manager and choosing a source would also move the target. Setting DataSource raises
    ''' SelectedValueChanged, which reaches UpdateGrid while Loaded is still False.
    ''' </summary>
    Private Sub LoadOpertypes(ByVal language As String)
        Dim dt As New DataTable
        Dim dt1 As New DataTable
        dt = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT " & language & " as lang,id from operationtype where id in (1,2,3,11,12,13,14,15,19,26,27,34)").Tables(0)
        dt1 = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT " & language & " as lang,id from operationtype where id in (1,2,3,11,12,13,14,15,19,26,27,34)").Tables(0)
        ComboFromOperation.DataSource = dt
        ComboFromOperation.DisplayMember = "lang"
        ComboFromOperation.ValueMember = "id"
        ComboToOperation.DataSource = dt1
        ComboToOperation.DisplayMember = "lang"
        ComboToOperation.ValueMember = "id"
    End Sub
    ''' <summary>
    ''' A SelectedIndex of -1 occurs while the items are being cleared in Translate and is ignored.
    ''' The pickers are disabled first, and only Custom re-enables them. Each preset ends at today
    ''' and subtracts 7 days, 1 month or 1 year for the start.
    ''' </summary>
    Private Sub ComboPeriod_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboPeriod.SelectedIndexChanged
        If ComboPeriod.SelectedIndex = -1 Then Exit Sub
        DateFrom.Enabled = False
        DateTo.Enabled = False
        Select Case ComboPeriod.SelectedIndex
            Case 0
                DateString = ""
                UpdateGrid()
            Case 1
                DataFrom = DateAndTime.Today()
                Datato = DateAndTime.Today()
                DateString = " and o.date>='" & DataFrom.ToString("yyyy-MM-dd") & "' " & " and o.date<='" & Datato.ToString("yyyy-MM-dd") & "' "
                UpdateGrid()
            Case 2
                DataFrom = DateAndTime.DateAdd(DateInterval.Day, -7, DateAndTime.Today())
                Datato = DateAndTime.Today()
                DateString = " and o.date>='" & DataFrom.ToString("yyyy-MM-dd") & "' " & " and o.date<='" & Datato.ToString("yyyy-MM-dd") & "' "
                UpdateGrid()
            Case 3
                DataFrom = DateAndTime.DateAdd(DateInterval.Month, -1, DateAndTime.Today())
                Datato = DateAndTime.Today()
                DateString = " and o.date>='" & DataFrom.ToString("yyyy-MM-dd") & "' " & " and o.date<='" & Datato.ToString("yyyy-MM-dd") & "' "
                UpdateGrid()
            Case 4
                DataFrom = DateAndTime.DateAdd(DateInterval.Year, -1, DateAndTime.Today())
                Datato = DateAndTime.Today()
                DateString = " and o.date>='" & DataFrom.ToString("yyyy-MM-dd") & "' " & " and o.date<='" & Datato.ToString("yyyy-MM-dd") & "' "
                UpdateGrid()
            ' Custom does not query here. The grid reloads once a date picker's ValueChanged
            ' handler rebuilds DateString from both picker values.
            Case 5
                DateFrom.Enabled = True
                DateTo.Enabled = True
        End Select
    End Sub
    ''' <summary>
    ''' Clears the grid and reloads it with one row per document of the selected source type.
    ''' </summary>
    Private Sub UpdateGrid()
        ' Binding the combos in LoadOpertypes and setting ComboPeriod in Main_Load both raise
        ' change events that land here. Until Loaded is set just before Main_Load's own call, these calls
        ' return without querying.
        If Loaded = False Then Exit Sub
        DataGridView1.Rows.Clear()
        Dim VatPrice As Boolean = GlobalData.WHPro.config.VATPrice
        Dim Price As String = ""
        ' The source type decides which stored price is summed for the Sum column. Types 1, 3, 12,
        ' 37, 38 and 39 use pricein. Every other type, including ids outside the list, uses
        ' priceout.
        Select Case ComboFromOperation.SelectedValue
            Case 1
                Price = "o.pricein"
                ShowInOperation = "pricein"
            Case 2
                Price = "o.priceout"
                ShowInOperation = "priceout"
            Case 3
                Price = "o.pricein"
                ShowInOperation = "pricein"
            Case 11
                Price = "o.priceout"
                ShowInOperation = "priceout"
            Case 12
                Price = "o.pricein"
                ShowInOperation = "pricein"
            Case 13
                Price = "o.priceout"
                ShowInOperation = "priceout"
            Case 14
                Price = "o.priceout"
                ShowInOperation = "priceout"
            Case 15
                Price = "o.priceout"
                ShowInOperation = "priceout"
            Case 19
                Price = "o.priceout"
                ShowInOperation = "priceout"
            Case 26
                Price = "o.priceout"
                ShowInOperation = "priceout"
            Case 27
                Price = "o.priceout"
                ShowInOperation = "priceout"
            Case 34
                Price = "o.priceout"
                ShowInOperation = "priceout"
            Case 37
                Price = "o.pricein"
                ShowInOperation = "pricein"
            Case 38
                Price = "o.pricein"
                ShowInOperation = "pricein"
            Case 39
                Price = "o.pricein"
                ShowInOperation = "pricein"
            Case Else
                Price = "o.priceout"
                ShowInOperation = "priceout"
        End Select
        ' Groups the operation lines by document number, partner, object, date and operator, so a
        ' document with lines of qty 2 at 10 and qty 1 at 5 shows a sum of 25. Lines with
        ' partnerid 0 are left out. The opertype value is bound through the ? parameter, while
        ' DateString is appended as text.
        ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT o.Acct,p.company,ob.name,o.Date,u.name,sum(" & Price & "*o.qtty),o.partnerid,o.objectid,o.operatorid FROM (((operations o left join objects ob on o.ObjectID=ob.id) left join Users u on o.OperatorID=u.ID) left join partners p on o.partnerid=p.id) where o.partnerid<>0 and o.opertype=?" & DateString.ToString & "  group by o.Acct,p.company,ob.name,o.Date,u.name,o.partnerid,o.objectid,o.operatorid", ComboFromOperation.SelectedValue)
        For I As Integer = 0 To ds.Tables(0).Rows.Count - 1
            ' Grid columns are: mark (starting at 0, unmarked), document number, partner, object,
            ' date, operator, sum, partnerid, objectid and operatorid. ButtOK_Click reads the ids
            ' from cells 7 to 9.
            DataGridView1.Rows.Add(0, ds.Tables(0).Rows(I)(0), ds.Tables(0).Rows(I)(1), ds.Tables(0).Rows(I)(2), ds.Tables(0).Rows(I)(3), ds.Tables(0).Rows(I)(4), ds.Tables(0).Rows(I)(5), ds.Tables(0).Rows(I)(6), ds.Tables(0).Rows(I)(7), ds.Tables(0).Rows(I)(8))
        Next
        ds = Nothing
    End Sub
    ''' <summary>
    ''' Both date handlers rebuild the range from the current values of both pickers, so changing
    ''' either end keeps the other one.
    ''' </summary>
    Private Sub DateFrom_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DateFrom.ValueChanged
        Dim d1 As Date = DateFrom.Value
        Dim d2 As Date = DateTo.Value
        DateString = " and o.date>='" & d1.ToString("yyyy-MM-dd") & "' " & " and o.date<='" & d2.ToString("yyyy-MM-dd") & "' "
        UpdateGrid()
    End Sub
    Private Sub DateTo_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DateTo.ValueChanged
        Dim d1 As Date = DateFrom.Value
        Dim d2 As Date = DateTo.Value
        DateString = " and o.date>='" & d1.ToString("yyyy-MM-dd") & "' " & " and o.date<='" & d2.ToString("yyyy-MM-dd") & "' "
        UpdateGrid()
    End Sub
    ''' <summary>
    ''' Matches the search text, case-insensitively, against the document number in cell 1. With
    ''' Filter checked, rows that match are shown and all others are hidden. Without it, every row
    ''' up to the first match is made visible, the first match becomes the current cell, and the
    ''' loop stops there. An empty search text matches every row, so the first row gets selected.
    ''' </summary>
    Private Sub BoxFastSearch_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles BoxFastSearch.TextChanged
        Dim SearchString As String = ""
        For I As Integer = 0 To DataGridView1.Rows.Count - 1
            If Not CheckFilter.Checked Then DataGridView1.Rows(I).Visible = True
            SearchString = DataGridView1.Rows(I).Cells(1).Value
            If SearchString.Trim.ToLower.Contains(BoxFastSearch.Text.ToLower) = True Then
                If CheckFilter.Checked Then
                    DataGridView1.Rows(I).Visible = True
                    Continue For
                Else
                    DataGridView1.Rows(I).Visible = True
                    DataGridView1.CurrentCell = DataGridView1.Item(0, I)
                    Exit Sub
                End If
            End If
            If CheckFilter.Checked Then DataGridView1.Rows(I).Visible = False
        Next
    End Sub
    ''' <summary>
    ''' Unchecking shows every row again. Checking applies the same document-number filter as the
    ''' fast search to the whole grid, using the text already typed.
    ''' </summary>
    Private Sub CheckFilter_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckFilter.CheckedChanged
        Dim SearchString As String = ""
        If CheckFilter.Checked = False Then
            For I As Integer = 0 To DataGridView1.Rows.Count - 1
                DataGridView1.Rows(I).Visible = True
            Next
        Else
            For I As Integer = 0 To DataGridView1.Rows.Count - 1
                If Not CheckFilter.Checked Then DataGridView1.Rows(I).Visible = True
                SearchString = DataGridView1.Rows(I).Cells(1).Value
                If SearchString.Trim.ToLower.Contains(BoxFastSearch.Text.ToLower) = True Then
                    If CheckFilter.Checked Then
                        DataGridView1.Rows(I).Visible = True
                        Continue For
                    Else
                        DataGridView1.Rows(I).Visible = True
                        DataGridView1.CurrentCell = DataGridView1.Item(1, I)
                        Exit Sub
                    End If
                End If
                If CheckFilter.Checked Then DataGridView1.Rows(I).Visible = False
            Next
        End If
    End Sub
    ''' <summary>
    ''' Keeps the right-hand buttons, search box and checkboxes at fixed offsets from the form's
    ''' right and bottom edges. The grid and group box widen with the form, leaving a 120-pixel
    ''' strip on the right for those controls.
    ''' </summary>
    Private Sub Main_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        GroupBox1.Size = New System.Drawing.Size(Me.Width - 120, GroupBox1.Height)
        DataGridView1.Size = New System.Drawing.Size(Me.Width - 120, Me.Height - 150)
        ComboPeriod.Size = New System.Drawing.Size(Me.Width - 245, ComboPeriod.Size.Height)
        DateTo.Location = New System.Drawing.Point(Me.Width - 235, DateTo.Location.Y)
        ButtOK.Location = New Point(Me.Width - 100, ButtOK.Location.Y)
        ButtCancel.Location = New Point(Me.Width - 100, ButtCancel.Location.Y)
        ButtDelete.Location = New Point(Me.Width - 100, ButtDelete.Location.Y)
        CheckFilter.Location = New Point(Me.Width - 95, Me.Height - 75)
        CheckMarked.Location = New System.Drawing.Point(Me.Width - 95, Me.Height - 55)
        BoxFastSearch.Location = New System.Drawing.Point(Me.Width - 100, Me.Height - 100)
        ErrorBox.Location = New System.Drawing.Point(Me.Width - 100, ErrorBox.Location.Y)
        ErrorBox.Size = New System.Drawing.Size(ErrorBox.Size.Width, Me.Height - 240)
        LabelFastSearch.Location = New System.Drawing.Point(Me.Width - 105, Me.Height - 120)
    End Sub
    ''' <summary>
    ''' The first pass counts the marked rows and compares each row's partner (cell 7) and object
    ''' (cell 8) with the first marked row. Any difference sets a flag for the warning below.
    ''' </summary>
    Private Sub ButtOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtOK.Click
        Dim Checked As Boolean = False
        Dim CheckPartner As Boolean = False
        Dim CheckOject As Boolean = False
        Dim Marked As Integer = 0
        Dim ObjectID As Integer
        Dim PartnerID As Integer
        For I As Integer = 0 To DataGridView1.Rows.Count - 1
            If DataGridView1.Rows(I).Cells(0).Value = True Then
                If Marked = 0 Then
                    PartnerID = DataGridView1.Rows(I).Cells(7).Value
                    ObjectID = DataGridView1.Rows(I).Cells(8).Value
                Else
                    If PartnerID <> DataGridView1.Rows(I).Cells(7).Value Then CheckPartner = True
                    If ObjectID <> DataGridView1.Rows(I).Cells(8).Value Then CheckOject = True
                End If
                Marked += 1
                Checked = True
            End If
        Next
        ' When no row is marked, the message is shown in ErrorBox and nothing opens.
        If Checked = False Then
            ErrorBox.Visible = True
            ErrorBox.Text = StrNoMarkedDocs
            Exit Sub
        End If
        ' Mixed partners or objects only produce a warning. Processing continues only when the
        ' user answers Yes, and No or Cancel aborts.
        If CheckPartner = True Or CheckOject = True Then
            Dim str As String = String.Empty
            If CheckPartner = True Then str = StrDiffPartners & vbNewLine
            If CheckOject = True Then str = str & StrDiffObjects & vbNewLine
            str = str & vbNewLine & "        " & StrAreYouSureToContinue
            Dim dr As DialogResult = MessageBox.Show(str, Me.Text, MessageBoxButtons.YesNoCancel)
            If dr = DialogResult.Cancel Then Exit Sub
            If dr = DialogResult.No Then Exit Sub
            If dr = DialogResult.Yes Then
            Else
                Exit Sub
            End If
        End If
        ' The target type decides the price side for the new document, using the same
        ' type-to-column mapping as UpdateGrid, so ShowInOperation now reflects the target rather
        ' than the source.
        Select Case ComboToOperation.SelectedValue
            Case 1
                ShowInOperation = "pricein"
            Case 2
                ShowInOperation = "priceout"
            Case 3
                ShowInOperation = "pricein"
            Case 11
                ShowInOperation = "priceout"
            Case 12
                ShowInOperation = "pricein"
            Case 13
                ShowInOperation = "priceout"
            Case 14
                ShowInOperation = "priceout"
            Case 15
                ShowInOperation = "priceout"
            Case 19
                ShowInOperation = "priceout"
            Case 26
                ShowInOperation = "priceout"
            Case 27
                ShowInOperation = "priceout"
            Case 34
                ShowInOperation = "priceout"
            Case 37
                ShowInOperation = "pricein"
            Case 38
                ShowInOperation = "pricein"
            Case 39
                ShowInOperation = "pricein"
            Case Else
                ShowInOperation = "priceout"
        End Select
        Dim f As New Operation
        f.Language = Language
        ' rowIndex numbers the goods lines from 1 without restarting between documents; for
        ' example, two marked documents with 3 and 2 lines give rows 1 to 5. The header fields
        ' (partner, object, operator and their names) are taken from the first marked row only.
        Dim rowIndex As Integer = 1
        Dim headFilled As Boolean = False
        For I As Integer = 0 To DataGridView1.Rows.Count - 1
            If DataGridView1.Rows(I).Cells(0).Value = True Then
                If headFilled = False Then
                    f.PartnerID = DataGridView1.Rows(I).Cells(7).Value
                    f.ObjectID = DataGridView1.Rows(I).Cells(8).Value
                    f.OperatorID = DataGridView1.Rows(I).Cells(9).Value
                    f.BoxPartner.Text = DataGridView1.Rows(I).Cells(2).Value.ToString
                    f.BoxObject.Text = DataGridView1.Rows(I).Cells(3).Value.ToString
                    f.BoxOperator.Text = DataGridView1.Rows(I).Cells(5).Value.ToString
                    headFilled = True
                End If
                Dim dt As New DataTable
                ' Loads the goods lines of one marked document, matched by document number and the
                ' source type that is still selected.
                dt = GlobalData.WHPro.dbApp.ExecuteDataset("select g.id,g.name,g.measure1,o.qtty,o.pricein,o.priceout,o.discount,g.code,g.barcode1,g.catalog1,v.vatvalue from (operations o left join goods g on o.goodid=g.id) left join vatgroups v on g.taxgroup=v.id where o.acct=? and o.opertype=?", DataGridView1.Rows(I).Cells(1).Value, ComboFromOperation.SelectedValue).Tables(0)
                For J As Integer = 0 To dt.Rows.Count - 1
                    Dim price As Double = 0D
                    If ShowInOperation = "pricein" Then
                        price = dt.Rows(J).Item(4)
                        ' A discount greater than 0 is reversed to get the list price: price times
                        ' 100 / (100 - discount). For example, a stored 90 with a 10 discount
                        ' becomes 90 × 100 / 90 = 100. The line total in the ninth value uses the
                        ' stored price, giving qty 2 × 90 = 180.
                        If dt.Rows(J).Item(6) > 0 Then price = price * (100 / (100 - dt.Rows(J).Item(6)))
                        ' Values in order: good id, row number, name, measure, qty, pricein,
                        ' priceout, discount, total, code, barcode, catalog and VAT value. The
                        ' restored price takes the pricein or priceout position according to
                        ' ShowInOperation.
                        f.DataGridView1.Rows.Add(dt.Rows(J).Item(0), rowIndex, dt.Rows(J).Item(1), dt.Rows(J).Item(2), dt.Rows(J).Item(3), price, dt.Rows(J).Item(5), dt.Rows(J).Item(6), CDbl(dt.Rows(J).Item(3) * dt.Rows(J).Item(4)), dt.Rows(J).Item(7), dt.Rows(J).Item(8), dt.Rows(J).Item(9), dt.Rows(J).Item(10))
                    Else
                        price = dt.Rows(J).Item(5)
                        If dt.Rows(J).Item(6) > 0 Then price = price * (100 / (100 - dt.Rows(J).Item(6)))
                        f.DataGridView1.Rows.Add(dt.Rows(J).Item(0), rowIndex, dt.Rows(J).Item(1), dt.Rows(J).Item(2), dt.Rows(J).Item(3), dt.Rows(J).Item(4), price, dt.Rows(J).Item(6), CDbl(dt.Rows(J).Item(3) * dt.Rows(J).Item(5)), dt.Rows(J).Item(7), dt.Rows(J).Item(8), dt.Rows(J).Item(9), dt.Rows(J).Item(10))
                    End If
                    rowIndex = rowIndex + 1
                Next
            End If
        Next
        f.Text = ComboToOperation.Text
        f.Language = Language
        ' The Operation form gets the target type, its caption from the target combo and the price
        ' side, then opens modally, so this form waits until it closes.
        f.Opertype = ComboToOperation.SelectedValue
        f.ShowInOperation = Me.ShowInOperation
        f.ShowDialog()
    End Sub
    Private Sub ButtCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtCancel.Click
        Me.Close()
    End Sub
    Private Sub ComboFromOperation_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboFromOperation.SelectedValueChanged
        UpdateGrid()
    End Sub
    ''' <summary>
    ''' Checking hides the rows whose mark cell is 0 and leaves the marked rows as they are.
    ''' Unchecking shows every row, including rows hidden by the search filter.
    ''' </summary>
    Private Sub CheckMarked_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckMarked.CheckedChanged
        If CheckMarked.Checked = True Then
            For I As Integer = 0 To DataGridView1.Rows.Count - 1
                If DataGridView1.Rows(I).Cells(0).Value = 0 Then
                    DataGridView1.Rows(I).Visible = False
                End If
            Next
        Else
            For I As Integer = 0 To DataGridView1.Rows.Count - 1
                DataGridView1.Rows(I).Visible = True
            Next
        End If
    End Sub
    ''' <summary>
    ''' Hides the "no marked documents" message once the current row's mark cell equals 1.
    ''' </summary>
    Private Sub DataGridView1_CellClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs)
        If DataGridView1.CurrentRow.Cells(0).Value = 1 Then
            ErrorBox.Visible = False
        End If
    End Sub
End Class
