' Sets up the alcohol declaration form when it loads. It patches the text of an installed
' application's dictionary resource file, fills the printer list and the default selections, and
' builds an in-memory table of product codes and names. It then reads the company's registration
' data, its own licenses and its partners' licenses from the database. ReadMyInfo chains into the
' license and object loaders, and each loader reuses the shared ds field. Stored database values
' pack several fields into one column, separated by "^" or "@".
Imports JalreTia.GlobalData
Imports System.IO

Partial Public Class Main
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Load order matters here: the dictionary patch runs first, and ReadMyInfo then chains into
    ''' the other database loaders. The printer list is trimmed only after everything else has
    ''' loaded.
    ''' </summary>
    Private Sub Main_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        CheckforDictionary()
        Dim sz As String = ""
        ' InstalledPrinters yields each printer name as a string, in the order the system
        ' enumerates them.
        For Each sz In Printing.PrinterSettings.InstalledPrinters
            ComboPrinters.Items.Add(sz)
        Next
        ' Setting SelectedIndex to 0 requires each combo box to already hold at least one item;
        ' otherwise it throws ArgumentOutOfRangeException.
        ComboPeriod.SelectedIndex = 0
        ComboYear.SelectedIndex = 0
        CbDeclarationType.SelectedIndex = 0
        ' The table is added without a name and is always reached as Tables(0), so dsAlkProd must
        ' hold no table before this runs. Columns added without a type are String, so a code such
        ' as 200 is stored as the text "200".
        dsAlkProd.Tables.Add()
        dsAlkProd.Tables(0).Columns.Add("ID")
        dsAlkProd.Tables(0).Columns.Add("Name")
        dsAlkProd.Tables(0).Rows.Add(200, "Водка")
        dsAlkProd.Tables(0).Rows.Add(211, "Ликероводочные изделия с содержанием этилового спирта до 25% включительно")
        dsAlkProd.Tables(0).Rows.Add(212, "Ликероводочные изделия с содержанием этилового спирта свыше 25%")
        dsAlkProd.Tables(0).Rows.Add(230, "Коньяки, реализуемые в бутылках")
        dsAlkProd.Tables(0).Rows.Add(231, "Коньяки обработанные, предназначенные для отгрузки с целью розлива на других предприятиях или промпереработки")
        dsAlkProd.Tables(0).Rows.Add(241, "Напитки коньячные, бренди с содержанием этилового спирта до 25% включительно")
        dsAlkProd.Tables(0).Rows.Add(242, "Напитки коньячные, бренди с содержанием этилового спирта свыше 25%")
        dsAlkProd.Tables(0).Rows.Add(250, "Напитки винные с содержанием этилового спирта до 25% включительно")
        dsAlkProd.Tables(0).Rows.Add(251, "Напитки винные с содержанием этилового спирта свыше 25%")
        dsAlkProd.Tables(0).Rows.Add(260, "Слабоалкогольная продукция")
        dsAlkProd.Tables(0).Rows.Add(270, "Другие спиртные напитки с содержанием этилового спирта до 25% включительно")
        dsAlkProd.Tables(0).Rows.Add(280, "Другие спиртные напитки с содержанием этилового спирта свыше 25%")
        dsAlkProd.Tables(0).Rows.Add(400, "Вина натуральные")
        dsAlkProd.Tables(0).Rows.Add(410, "Вина (за исключением натуральных, игристых и шампанских)")
        dsAlkProd.Tables(0).Rows.Add(420, "Вино плодовое, вино медовое не являющиеся натуральными.")
        dsAlkProd.Tables(0).Rows.Add(440, "Вина игристые")
        dsAlkProd.Tables(0).Rows.Add(450, "Вина шампанские")
        dsAlkProd.Tables(0).Rows.Add(420, "Вина плодовые")
        dsAlkProd.Tables(0).Rows.Add(460, "Другие вина (вермуты, плодово-виноградные вина, фруктово-виноградные вина и другое)")
        dsAlkProd.Tables(0).Rows.Add(500, "Пиво с содержанием объемной доли этилового спирта свыше 0,5 % и до 8,6% включительно")
        dsAlkProd.Tables(0).Rows.Add(510, "Пиво с содержанием объемной доли этилового спирта свыше 8,6 %")
        dsAlkProd.Tables(0).Rows.Add(520, "Напитки, изготавливаемые на основе пива")
        Call ReadMyInfo()
        ' The check keeps RemoveAt from throwing when no printers are installed; otherwise the
        ' first enumerated name is dropped.
        If ComboPrinters.Items.Count > 0 Then
            ComboPrinters.Items.RemoveAt(0)
        End If
    End Sub

    ''' <summary>
    ''' Looks for Dictionary.ru.xml under the 64-bit Program Files folder first, then the x86 one.
    ''' It makes a one-time "_original" copy, rewrites six fixed label values, and shows LabelInfo
    ''' with Timer1 started only when at least one line was changed.
    ''' </summary>
    Sub CheckforDictionary()
        Dim FileName As String = ""
        Dim FLG1, MustReplace As Boolean
        FLG1 = False
        MustReplace = False
        If File.Exists("C:\Program Files\Telbebex\Warehouse Pro\Resources\Dictionary.ru.xml") Then
            FileName = "C:\Program Files\Telbebex\Warehouse Pro\Resources\Dictionary.ru.xml"
            If File.Exists("C:\Program Files\Telbebex\Warehouse Pro\Resources\Dictionary.ru_original.xml") Then
                FLG1 = True
            Else
                ' A failed copy, such as one denied access, is swallowed, so processing goes on
                ' without a backup.
                Try
                    File.Copy("C:\Program Files\Telbebex\Warehouse Pro\Resources\Dictionary.ru.xml", "C:\Program Files\Telbebex\Warehouse Pro\Resources\Dictionary.ru_original.xml")
                Catch ex As Exception
                End Try
            End If
        ElseIf File.Exists("C:\Program files (x86)\Telbebex\Warehouse Pro\Resources\Dictionary.ru.xml") Then
            FileName = "C:\Program files (x86)\Telbebex\Warehouse Pro\Resources\Dictionary.ru.xml"
            If File.Exists("C:\Program files (x86)\Telbebex\Warehouse Pro\Resources\Dictionary.ru_original.xml") Then
                FLG1 = True
            Else
                Try
                    File.Copy("C:\Program files (x86)\Telbebex\Warehouse Pro\Resources\Dictionary.ru.xml", "C:\Program files (x86)\Telbebex\Warehouse Pro\Resources\Dictionary.ru_original.xml")
                Catch ex As Exception
                End Try
            End If
        Else
            ' FileName is still empty when neither file exists, so the method leaves without
            ' touching anything.
            If FileName = "" Then
                Exit Sub
            End If
        End If
        Try
            Dim sLines As String() = File.ReadAllLines(FileName)
            For i = 0 To sLines.Length - 1
                ' A match replaces the whole line, not just the value element. Once a file is
                ' patched these texts no longer match, so later runs leave MustReplace False and
                ' the notice shows only on the run that changed the file.
                If sLines(i).Contains("<value>Местоположение 1</value>") Then
                    sLines(i) = "<value>Код производителя</value>"
                    MustReplace = True
                End If
                If sLines(i).Contains("<value>Местоположение 2</value>") Then
                    sLines(i) = "<value>Товарно-тран. накладная</value>"
                    MustReplace = True
                End If
                If sLines(i).Contains("<value>Местоположение 3</value>") Then
                    sLines(i) = "<value>Таможенной декларация</value>"
                    MustReplace = True
                End If
                If sLines(i).Contains("<value>Mercator</value>") Then
                    sLines(i) = "<value>Алкоголь (1)</value>"
                    MustReplace = True
                End If
                If sLines(i).Contains("<value>Mr.Bricolage</value>") Then
                    sLines(i) = "<value>Расфасовка (л.)</value>"
                    MustReplace = True
                End If
                If sLines(i).Contains("<value>Praktiker</value>") Then
                    sLines(i) = "<value>Код продукции</value>"
                    MustReplace = True
                End If
            Next
            ' The whole file is written back whether or not any line changed, using StreamWriter's
            ' default UTF-8 encoding. A read or write error is swallowed, and MustReplace keeps
            ' whatever it was set to before the error.
            Using Writer As New StreamWriter(FileName)
                For Each line As String In sLines
                    Writer.WriteLine(line)
                Next
            End Using
        Catch ex As Exception
        End Try
        If MustReplace = True Then
            LabelInfo.Visible = True
            Timer1.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Reads the registration row with code '999'. By select order, item 0 is company, 1 mol, 2
    ''' city, 3 address, 4 phone, 5 email, 6 bulstat (stored as INN) and 7 taxno (stored as KPP).
    ''' </summary>
    Sub ReadMyInfo()
        ds = WHPro.dbApp.ExecuteDataset("select company,mol,city,address,phone,email,bulstat,taxno from registration where code like '999'")
        Me.Text = "Aлкогольные декларации"
        ' Any failure inside this block jumps to Catch, whether from a missing row at Rows(0) or
        ' from too few separated parts. Labels filled before the failure keep their text.
        Try
            Dim s As String = ""
            Dim Words() As String
            LblCompany.Text = "Фирма: " & ds.Tables(0).Rows(0).Item(0).ToString
            INN = ds.Tables(0).Rows(0).Item(6).ToString
            KPP = ds.Tables(0).Rows(0).Item(7).ToString
            Email = ds.Tables(0).Rows(0).Item(5).ToString
            Phone = ds.Tables(0).Rows(0).Item(4).ToString
            Company = ds.Tables(0).Rows(0).Item(0).ToString
            ' The mol column holds two names joined by "^", head first. For example, "A^B" gives
            ' MOL "A" and Accountant "B".
            s = ds.Tables(0).Rows(0).Item(1).ToString
            Words = s.Split(New Char() {"^"c})
            MOL = Words(0).ToString
            LblMol.Text = "Руководитель: " & Words(0).ToString
            Accountant = Words(1).ToString
            LblAccountant.Text = "Главный бухгалтер: " & Words(1)
            LblNN.Text = "ИНН: " & INN
            LblKPP.Text = "КПП: " & KPP
            City = ds.Tables(0).Rows(0).Item(2).ToString
            Dim RawAddress() As String
            ' The address column holds ten "^"-separated parts, assigned in order to CodeCountry
            ' through Litera. Fewer than ten parts throws and lands in Catch.
            RawAddress = Split(ds.Tables(0).Rows(0).Item(3).ToString, "^")
            City = ds.Tables(0).Rows(0).Item(2).ToString
            CodeCountry = RawAddress(0)
            Indeks = RawAddress(1)
            CodeRegion = RawAddress(2)
            Raion = RawAddress(3)
            NaselPunkt = RawAddress(4)
            Street = RawAddress(5)
            Nomer = RawAddress(6)
            Korpus = RawAddress(7)
            Kvart = RawAddress(8)
            Litera = RawAddress(9)
            LblEmail.Text = "E-mail: " & Email
            LblPhone.Text = "Тел: " & Phone
            ds = Nothing
            ButtChangeAddress.Text = "Изменить"
        Catch ex As Exception
            ' Without complete registration data the button offers "Добавить" (add) instead of
            ' "Изменить" (edit). The ds field is not cleared on this path.
            ButtChangeAddress.Text = "Добавить"
        End Try
        ' These loaders run whether or not the registration data was read.
        Call ReadMyLicense()
        Call ReadPartnersLicenses()
        Call ReadObjects()
    End Sub

    ''' <summary>
    ''' Columns note1 and note2 of the registration row each hold one own license as "@"-separated
    ''' fields, and the first six fields fill one grid row. A value of length 0 or 1 counts as no
    ''' license.
    ''' </summary>
    Private Sub ReadMyLicense()
        Dim szLicense, szLicense2 As String
        Dim rFields As Object
        Dim aLicenses, aLicenses2 As ArrayList
        DataGridLicenses.Rows.Clear()
        szLicense = ""
        szLicense2 = ""
        ds = WHPro.dbApp.ExecuteDataset("select note1,note2 from registration where code like '999'")
        ' If several rows match, the loop keeps the values of the last one.
        For Each rFields In ds.Tables(0).Rows
            szLicense = rFields(0).ToString
            szLicense2 = rFields(1).ToString
        Next
        If Len(szLicense) > 1 Then
            aLicenses = New ArrayList
            aLicenses.AddRange(Split(szLicense, "@"))
            Me.DataGridLicenses.Rows.Add(aLicenses(0).ToString, aLicenses(1).ToString, aLicenses(2).ToString, aLicenses(3).ToString, aLicenses(4).ToString, aLicenses(5).ToString)
        End If
        If Len(szLicense2) > 1 Then
            aLicenses2 = New ArrayList
            aLicenses2.AddRange(Split(szLicense2, "@"))
            Me.DataGridLicenses.Rows.Add(aLicenses2(0).ToString, aLicenses2(1).ToString, aLicenses2(2).ToString, aLicenses2(3).ToString, aLicenses2(4).ToString, aLicenses2(5).ToString)
        End If
        ' Only two license slots exist, note1 and note2, so two rows disable adding. With two
        ' rows, delete and edit keep whatever state they already had.
        If DataGridLicenses.Rows.Count = 2 Then
            ButtAddLicense.Enabled = False
        End If
        If DataGridLicenses.Rows.Count = 1 Then
            ButtAddLicense.Enabled = True
            ButtDelLicense.Enabled = True
            ButtEditLicense.Enabled = True
        End If
        If DataGridLicenses.Rows.Count = 0 Then
            ButtDelLicense.Enabled = False
            ButtEditLicense.Enabled = False
            ButtAddLicense.Enabled = True
        End If
        ds = Nothing
    End Sub

    ''' <summary>
    ''' Loads partners whose bankvatname is longer than one character. That column holds
    ''' "@"-separated license fields, and each grid row gets six license fields, then company, id,
    ''' bulstat, taxno and a flag, eleven cells in all.
    ''' </summary>
    Private Sub ReadPartnersLicenses()
        Me.DataGridLicensesSuppliers.Rows.Clear()
        Dim sz As String
        Dim Q, i, Flag As Integer
        Dim aLicenses As New ArrayList
        sz = ""
        ds = WHPro.dbApp.ExecuteDataset("select bankvatname,company,id,bulstat,taxno from partners where len(bankvatname)>1")
        For Q = 0 To ds.Tables(0).Rows.Count - 1
            sz = ds.Tables(0).Rows(Q).Item(0).ToString
            aLicenses.Clear()
            aLicenses.AddRange(Split(sz, "@"))
            ' The seventh license field becomes an integer flag. For example, "...@1" gives 1,
            ' while a value with only six fields or non-numeric text is caught and leaves 0.
            Flag = 0
            Try
                Flag = CInt(aLicenses(6))
            Catch ex As Exception
            End Try
            Me.DataGridLicensesSuppliers.Rows.Add(aLicenses(0).ToString, aLicenses(1).ToString, aLicenses(2).ToString, aLicenses(3).ToString, aLicenses(4).ToString, aLicenses(5).ToString, ds.Tables(0).Rows(Q).Item(1).ToString, ds.Tables(0).Rows(Q).Item(2).ToString, ds.Tables(0).Rows(Q).Item(3).ToString, ds.Tables(0).Rows(Q).Item(4).ToString, Flag)
        Next
        If Me.DataGridLicensesSuppliers.Rows.Count > 0 Then
            ' Cell 8 holds bulstat, following the six license fields, company and id. Trailing
            ' spaces are trimmed, such as the padding from a fixed-width column.
            For i = 0 To Me.DataGridLicensesSuppliers.Rows.Count - 1
                Me.DataGridLicensesSuppliers.Rows(i).Cells(8).Value = RTrim(Me.DataGridLicensesSuppliers.Rows(i).Cells(8).Value.ToString)
            Next
        Else
            ' With no rows, edit and delete are disabled; when rows exist, these buttons keep
            ' their earlier state.
            Me.ButtEditLicenseSupplier.Enabled = False
            Me.ButtDelLicenseSupplier.Enabled = False
        End If
        ' Leaves the grid in view mode: save and cancel are hidden, editing is off, and a click
        ' selects the whole row.
        Me.ButtCancelSupplier.Visible = False
        Me.ButtSaveSupplier.Visible = False
        Me.DataGridLicensesSuppliers.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        Me.DataGridLicensesSuppliers.ReadOnly = True
    End Sub
End Class
