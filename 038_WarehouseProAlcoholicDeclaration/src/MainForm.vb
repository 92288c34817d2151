' Writes one quarterly declaration XML file per call, built from the form's selections, two
' license grids, shared company fields and several SQL queries. The chosen quarter and year first
' become period codes, an end date and three SQL date-filter fragments, which are stored in
' variables not declared in this method and then spliced into later queries. The file is streamed
' in fixed order: header and report form, reference lists from DataGridLicensesSuppliers,
' organization details and responsible persons, then one turnover block per object from
' objectsalko. Each object's block is filled from per-lot movement rows and matching purchase
' rows. Every WriteStartElement must pair with exactly one WriteEndElement, so the nesting only
' stays valid if branches keep their open and close calls balanced.
#Region "Imports"

Imports System.IO.Ports
Imports System.Text
Imports System.Drawing.Drawing2D
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports Microsoft.Win32
Imports DeviceServer
Imports System.Xml
Imports JalreTia
Imports JalreTia.GlobalData

#End Region 'Imports

Partial Public Class Main
    Inherits System.Windows.Forms.Form

#Region "Workspace"

#Region "Nested classes"


#End Region 'Nested classes

#Region "Methods"

    ''' <summary>
    ''' Runs as a single pass: any exception not handled by the inner per-row handlers reaches the
    ''' outer Catch, which shows its message, so no success message appears.
    ''' </summary>
    Private Sub ExportXML()
        Dim AccountantArray() As String
        Dim DataSetCompany As DataSet
        Dim UploadFileAlcoholic, UniqueName, Year As String
        Dim TimePeriod As Integer
        Dim MOLArray() As String
        ' q, q1 and q3 are loop counters (q is reused for the object loop); quarter is 1 to 4 for
        ' a selected period; Oborot is a flag that is 1 when the next movement row must open a new
        ' Оборот element.
        Dim q, q1, q3, quarter, period1, Oborot As Integer
        ' Single writer for the whole document; element nesting is tracked only by the order of
        ' Start and End calls made on it.
        Dim DocumentTraking As XmlTextWriter
        Dim xset As XmlWriterSettings

        ' iDocument numbers the Оборот blocks inside one object, iProducts counts emitted product
        ' blocks, and q7 indexes purchase rows.
        Dim iDocument, iProducts, q7 As Integer
        Try
            ' SelectedIndex is zero based, so index 0 gives quarter 1 and no selection (-1) gives
            ' quarter 0.
            quarter = (ComboPeriod.SelectedIndex + 1)
            TimePeriod = 0

            ' Quarters 1 to 4 map to period codes 3, 6, 9 and 0. With no quarter selected,
            ' quarter is 0 and TimePeriod stays 0.
            Select Case quarter
                Case 1
                    TimePeriod = 3
                Case 2
                    TimePeriod = 6
                Case 3
                    TimePeriod = 9
                Case 4
                    TimePeriod = 0
            End Select
            ' Year is a String, so each Integer literal below is stored as text, e.g. index 2
            ' gives "2014"; an index outside 0 to 8 leaves it unassigned by the Select.
            Year = ""
            ' Previous quarter number with wrap-around: quarter 1 gives 0, which becomes 4;
            ' quarter 3 gives 2.
            period1 = quarter - 1
            If (period1 = 0) Then period1 = 4
            ' Index n maps to year 2012 + n, for n from 0 to 8.
            Select Case ComboYear.SelectedIndex
                Case 0
                    Year = 2012
                Case 1
                    Year = 2013
                Case 2
                    Year = 2014
                Case 3
                    Year = 2015
                Case 4
                    Year = 2016
                Case 5
                    Year = 2017
                Case 6
                    Year = 2018
                Case 7
                    Year = 2019
                Case 8
                    Year = 2020
            End Select
            ' Each quarter sets four values. PreviousDate limits rows to before the quarter, for
            ' the opening balance. PreviuosPurchPeriod and PreviuosPurchPeriod1 limit rows to the
            ' quarter's first day onward, for the aliases o and oo. datata holds the quarter's
            ' last day and is used as the upper bound in every query.
            If (ComboPeriod.SelectedIndex = 0) Then
                ' For quarter 1 the opening balance is everything in earlier years, e.g. Year
                ' "2014" gives " and YEAR(o.Date)<2014 ".
                PreviousDate = " and YEAR(o.Date)<" & Year.ToString & " "
                PreviuosPurchPeriod = " and o.Date>='" & Year.ToString & "-01-01' "
                PreviuosPurchPeriod1 = " and oo.Date>='" & Year.ToString & "-01-01' "
                ' datata is built from the combo's selected item rather than from Year, so the
                ' item text must be the year for the date to read as yyyy-MM-dd, e.g. "2014" +
                ' "-03-31".
                datata = ComboYear.SelectedItem + "-03-31"
            End If
            If (ComboPeriod.SelectedIndex = 1) Then
                ' From quarter 2 on, the opening balance runs up to the previous quarter's end
                ' with no lower bound. The main queries add YEAR(o.Date) = Year and o.Date <=
                ' datata, so together the window becomes the quarter itself, e.g. April 1 to June
                ' 30.
                PreviousDate = " and o.Date<= '" & Year.ToString & "-03-31'"
                PreviuosPurchPeriod = " and o.Date>='" & Year.ToString & "-04-01' "
                PreviuosPurchPeriod1 = " and oo.Date>='" & Year.ToString & "-04-01' "
                datata = ComboYear.SelectedItem + "-06-30"
            End If
            If (ComboPeriod.SelectedIndex = 2) Then
                PreviousDate = " and o.Date<= '" & Year.ToString & "-06-30'"
                PreviuosPurchPeriod = " and o.Date>='" & Year.ToString & "-07-01' "
                PreviuosPurchPeriod1 = " and oo.Date>='" & Year.ToString & "-07-01' "
                datata = ComboYear.SelectedItem + "-09-30"
            End If
            If (ComboPeriod.SelectedIndex = 3) Then
                PreviousDate = "  and o.Date<= '" & Year.ToString & "-09-30'"
                PreviuosPurchPeriod = " and o.Date>='" & Year.ToString & "-10-01' "
                PreviuosPurchPeriod1 = " and oo.Date>='" & Year.ToString & "-10-01' "
                datata = ComboYear.SelectedItem + "-12-31"
            End If

            ' A new GUID per export keeps file names unique. The name follows R2_<INN>_<ddMMyyyy
            ' of today>_<GUID in upper case>.XML inside ExportFolder.
            UniqueName = (System.Guid.NewGuid).ToString
            UploadFileAlcoholic = ExportFolder & "\R2_" & INN & "_" & Date.Now.ToString("ddMMyyyy") & "_" & UniqueName.ToUpper & ".XML"

            'Setup XML
            DocumentTraking = New XmlTextWriter(UploadFileAlcoholic, System.Text.Encoding.GetEncoding(1251))
            xset = New XmlWriterSettings()
            xset.NewLineOnAttributes = True

            ' The declaration is written with standalone="yes" and carries the writer's code page
            ' 1251 encoding. Formatting is set before the first element, so every element below is
            ' indented by two spaces.
            DocumentTraking.WriteStartDocument(True)
            DocumentTraking.Formatting = Xml.Formatting.Indented
            DocumentTraking.Indentation = 2

            ' Root element; it stays open until the second-to-last WriteEndElement at the end of
            ' the method.
            DocumentTraking.WriteStartElement("Файл")

            ' ДатаДок is today's date, not the reporting period's date.
            AddElement("ДатаДок", Today.ToString("dd.MM.yyyy"), DocumentTraking)
            ' Format uses the current culture's decimal separator, so the text is "4.20" or "4,20"
            ' depending on the machine.
            AddElement("ВерсФорм", Format(4.2, "0.00"), DocumentTraking)
            AddElement("НаимПрог", "Примерсофт Склад Pro 1.00", DocumentTraking)

            DocumentTraking.WriteStartElement("ФормаОтч")
            ' Declaration type index 0 selects "11-о"; any other index selects "12-о". The same
            ' index switches element layouts and query filters throughout the method.
            If (CbDeclarationType.SelectedIndex = 0) Then
                AddElement("НомФорм", "11-о", DocumentTraking)
            Else
                AddElement("НомФорм", "12-о", DocumentTraking)
            End If

            ' Writes the period code from the mapping above, then the quarter number itself, e.g.
            ' quarter 2 writes 6 and then 2.
            AddElement("ПризПериодОтч", TimePeriod, DocumentTraking)
            AddElement("ПризФОтч", quarter, DocumentTraking)
            AddElement("ГодПериодОтч", Year, DocumentTraking)


            ' A first declaration writes an empty "Первичная". A correction writes
            ' "Корректирующая" holding the correction number exactly as typed in the box.
            If (CheckFirstDecl.Checked = True) Then
                DocumentTraking.WriteStartElement("Первичная")
                DocumentTraking.WriteEndElement()
            Else
                DocumentTraking.WriteStartElement("Корректирующая")
                AddElement("НомерКорр", BoxCorrectionNumber.Text, DocumentTraking)
                DocumentTraking.WriteEndElement()
            End If

            ' Closes ФормаОтч.
            DocumentTraking.WriteEndElement()

            DocumentTraking.WriteStartElement("Справочники")

            ' First pass over the supplier grid: only rows whose cell 10 equals 1 go into
            ' "ПроизводителиИмпортеры". The second pass below takes every row not equal to 1, so
            ' each row lands in one of the two lists. Cell 7 supplies the id and cell 6 the name.
            For q = 0 To DataGridLicensesSuppliers.Rows.Count - 1
                If (DataGridLicensesSuppliers.Rows(q).Cells(10).Value = 1) Then
                    DocumentTraking.WriteStartElement("ПроизводителиИмпортеры")

                    AddElement("ИДПроизвИмп", DataGridLicensesSuppliers.Rows(q).Cells(7).Value, DocumentTraking)
                    AddElement("П000000000004", DataGridLicensesSuppliers.Rows(q).Cells(6).Value, DocumentTraking)
                    ' Type 0 writes cells 8 and 9 trimmed and directly under the producer element;
                    ' the other type wraps them untrimmed in a ЮЛ element.
                    If (CbDeclarationType.SelectedIndex = 0) Then
                        AddElement("П000000000005", Trim(DataGridLicensesSuppliers.Rows(q).Cells(8).Value.ToString), DocumentTraking)
                        AddElement("П000000000006", Trim(DataGridLicensesSuppliers.Rows(q).Cells(9).Value.ToString), DocumentTraking)
                    Else
                        DocumentTraking.WriteStartElement("ЮЛ")
                        AddElement("П000000000005", DataGridLicensesSuppliers.Rows(q).Cells(8).Value, DocumentTraking)
                        AddElement("П000000000006", DataGridLicensesSuppliers.Rows(q).Cells(9).Value, DocumentTraking)
                        DocumentTraking.WriteEndElement()
                    End If
                    DocumentTraking.WriteEndElement()
                End If
            Next
            ' Second pass, for suppliers. For type 0 each supplier gets one Лицензии/Лицензия
            ' block built from cells 0, 1, 2, 3 and 5.
            For q1 = 0 To DataGridLicensesSuppliers.Rows.Count - 1
                If (DataGridLicensesSuppliers.Rows(q1).Cells(10).Value <> 1) Then
                    DocumentTraking.WriteStartElement("Поставщики")

                    AddElement("ИдПоставщика", DataGridLicensesSuppliers.Rows(q1).Cells(7).Value, DocumentTraking)
                    AddElement("П000000000007", DataGridLicensesSuppliers.Rows(q1).Cells(6).Value, DocumentTraking)

                    If (CbDeclarationType.SelectedIndex = 0) Then
                        DocumentTraking.WriteStartElement("Лицензии")
                        DocumentTraking.WriteStartElement("Лицензия")
                        ' The license id is the grid row position plus one, not a running count of
                        ' suppliers, e.g. the third grid row gets 3 even if rows one and two were
                        ' producers.
                        AddElement("ИдЛицензии", q1 + 1, DocumentTraking)
                        ' Cells 0 and 1 are joined with a comma, e.g. "AB" and "123" become
                        ' "AB,123".
                        AddElement("П000000000011", DataGridLicensesSuppliers.Rows(q1).Cells(0).Value.ToString & "," & DataGridLicensesSuppliers.Rows(q1).Cells(1).Value.ToString, DocumentTraking)
                        AddElement("П000000000012", DataGridLicensesSuppliers.Rows(q1).Cells(2).Value, DocumentTraking)
                        AddElement("П000000000013", DataGridLicensesSuppliers.Rows(q1).Cells(3).Value, DocumentTraking)
                        AddElement("П000000000014", DataGridLicensesSuppliers.Rows(q1).Cells(5).Value, DocumentTraking)


                        DocumentTraking.WriteEndElement()
                        DocumentTraking.WriteEndElement()
                    Else

                    End If

                    ' Type 0 always writes a ЮЛ block with both codes.
                    If (CbDeclarationType.SelectedIndex = 0) Then
                        DocumentTraking.WriteStartElement("ЮЛ")
                        AddElement("П000000000009", Trim(DataGridLicensesSuppliers.Rows(q1).Cells(8).Value.ToString), DocumentTraking)
                        AddElement("П000000000010", Trim(DataGridLicensesSuppliers.Rows(q1).Cells(9).Value), DocumentTraking)
                        DocumentTraking.WriteEndElement()
                    Else
                        ' VB's Or evaluates all three tests. A row goes to ФЛ when cell 9 is empty
                        ' or the name in cell 6 contains "ИП" or "И.П." anywhere; ФЛ carries only
                        ' the cell 8 code. Every other row gets ЮЛ with both codes.
                        If ((DataGridLicensesSuppliers.Rows(q1).Cells(9).Value.ToString = "") Or (DataGridLicensesSuppliers.Rows(q1).Cells(6).Value.ToString.Contains("ИП")) Or (DataGridLicensesSuppliers.Rows(q1).Cells(6).Value.ToString.Contains("И.П."))) Then
                            DocumentTraking.WriteStartElement("ФЛ")
                            AddElement("П000000000009", Trim(DataGridLicensesSuppliers.Rows(q1).Cells(8).Value.ToString), DocumentTraking)
                            DocumentTraking.WriteEndElement()
                        Else
                            DocumentTraking.WriteStartElement("ЮЛ")
                            AddElement("П000000000009", Trim(DataGridLicensesSuppliers.Rows(q1).Cells(8).Value.ToString), DocumentTraking)
                            AddElement("П000000000010", Trim(DataGridLicensesSuppliers.Rows(q1).Cells(9).Value.ToString), DocumentTraking)
                            DocumentTraking.WriteEndElement()
                        End If

                    End If

                    DocumentTraking.WriteEndElement()

                End If
            Next

            ' Closes Справочники; the Документ element opens next and stays open for all objects.
            DocumentTraking.WriteEndElement()

            '---Документ----
            DocumentTraking.WriteStartElement("Документ")

            ' Организация holds Реквизиты, ОтветЛицо and, for type 0, the company licenses; it
            ' closes before the per-object blocks.
            DocumentTraking.WriteStartElement("Организация")
            DocumentTraking.WriteStartElement("Реквизиты")
            ' Type 0 writes НаимЮЛ, ИННЮЛ and КППЮЛ directly and a full address. The other type
            ' writes НаимОрг, a shorter address without Город, Дом, Корпус, Литера and Кварт, and
            ' a separate ЮЛ element for INN and KPP.
            If (CbDeclarationType.SelectedIndex = 0) Then
                AddElement("НаимЮЛ", Company, DocumentTraking)
                AddElement("ИННЮЛ", Trim(INN), DocumentTraking)
                AddElement("КППЮЛ", Trim(KPP), DocumentTraking)
                AddElement("ТелОрг", Phone, DocumentTraking)
                AddElement("EmailОтпр", Email, DocumentTraking)

                DocumentTraking.WriteStartElement("АдрОрг")
                DocumentTraking.WriteStartElement("КодСтраны")
                ' WriteRaw emits the string verbatim without XML escaping, so the value's text
                ' lands in the file exactly as stored.
                DocumentTraking.WriteRaw(CodeCountry)
                DocumentTraking.WriteEndElement()
                ' Индекс is always written empty at the organization level.
                DocumentTraking.WriteStartElement("Индекс")
                DocumentTraking.WriteEndElement()
                DocumentTraking.WriteStartElement("КодРегион")
                ' Converting to Int16 drops leading zeros, e.g. "07" becomes 7. Non-numeric text
                ' raises FormatException, which ends the export through the outer Catch.
                DocumentTraking.WriteRaw(Convert.ToInt16(CodeRegion))
                DocumentTraking.WriteEndElement()
                DocumentTraking.WriteStartElement("Район")
                DocumentTraking.WriteRaw(Raion)
                DocumentTraking.WriteEndElement()
                DocumentTraking.WriteStartElement("Город")
                DocumentTraking.WriteRaw(City)
                DocumentTraking.WriteEndElement()
                DocumentTraking.WriteStartElement("НаселПункт")
                DocumentTraking.WriteRaw(NaselPunkt)
                DocumentTraking.WriteEndElement()
                DocumentTraking.WriteStartElement("Улица")
                DocumentTraking.WriteRaw(Street)
                DocumentTraking.WriteEndElement()
                DocumentTraking.WriteStartElement("Дом")
                DocumentTraking.WriteRaw(Nomer)
                DocumentTraking.WriteEndElement()
                DocumentTraking.WriteStartElement("Корпус")
                DocumentTraking.WriteRaw(Korpus)
                DocumentTraking.WriteEndElement()
                DocumentTraking.WriteStartElement("Литера")
                DocumentTraking.WriteRaw(Litera)
                DocumentTraking.WriteEndElement()
                DocumentTraking.WriteStartElement("Кварт")
                DocumentTraking.WriteRaw(Kvart)
                DocumentTraking.WriteEndElement()
                DocumentTraking.WriteEndElement()
            Else
                ' Layout for the second declaration type.
                AddElement("НаимОрг", Company, DocumentTraking)
                AddElement("ТелОрг", Phone, DocumentTraking)
                AddElement("EmailОтпр", Email, DocumentTraking)

                DocumentTraking.WriteStartElement("АдрОрг")
                DocumentTraking.WriteStartElement("КодСтраны")
                DocumentTraking.WriteRaw(CodeCountry)
                DocumentTraking.WriteEndElement()

                DocumentTraking.WriteStartElement("Индекс")
                DocumentTraking.WriteEndElement()
                DocumentTraking.WriteStartElement("КодРегион")
                ' Same leading-zero normalization as in the first layout. Unlike the per-object
                ' address below, no 1 is added here.
                DocumentTraking.WriteRaw(Convert.ToInt16(CodeRegion))
                DocumentTraking.WriteEndElement()

                DocumentTraking.WriteStartElement("Район")
                DocumentTraking.WriteRaw(Raion)
                DocumentTraking.WriteEndElement()

                DocumentTraking.WriteStartElement("НаселПункт")
                DocumentTraking.WriteRaw(NaselPunkt)
                DocumentTraking.WriteEndElement()

                DocumentTraking.WriteStartElement("Улица")
                DocumentTraking.WriteRaw(Street)
                DocumentTraking.WriteEndElement()


                DocumentTraking.WriteEndElement()

                ' In this layout INN and KPP sit in their own ЮЛ element after the address.
                DocumentTraking.WriteStartElement("ЮЛ")
                AddElement("ИННЮЛ", Trim(INN), DocumentTraking)
                AddElement("КППЮЛ", Trim(KPP), DocumentTraking)
                DocumentTraking.WriteEndElement()
            End If
            ' Closes Реквизиты.
            DocumentTraking.WriteEndElement()

            '-----------------ОтветЛицо--------------------

            DocumentTraking.WriteStartElement("ОтветЛицо")

            DocumentTraking.WriteStartElement("Руководитель")

            ' MOL is split on single spaces and read as first name, patronymic, surname, e.g. "A B
            ' C" gives Фамилия C, Имя A, Отчество B. Fewer than three parts raises
            ' IndexOutOfRangeException, and a double space shifts the parts.
            MOLArray = Split(MOL, " ")
            DocumentTraking.WriteStartElement("Фамилия")
            DocumentTraking.WriteRaw(MOLArray(2))
            DocumentTraking.WriteEndElement()
            DocumentTraking.WriteStartElement("Имя")
            DocumentTraking.WriteRaw(MOLArray(0))
            DocumentTraking.WriteEndElement()
            DocumentTraking.WriteStartElement("Отчество")
            DocumentTraking.WriteRaw(MOLArray(1))
            DocumentTraking.WriteEndElement()
            DocumentTraking.WriteEndElement()

            DocumentTraking.WriteStartElement("Главбух")

            ' The accountant's name uses the same three-part split and order as MOL.
            AccountantArray = Split(Accountant, " ")
            DocumentTraking.WriteStartElement("Фамилия")
            DocumentTraking.WriteRaw(AccountantArray(2))
            DocumentTraking.WriteEndElement()
            DocumentTraking.WriteStartElement("Имя")
            DocumentTraking.WriteRaw(AccountantArray(0))
            DocumentTraking.WriteEndElement()
            DocumentTraking.WriteStartElement("Отчество")
            DocumentTraking.WriteRaw(AccountantArray(1))
            DocumentTraking.WriteEndElement() 'end of Отчество

            DocumentTraking.WriteEndElement() ' end of Главбух

            DocumentTraking.WriteEndElement() ' end of ОтветЛицо

            ' Only type 0 lists the company's own licenses. Each DataGridLicenses row maps cell 4,
            ' 0, 1, 2 and 3 to activity, series, number, start and end, each converted with
            ' ToString.
            If (CbDeclarationType.SelectedIndex = 0) Then
                DocumentTraking.WriteStartElement("Лицензии")

                For q3 = 0 To DataGridLicenses.Rows.Count - 1
                    DocumentTraking.WriteStartElement("Лицензия")
                    AddElement("ВидДеят", DataGridLicenses.Rows(q3).Cells(4).Value.ToString, DocumentTraking)
                    AddElement("СерЛиц", DataGridLicenses.Rows(q3).Cells(0).Value.ToString, DocumentTraking)
                    AddElement("НомерЛиц", DataGridLicenses.Rows(q3).Cells(1).Value.ToString, DocumentTraking)
                    AddElement("ДатаНачЛиц", DataGridLicenses.Rows(q3).Cells(2).Value.ToString, DocumentTraking)
                    AddElement("ДатаОконЛиц", DataGridLicenses.Rows(q3).Cells(3).Value.ToString, DocumentTraking)
                    DocumentTraking.WriteEndElement()
                Next

                DocumentTraking.WriteEndElement()
            Else

            End If

            ' Closes Организация; Документ stays open so each object's block is added under it.
            DocumentTraking.WriteEndElement() ' end of Организация

            DataSetCompany = New DataSet
            ' One row per object: column 0 is the KPP, 1 the name, 2 a "^"-delimited address and 3
            ' the object id that filters every per-object query below.
            DataSetCompany = WHPro.dbApp.ExecuteDataset("select obal.kpp,ob.name,obal.address,ob.id from objectsalko obal left join objects ob on obal.objectid=ob.id")

            ' Each object produces exactly one ОбъемОборота element, which is closed at the end of
            ' this loop body.
            For q = 0 To DataSetCompany.Tables(0).Rows.Count - 1
                Dim DataSetCompanyPriod As DataSet
                Dim CompanyArray() As String
                Dim count As Integer
                Dim q8 As Boolean
                DocumentTraking.WriteStartElement("ОбъемОборота")

                ' The name is written as stored, while the KPP is trimmed.
                AddElement("НаимЮЛ", DataSetCompany.Tables(0).Rows(q)(1), DocumentTraking)
                AddElement("КППЮЛ", Trim(DataSetCompany.Tables(0).Rows(q)(0).ToString), DocumentTraking)

                DataSetCompanyPriod = New DataSet
                q8 = False
                If DatabaseType = Telbebex.Data.Database.DatabaseTypes.MSSQL Then
                    ' Sums quantities of purchase operations (opertype 1) in the reporting year up
                    ' to datata for this object. It keeps only goods whose Catalog3 characters 136
                    ' to 150 trim to '1' and excludes product codes 500, 510 and 520, grouping by
                    ' product code and partner. Below, only its row count and the column 0/1
                    ' rewrite are used.
                    DataSetCompanyPriod = WHPro.dbApp.ExecuteDataset("select '' as [ProductionName],SUBSTRING(g.Catalog3, 166,15) as [ProductionCode],p.Company2 as [Partner],p.Bulstat as [INN],p.TaxNo as [KPP],ISNULL((select round(sum(cast(ltrim(rtrim(SUBSTRING(gg.Catalog3,151,15))) as float)*oo.qtty*oo.sign/10),2) from operations oo left join goods gg on oo.goodid=gg.id where YEAR(oo.Date) <  " & Year.ToString & " and SUBSTRING(g.Catalog3,166,15)=SUBSTRING(gg.Catalog3,166,15) and o.objectid=oo.objectid),0) as PrevQtty,0 as [BuyFromProducer],round(sum(cast(rtrim(ltrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty/10),2)+0 as [BuyFromStore],0 as [Import],round(sum(cast(rtrim(ltrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty/10),2) as [BuyTotal],ISNULL((select round(sum(cast(rtrim(ltrim(SUBSTRING(gg.Catalog3,151,15))) as float)*oo.qtty*oo.sign/10),2) from operations oo left join goods gg on oo.goodid=gg.id where oo.opertype=34 and YEAR(oo.Date) =  " & Year.ToString & " AND oo.Date <= '" & datata.ToString & "' and SUBSTRING(g.Catalog3,166,15)=SUBSTRING(gg.Catalog3,166,15) and o.objectid=oo.objectid ),0) as [Return],0 as [BuyFromAnotherPlace],ISNULL((select sum(cast(rtrim(ltrim(SUBSTRING(gg.Catalog3,151,15))) as float)*oo.qtty/10) from operations oo left join goods gg on oo.goodid=gg.id where (oo.opertype=7 or oo.opertype=8) and YEAR(oo.Date) =  " & Year.ToString & " AND oo.Date <= '" & datata.ToString & "' and SUBSTRING(g.Catalog3,166,15)=SUBSTRING(gg.Catalog3,166,15) and o.objectid=oo.objectid and oo.sign=1),0)  as [Transfer1],ISNULL((select sum(cast(rtrim(ltrim(SUBSTRING(gg.Catalog3,151,15))) as float)*oo.qtty/10) from operations oo left join goods gg on oo.goodid=gg.id where (oo.opertype=2 or oo.opertype=16 or oo.opertype=5) and YEAR(oo.Date) =  " & Year.ToString & " AND oo.Date <= '" & datata.ToString & "' and SUBSTRING(g.Catalog3,166,15)=SUBSTRING(gg.Catalog3,166,15) and o.objectid=oo.objectid ),0)  as [Sales],ISNULL((select sum(cast(rtrim(ltrim(SUBSTRING(gg.Catalog3,151,15))) as float)*oo.qtty/10) from operations oo left join goods gg on oo.goodid=gg.id where (oo.opertype=3 or oo.opertype=11) and YEAR(oo.Date) =  " & Year.ToString & " AND oo.Date <= '" & datata.ToString & "' and SUBSTRING(g.Catalog3,166,15)=SUBSTRING(gg.Catalog3,166,15) and o.objectid=oo.objectid ),0)  as [BrakIzpisvane],ISNULL((select sum(cast(rtrim(ltrim(SUBSTRING(gg.Catalog3,151,15))) as float)*oo.qtty/10) from operations oo left join goods gg on oo.goodid=gg.id where oo.opertype=39 and YEAR(oo.Date) =  " & Year.ToString & " AND oo.Date <= '" & datata.ToString & "' and SUBSTRING(g.Catalog3,166,15)=SUBSTRING(gg.Catalog3,166,15) and o.objectid=oo.objectid ),0)  as [ReturnProducer],ISNULL((select sum(cast(rtrim(ltrim(SUBSTRING(gg.Catalog3,151,15))) as float)*oo.qtty/10) from operations oo left join goods gg on oo.goodid=gg.id where (oo.opertype=7 or oo.opertype=8) and YEAR(oo.Date) =  " & Year.ToString & " AND oo.Date <= '" & datata.ToString & "' and SUBSTRING(g.Catalog3,166,15)=SUBSTRING(gg.Catalog3,166,15) and o.objectid=oo.objectid and oo.sign=-1),0)  as [Transfer-1],o.ObjectID as [ObjectID],ob.name as [Object],o.partnerid as [PartnerID],right(p.bankvatname,1) as [Producer/Store] from ((((operations o left join goods g on o.goodid=g.id) left join partners p on o.partnerid=p.id) left join objects ob on o.ObjectID=ob.id) left join documents d on o.acct=d.acct and o.opertype=d.opertype) where o.opertype=1 and rtrim(ltrim(SUBSTRING(g.Catalog3,136,15))) like '1' and YEAR(o.Date) =  " & Year.ToString & " AND o.Date <= '" & datata.ToString & "' and o.objectid=" & DataSetCompany.Tables(0).Rows(q)(3).ToString & " and SUBSTRING(g.Catalog3, 166,15) not like '500' and SUBSTRING(g.Catalog3, 166,15) not like '510' and SUBSTRING(g.Catalog3, 166,15) not like '520' GROUP by SUBSTRING(g.Catalog3,166,15),p.Company2,p.Bulstat,p.TaxNo,ob.ID,ob.Name,o.ObjectID,o.PartnerID,p.BankVATName order by SUBSTRING(g.Catalog3,166,15) ")
                End If

                ' Rewrites column 0 of each row from the product code in column 1.
                Try
                    For count = 0 To DataSetCompanyPriod.Tables(0).Rows.Count - 1
                        Dim supabif As Integer

                        ' The trimmed code is converted implicitly to Integer, so a non-numeric
                        ' code raises InvalidCastException and lands in the Catch below.
                        supabif = Trim(DataSetCompanyPriod.Tables(0).Rows(count)(1))

                        DataSetCompanyPriod.Tables(0).Rows(count)(0) = CheckAlkCode(supabif)
                    Next
                Catch ex As Exception
                    ' Exit Sub leaves ExportXML right after the message, before the document is
                    ' finished and without the success message.
                    MsgBox("Товар, определенный в базе как алкоголь, не правильно заполнен!", vbOKOnly + vbCritical, "Aлкогольные декларации")
                    Exit Sub
                End Try
                ' q8 records whether the object had any qualifying purchases; it decides both
                ' НаличиеОборота and whether the movement section is written.
                If (DataSetCompanyPriod.Tables(0).Rows.Count > 0) Then
                    AddElement("НаличиеОборота", "true", DocumentTraking)
                    q8 = True
                Else
                    AddElement("НаличиеОборота", "false", DocumentTraking)
                    q8 = False
                End If
                ' Address parts by position: 0 country, 1 city, 2 postal index, 3 region, 4
                ' district, 5 settlement, 6 street, 7 house, 8 korpus, 9 kvart, 10 litera. Both
                ' layouts read index 10, so an address with fewer than eleven parts raises
                ' IndexOutOfRangeException.
                CompanyArray = Split(DataSetCompany.Tables(0).Rows(q)(2), "^")

                If (CbDeclarationType.SelectedIndex = 0) Then
                    DocumentTraking.WriteStartElement("АдрОрг")
                    DocumentTraking.WriteStartElement("КодСтраны")
                    DocumentTraking.WriteRaw(CompanyArray(0))

                    DocumentTraking.WriteEndElement()

                    DocumentTraking.WriteStartElement("Индекс")
                    DocumentTraking.WriteRaw(CompanyArray(2))

                    DocumentTraking.WriteEndElement()
                    DocumentTraking.WriteStartElement("КодРегион")

                    ' The stored region number has 1 added before writing, e.g. "76" becomes 77
                    ' and "07" becomes 8.
                    DocumentTraking.WriteRaw(Convert.ToInt16(CompanyArray(3)) + 1)

                    DocumentTraking.WriteEndElement()

                    DocumentTraking.WriteStartElement("Район")
                    DocumentTraking.WriteRaw(CompanyArray(4))

                    DocumentTraking.WriteEndElement()
                    DocumentTraking.WriteStartElement("Город")
                    DocumentTraking.WriteRaw(CompanyArray(1))

                    DocumentTraking.WriteEndElement()
                    DocumentTraking.WriteStartElement("НаселПункт")
                    DocumentTraking.WriteRaw(CompanyArray(5))

                    DocumentTraking.WriteEndElement()

                    DocumentTraking.WriteStartElement("Улица")
                    DocumentTraking.WriteRaw(CompanyArray(6))

                    DocumentTraking.WriteEndElement()

                    DocumentTraking.WriteStartElement("Дом")
                    DocumentTraking.WriteRaw(CompanyArray(7))

                    DocumentTraking.WriteEndElement()

                    DocumentTraking.WriteStartElement("Корпус")
                    DocumentTraking.WriteRaw(CompanyArray(8))

                    DocumentTraking.WriteEndElement()

                    DocumentTraking.WriteStartElement("Литера")
                    ' Литера comes from part 10 and Кварт from part 9, the reverse of their
                    ' storage order.
                    DocumentTraking.WriteRaw(CompanyArray(10))

                    DocumentTraking.WriteEndElement()

                    DocumentTraking.WriteStartElement("Кварт")
                    DocumentTraking.WriteRaw(CompanyArray(9))

                    DocumentTraking.WriteEndElement() ' end of КВАРТ

                    DocumentTraking.WriteEndElement() ' end of section АДРОРГ
                Else
                    ' The second type's address omits Дом, Корпус and Кварт, but still reads part
                    ' 10 for Литера.
                    DocumentTraking.WriteStartElement("АдрОрг")
                    DocumentTraking.WriteStartElement("КодСтраны")
                    DocumentTraking.WriteRaw(CompanyArray(0))

                    DocumentTraking.WriteEndElement()

                    DocumentTraking.WriteStartElement("Индекс")
                    DocumentTraking.WriteRaw(CompanyArray(2))

                    DocumentTraking.WriteEndElement()
                    DocumentTraking.WriteStartElement("КодРегион")
                    DocumentTraking.WriteRaw(Convert.ToInt16(CompanyArray(3)) + 1)

                    DocumentTraking.WriteEndElement()

                    DocumentTraking.WriteStartElement("Район")
                    DocumentTraking.WriteRaw(CompanyArray(4))

                    DocumentTraking.WriteEndElement()

                    DocumentTraking.WriteStartElement("Город")
                    DocumentTraking.WriteRaw(CompanyArray(1))

                    DocumentTraking.WriteEndElement()

                    DocumentTraking.WriteStartElement("НаселПункт")
                    DocumentTraking.WriteRaw(CompanyArray(5))

                    DocumentTraking.WriteEndElement()

                    DocumentTraking.WriteStartElement("Улица")
                    DocumentTraking.WriteRaw(CompanyArray(6))

                    DocumentTraking.WriteEndElement()

                    DocumentTraking.WriteStartElement("Литера")
                    DocumentTraking.WriteRaw(CompanyArray(10))

                    DocumentTraking.WriteEndElement() ' end of Литера

                    DocumentTraking.WriteEndElement() ' end of АДРОРГ
                End If

                ' With no purchases, the object's block holds only its name, KPP, the false flag
                ' and the address.
                If q8 = False Then

                Else
                    ' DataSetCompanyPriodPeriod holds one row per lot with period movements and
                    ' opening balance; DataSet1New holds purchase rows per lot and date. The two
                    ' are matched by lot id below.
                    Dim DataSet1New, DataSetCompanyPriodPeriod As DataSet
                    Dim q4, q6, q5 As Integer
                    Dim LotID As String

                    DataSetCompanyPriodPeriod = New DataSet
                    DataSet1New = New DataSet

                    ' Type 0 queries exclude product codes containing 500, 510 or 520, while the
                    ' other type's queries include only those codes. This split is what separates
                    ' the two declaration forms' contents.
                    If (CbDeclarationType.SelectedIndex = 0) Then


                        If DatabaseType = Telbebex.Data.Database.DatabaseTypes.MSSQL Then
                            ' Columns read later by index: 0 partner id, 4 PrevQtty, 5 lot id, 6
                            ' name slot, 7 product code, 8 purchases (op 1), 9 sales (2, 16), 10
                            ' write-offs (3, 11), 11 op 4, 12 op 34, 13 op 39. The first half sums
                            ' quarter movements per lot and joins its signed pre-period balance.
                            ' The union's second half adds lots that have only earlier history,
                            ' with zero movements. Rows are ordered by product code.
                            DataSetCompanyPriodPeriod = WHPro.dbApp.ExecuteDataset("select p.id,p.Company2 as [Partner],p.Bulstat as [INN],p.TaxNo as [KPP],ISNULL(old.PrevQtty,0) as [PrevQtty],o.lotid as lotid,'' as [ProductionName],SUBSTRING(g.Catalog3, 166,15) as [ProductionCode],sum((case o.OperType when 1 then 1 else 0 end)*cast(rtrim(ltrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty/10) as [BuyFromProducer],sum((case o.OperType when 2 then 1 when 16 then 1 else 0 end)*cast(rtrim(ltrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty/10) as [Sales],sum((case o.OperType when 3 then 1 when 11 then 1 else 0 end)*cast(rtrim(ltrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty/10) as [BrakIzpisvane],sum((case o.OperType when 4 then 1 else 0 end)*cast(rtrim(ltrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty/10) as [Revision],sum((case o.OperType when 34 then 1 else 0 end)*cast(rtrim(ltrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty/10) as [Return],sum((case o.OperType when 39 then 1 else 0 end)*cast(rtrim(ltrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty/10) as [ReturnProducer],o.ObjectID as [ObjectID],ob.name,0 as [Ostatyk] from operations o left join goods g on o.goodid=g.id left join objects ob on o.ObjectID=ob.id left join lots l on o.lotid=l.id left join partners p on ltrim(rtrim(left(L.Location,15)))=p.Code left join (select o.objectid as objectid,o.lotid as lotid,SUBSTRING(g.Catalog3, 166,15) as [ProductionCode],(round(sum(cast(ltrim(rtrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty*o.sign/10),4)) as [PrevQtty] from operations o left join goods g on o.goodid=g.id left join objects ob on o.ObjectID=ob.id left join lots l on o.lotid=l.id left join partners p on ltrim(rtrim(left(L.Location,15)))=p.Code where rtrim(ltrim(SUBSTRING(g.Catalog3,136,15))) like '1' " & PreviousDate & " and o.objectid=" & DataSetCompany.Tables(0).Rows(q)(3).ToString & " and (SUBSTRING(g.Catalog3, 166,15) not like '%500%' and SUBSTRING(g.Catalog3, 166,15) not like '%510%' and SUBSTRING(g.Catalog3, 166,15) not like '%520%')  GROUP by SUBSTRING(g.Catalog3,166,15),o.LotID,ob.ID,ob.Name,o.ObjectID,p.id ) old on (o.lotid=old.lotid and o.ObjectID=old.objectid) where o.opertype in (1,2,16,3,4,11,34,39) and rtrim(ltrim(SUBSTRING(g.Catalog3,136,15))) like '1' " & PreviuosPurchPeriod & " and YEAR(o.Date) =  " & Year.ToString & " AND o.Date <= '" & datata & "' and o.objectid=" & DataSetCompany.Tables(0).Rows(q)(3).ToString & " and (SUBSTRING(g.Catalog3, 166,15) not like '%500%' and SUBSTRING(g.Catalog3, 166,15) not like '%510%' and SUBSTRING(g.Catalog3, 166,15) not like '%520%')  GROUP by p.id,p.Company2,p.Bulstat,p.TaxNo,SUBSTRING(g.Catalog3,166,15),l.Location,o.LotID,ob.ID,ob.Name,o.ObjectID,old.PrevQtty,old.lotid,old.objectid union all select p.id,p.Company2 as [Partner],p.Bulstat as [INN],p.TaxNo as [KPP],(round(sum(cast(ltrim(rtrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty*o.sign/10),2)) as [PrevQtty] ,o.lotid as lotid,'' as [ProductionName],SUBSTRING(g.Catalog3, 166,15) as [ProductionCode],0 as [BuyFromProducer],0 as [sales],0 as [brakIzpisvane],0 as [Revision],0 as [Return],0 as [ReturnProducer],o.objectid as objectid,ob.name,0 as [Ostatyk] from operations o left join goods g on o.goodid=g.id left join objects ob on o.ObjectID=ob.id left join lots l on o.lotid=l.id left join partners p on ltrim(rtrim(left(L.Location,15)))=p.Code where rtrim(ltrim(SUBSTRING(g.Catalog3,136,15))) like '1'  " & PreviousDate & " and (SUBSTRING(g.Catalog3, 166,15) not like '%500%' and SUBSTRING(g.Catalog3, 166,15) not like '%510%' and SUBSTRING(g.Catalog3, 166,15) not like '%520%')  and o.LotID not in (select oo.lotid from Operations oo left join goods gg on oo.goodid=gg.id where oo.opertype in (1,2,16,3,11,4,34,39,4) and rtrim(ltrim(SUBSTRING(gg.Catalog3,136,15))) like '1' " & PreviuosPurchPeriod1 & " and YEAR(oo.Date) =  " & Year.ToString & " AND oo.Date <= '" & datata & "' and oo.objectid=" & DataSetCompany.Tables(0).Rows(q)(3).ToString & " and (SUBSTRING(gg.Catalog3, 166,15) not like '%500%' and SUBSTRING(gg.Catalog3, 166,15) not like '%510%' and SUBSTRING(gg.Catalog3, 166,15) not like '%520%')) GROUP by SUBSTRING(g.Catalog3,166,15),o.LotID,ob.ID,ob.Name,o.ObjectID,p.Company2,p.Bulstat,p.TaxNo,p.id order by SUBSTRING(g.Catalog3,166,15)")
                        End If

                        If DatabaseType = Telbebex.Data.Database.DatabaseTypes.MSSQL Then ' Db Type is MSSQL
                            ' Purchase rows (opertype 1) in the quarter per lot and date, ordered
                            ' by date. Column 0 is the lot id, 2 the product code, 13 the date in
                            ' style 104 (dd.mm.yyyy), 14 and 15 are location characters 16 to 30
                            ' and 31 to 45, 16 the summed quantity, and 19 the operation's partner
                            ' id.
                            DataSet1New = WHPro.dbApp.ExecuteDataset("select o.lotid,'' as [ProductionName],SUBSTRING(g.Catalog3, 166,15) as [ProductionCode],pp.company2 as [PartnerProducer],pp.Bulstat as [PartnerProducerINN],pp.TaxNo as [PartnerProducerKPP],p.Company2 as [PartnerSupplier],p.Bulstat as [PartnerSupplierINN],p.TaxNo as [PartnerSupplierKPP],'' as [SerNumLicense],'' as [DateLicenseFrom],'' as [DateLicenseExpired], '' as [FromWho],convert(nvarchar,o.date,104) as datata,ltrim(rtrim(substring(L.Location,16,15))) as TTN,ltrim(rtrim(substring(L.Location,31,15))) as Tamoj, sum(cast(rtrim(ltrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty/10) as [Qtty],o.ObjectID as [ObjectID],ob.name as [Object],o.partnerid as [PartnerID],ISNULL(right(p.BankVATName,1),0) as [Producer/Importer] from (((((operations o left join goods g on o.goodid=g.id) left join partners p on o.partnerid=p.id) left join objects ob on o.ObjectID=ob.id) left join lots l on o.lotid=l.id) left join partners pp on ltrim(rtrim(left(L.Location,15)))=pp.Code )  where o.opertype=1 and rtrim(ltrim(SUBSTRING(g.Catalog3,136,15))) like '1' " & PreviuosPurchPeriod & " and YEAR(o.Date) =  " & Year.ToString & " AND o.Date <= '" & datata.ToString & "' and o.objectid=" & DataSetCompany.Tables(0).Rows(q)(3).ToString & " and (SUBSTRING(g.Catalog3, 166,15) not like '%500%' and SUBSTRING(g.Catalog3, 166,15) not like '%510%' and SUBSTRING(g.Catalog3, 166,15) not like '%520%')  GROUP by l.location,o.lotid,SUBSTRING(g.Catalog3,166,15),p.Company2,p.Bulstat,p.TaxNo,pp.Company2,pp.Bulstat,pp.TaxNo,o.date,ob.ID,ob.Name,o.ObjectID,o.PartnerID,p.BankVATName order by o.date")
                        End If

                    Else
                        If DatabaseType = Telbebex.Data.Database.DatabaseTypes.MSSQL Then
                            ' Same shape and column positions as the type 0 movement query; only
                            ' the product code filter is inverted to keep codes 500, 510 and 520.
                            DataSetCompanyPriodPeriod = WHPro.dbApp.ExecuteDataset("select p.id,p.Company2 as [Partner],p.Bulstat as [INN],p.TaxNo as [KPP],ISNULL(old.PrevQtty,0) as [PrevQtty],o.lotid as lotid,'' as [ProductionName],SUBSTRING(g.Catalog3, 166,15) as [ProductionCode],sum((case o.OperType when 1 then 1 else 0 end)*cast(rtrim(ltrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty/10) as [BuyFromProducer],sum((case o.OperType when 2 then 1 when 16 then 1 else 0 end)*cast(rtrim(ltrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty/10) as [Sales],sum((case o.OperType when 3 then 1 when 11 then 1 else 0 end)*cast(rtrim(ltrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty/10) as [BrakIzpisvane],sum((case o.OperType when 4 then 1 else 0 end)*cast(rtrim(ltrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty/10) as [Revision],sum((case o.OperType when 34 then 1 else 0 end)*cast(rtrim(ltrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty/10) as [Return],sum((case o.OperType when 39 then 1 else 0 end)*cast(rtrim(ltrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty/10) as [ReturnProducer],o.ObjectID as [ObjectID],ob.name,0 as [Ostatyk] from operations o left join goods g on o.goodid=g.id left join objects ob on o.ObjectID=ob.id left join lots l on o.lotid=l.id left join partners p on ltrim(rtrim(left(L.Location,15)))=p.Code left join (select o.objectid as objectid,o.lotid as lotid,SUBSTRING(g.Catalog3, 166,15) as [ProductionCode],(round(sum(cast(ltrim(rtrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty*o.sign/10),4)) as [PrevQtty] from operations o left join goods g on o.goodid=g.id left join objects ob on o.ObjectID=ob.id left join lots l on o.lotid=l.id left join partners p on ltrim(rtrim(left(L.Location,15)))=p.Code where rtrim(ltrim(SUBSTRING(g.Catalog3,136,15))) like '1' " & PreviousDate & " and o.objectid=" & DataSetCompany.Tables(0).Rows(q)(3).ToString & " and (SUBSTRING(g.Catalog3, 166,15) like '%500%' or SUBSTRING(g.Catalog3, 166,15) like '%510%' or SUBSTRING(g.Catalog3, 166,15) like '%520%')  GROUP by SUBSTRING(g.Catalog3,166,15),o.LotID,ob.ID,ob.Name,o.ObjectID,p.id ) old on (o.lotid=old.lotid and o.ObjectID=old.objectid) where o.opertype in (1,2,16,3,4,11,34,39) and rtrim(ltrim(SUBSTRING(g.Catalog3,136,15))) like '1' " & PreviuosPurchPeriod & " and YEAR(o.Date) =  " & Year.ToString & " AND o.Date <= '" & datata & "' and o.objectid=" & DataSetCompany.Tables(0).Rows(q)(3).ToString & " and (SUBSTRING(g.Catalog3, 166,15) like '%500%' or SUBSTRING(g.Catalog3, 166,15) like '%510%' or SUBSTRING(g.Catalog3, 166,15) like '%520%')  GROUP by p.id,p.Company2,p.Bulstat,p.TaxNo,SUBSTRING(g.Catalog3,166,15),l.Location,o.LotID,ob.ID,ob.Name,o.ObjectID,old.PrevQtty,old.lotid,old.objectid union all select p.id,p.Company2 as [Partner],p.Bulstat as [INN],p.TaxNo as [KPP],(round(sum(cast(ltrim(rtrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty*o.sign/10),2)) as [PrevQtty] ,o.lotid as lotid,'' as [ProductionName],SUBSTRING(g.Catalog3, 166,15) as [ProductionCode],0 as [BuyFromProducer],0 as [sales],0 as [brakIzpisvane],0 as [Revision],0 as [Return],0 as [ReturnProducer],o.objectid as objectid,ob.name,0 as [Ostatyk] from operations o left join goods g on o.goodid=g.id left join objects ob on o.ObjectID=ob.id left join lots l on o.lotid=l.id left join partners p on ltrim(rtrim(left(L.Location,15)))=p.Code where rtrim(ltrim(SUBSTRING(g.Catalog3,136,15))) like '1'  " & PreviousDate & " and (SUBSTRING(g.Catalog3, 166,15) like '%500%' or SUBSTRING(g.Catalog3, 166,15) like '%510%' or SUBSTRING(g.Catalog3, 166,15) like '%520%')  and o.LotID not in (select oo.lotid from Operations oo left join goods gg on oo.goodid=gg.id where oo.opertype in (1,2,16,3,11,4,34,39,4) and rtrim(ltrim(SUBSTRING(gg.Catalog3,136,15))) like '1' " & PreviuosPurchPeriod1 & " and YEAR(oo.Date) =  " & Year.ToString & " AND oo.Date <= '" & datata & "' and oo.objectid=" & DataSetCompany.Tables(0).Rows(q)(3).ToString & " and (SUBSTRING(gg.Catalog3, 166,15) like '%500%' or SUBSTRING(gg.Catalog3, 166,15) like '%510%' or SUBSTRING(gg.Catalog3, 166,15) like '%520%')) GROUP by SUBSTRING(g.Catalog3,166,15),o.LotID,ob.ID,ob.Name,o.ObjectID,p.Company2,p.Bulstat,p.TaxNo,p.id order by SUBSTRING(g.Catalog3,166,15)")
                        End If

                        If DatabaseType = Telbebex.Data.Database.DatabaseTypes.MSSQL Then ' Db Type is MSSQL
                            ' Same shape as the type 0 purchase query, with the product code
                            ' filter inverted.
                            DataSet1New = WHPro.dbApp.ExecuteDataset("select o.lotid,'' as [ProductionName],SUBSTRING(g.Catalog3, 166,15) as [ProductionCode],pp.company2 as [PartnerProducer],pp.Bulstat as [PartnerProducerINN],pp.TaxNo as [PartnerProducerKPP],p.Company2 as [PartnerSupplier],p.Bulstat as [PartnerSupplierINN],p.TaxNo as [PartnerSupplierKPP],'' as [SerNumLicense],'' as [DateLicenseFrom],'' as [DateLicenseExpired], '' as [FromWho],convert(nvarchar,o.date,104) as datata,ltrim(rtrim(substring(L.Location,16,15))) as TTN,ltrim(rtrim(substring(L.Location,31,15))) as Tamoj, sum(cast(rtrim(ltrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty/10) as [Qtty],o.ObjectID as [ObjectID],ob.name as [Object],o.partnerid as [PartnerID],ISNULL(right(p.BankVATName,1),0) as [Producer/Importer] from (((((operations o left join goods g on o.goodid=g.id) left join partners p on o.partnerid=p.id) left join objects ob on o.ObjectID=ob.id) left join lots l on o.lotid=l.id) left join partners pp on ltrim(rtrim(left(L.Location,15)))=pp.Code )  where o.opertype=1 and rtrim(ltrim(SUBSTRING(g.Catalog3,136,15))) like '1' " & PreviuosPurchPeriod & " and YEAR(o.Date) =  " & Year.ToString & " AND o.Date <= '" & datata.ToString & "' and o.objectid=" & DataSetCompany.Tables(0).Rows(q)(3).ToString & " and (SUBSTRING(g.Catalog3, 166,15) like '%500%' or SUBSTRING(g.Catalog3, 166,15) like '%510%' or SUBSTRING(g.Catalog3, 166,15) like '%520%')  GROUP by l.location,o.lotid,SUBSTRING(g.Catalog3,166,15),p.Company2,p.Bulstat,p.TaxNo,pp.Company2,pp.Bulstat,pp.TaxNo,o.date,ob.ID,ob.Name,o.ObjectID,o.PartnerID,p.BankVATName order by o.date")
                        End If

                    End If

                    Try
                        ' Fills the name slot in column 6 from the product code in column 7, using
                        ' the same integer conversion and failure path as above.
                        For q4 = 0 To DataSetCompanyPriodPeriod.Tables(0).Rows.Count - 1
                            Dim supabif As Integer

                            supabif = Trim(DataSetCompanyPriodPeriod.Tables(0).Rows(q4)(7))

                            DataSetCompanyPriodPeriod.Tables(0).Rows(q4)(6) = CheckAlkCode(supabif)
                        Next
                    Catch ex As Exception
                        MsgBox("Товар, определенный в базе как алкоголь, не правильно заполнен!", vbOKOnly + vbCritical, "Aлкогольные декларации")
                        Exit Sub
                    End Try


                    Try
                        ' Same rewrite for purchase rows: column 1 is filled from the product code
                        ' in column 2.
                        For q6 = 0 To DataSet1New.Tables(0).Rows.Count - 1
                            Dim supabif As Integer

                            supabif = Trim(DataSet1New.Tables(0).Rows(q6)(2))

                            DataSet1New.Tables(0).Rows(q6)(1) = CheckAlkCode(supabif)
                        Next
                    Catch ex As Exception
                        MsgBox("Товар, определенный в базе как алкоголь, не правильно заполнен!", vbOKOnly + vbCritical, "Aлкогольные декларации")
                        Exit Sub
                    End Try

                    ' Although named LotID, this holds column 7, the product code. Rows come
                    ' ordered by that code, so a change of value marks a new Оборот group. Rows(0)
                    ' requires this query to return at least one row; with none, the access raises
                    ' and the outer Catch reports it.
                    LotID = Trim(DataSetCompanyPriodPeriod.Tables(0).Rows(0)(7).ToString)
                    ' iDocument numbers Оборот blocks from 1 within each object, and Oborot = 1
                    ' makes the first row open a block.
                    iDocument = 1
                    iProducts = 1
                    Oborot = 1
                    For q5 = 0 To DataSetCompanyPriodPeriod.Tables(0).Rows.Count - 1

                        ' Opens an Оборот for the current product code. For example, rows with
                        ' codes 200, 200, 261 give Оборот 1 with two СведПроизвИмпорт blocks, then
                        ' Оборот 2 with one.
                        If (Oborot = 1) Then
                            Oborot = 0
                            DocumentTraking.WriteStartElement("Оборот")
                            AddElement("ПN", iDocument, DocumentTraking)
                            AddElement("П000000000003", Trim(LotID), DocumentTraking)
                            iDocument = iDocument + 1
                        End If

                        ' One СведПроизвИмпорт per movement row; its ПN is always 1, and
                        ' ИдПроизвИмп is column 0, the partner matched through the lot's location
                        ' code.
                        DocumentTraking.WriteStartElement("СведПроизвИмпорт")
                        AddElement("ПN", 1, DocumentTraking)
                        AddElement("ИдПроизвИмп", DataSetCompanyPriodPeriod.Tables(0).Rows(q5)(0), DocumentTraking)
                        DocumentTraking.WriteStartElement("Поставщик")

                        ' Scans every purchase row for each movement row. Every purchase of the
                        ' same lot (column 5 against column 0) adds ПN, ИдПоставщика from column
                        ' 19, ИдЛицензии 1 for type 0, and a Продукция block. Several purchases of
                        ' one lot repeat these elements inside one Поставщик, and a lot with no
                        ' quarter purchases leaves Поставщик empty.
                        For q7 = 0 To DataSet1New.Tables(0).Rows.Count - 1

                            If DataSetCompanyPriodPeriod.Tables(0).Rows(q5)(5) = DataSet1New.Tables(0).Rows(q7)(0) Then
                                AddElement("ПN", 1, DocumentTraking)
                                AddElement("ИдПоставщика", DataSet1New.Tables(0).Rows(q7)(19), DocumentTraking)
                                If (CbDeclarationType.SelectedIndex = 0) Then
                                    AddElement("ИдЛицензии", 1, DocumentTraking)
                                End If
                                DocumentTraking.WriteStartElement("Продукция")
                                AddElement("П200000000013", DataSet1New.Tables(0).Rows(q7)(13), DocumentTraking)
                                AddElement("П200000000014", DataSet1New.Tables(0).Rows(q7)(14), DocumentTraking)
                                AddElement("П200000000015", DataSet1New.Tables(0).Rows(q7)(15), DocumentTraking)
                                ' The quantity is formatted to four decimals in the current
                                ' culture, e.g. 12.5 becomes "12.5000" or "12,5000".
                                AddElement("П200000000016", Format(DataSet1New.Tables(0).Rows(q7)(16), "0.0000"), DocumentTraking)
                                DocumentTraking.WriteEndElement()
                            End If
                        Next
                        DocumentTraking.WriteEndElement() ' end of Поставщик
                        DocumentTraking.WriteStartElement("Движение")

                        ' ПN here is the zero-based row index across the whole object, so it does
                        ' not restart at each Оборот.
                        AddElement("ПN", q5, DocumentTraking)
                        ' Opening balance from column 4; purchases from column 8 are written both
                        ' as П100000000008 and П100000000010, and column 12 (op 34) goes to
                        ' П100000000011.
                        AddElement("П100000000006", Format(DataSetCompanyPriodPeriod.Tables(0).Rows(q5)(4), "0.0000"), DocumentTraking) 'QTTY
                        AddElement("П100000000007", Format(0, "0.0000"), DocumentTraking)
                        AddElement("П100000000008", Format(DataSetCompanyPriodPeriod.Tables(0).Rows(q5)(8), "0.0000"), DocumentTraking)
                        AddElement("П100000000009", Format(0, "0.0000"), DocumentTraking) 'Import
                        AddElement("П100000000010", Format(DataSetCompanyPriodPeriod.Tables(0).Rows(q5)(8), "0.0000"), DocumentTraking)
                        AddElement("П100000000011", Format(DataSetCompanyPriodPeriod.Tables(0).Rows(q5)(12), "0.0000"), DocumentTraking)
                        Dim q9, q10 As Double
                        q9 = 0
                        q10 = 0
                        ' Column 11 (op 4) is routed by sign: a positive value adds to income
                        ' through q9, while zero or negative goes to outgo through q10. For
                        ' example, 2.5 gives q9 2.5 and q10 0, and -1.5 gives q9 0 and q10 -1.5.
                        If (DataSetCompanyPriodPeriod.Tables(0).Rows(q5)(11) > 0) Then
                            AddElement("П100000000012", Format(DataSetCompanyPriodPeriod.Tables(0).Rows(q5)(11), "0.0000"), DocumentTraking) 'Return from Anther Place 
                            ' Assigning the formatted string back to a Double rounds the value to
                            ' four decimals, parsing it with the same culture that formatted it.
                            q9 = Format(DataSetCompanyPriodPeriod.Tables(0).Rows(q5)(11), "0.0000")
                            q10 = 0
                        Else
                            AddElement("П100000000012", Format(0, "0.0000"), DocumentTraking) 'Return from Anther Place 
                            q9 = 0
                            q10 = Format(DataSetCompanyPriodPeriod.Tables(0).Rows(q5)(11), "0.0000")
                        End If

                        AddElement("П100000000013", Format(0, "0.0000"), DocumentTraking) 'Plus Transfer
                        ' Total income is column 8 + column 12 + q9, e.g. 10 + 2 + 1 = 13.
                        AddElement("П100000000014", Format(DataSetCompanyPriodPeriod.Tables(0).Rows(q5)(8) + DataSetCompanyPriodPeriod.Tables(0).Rows(q5)(12) + q9, "0.0000"), DocumentTraking)
                        ' Outgo uses sales from column 9 for П100000000015, q10 for П100000000016
                        ' and column 13 (op 39) for П100000000017.
                        AddElement("П100000000015", Format(DataSetCompanyPriodPeriod.Tables(0).Rows(q5)(9), "0.0000"), DocumentTraking)   'Write off
                        AddElement("П100000000016", Format(q10, "0.0000"), DocumentTraking)   'Minus Transfer
                        AddElement("П100000000017", Format(DataSetCompanyPriodPeriod.Tables(0).Rows(q5)(13), "0.0000"), DocumentTraking)   'Weight return to producer
                        AddElement("П100000000018", Format(0, "0.0000"), DocumentTraking)   'Minus ALL
                        ' Total outgo is column 9 + column 13 + q10, e.g. 8 + 1 + 0 = 9.
                        AddElement("П100000000019", Format(DataSetCompanyPriodPeriod.Tables(0).Rows(q5)(9) + DataSetCompanyPriodPeriod.Tables(0).Rows(q5)(13) + q10, "0.0000"), DocumentTraking)   'TOTAL MINUS
                        ' Closing figure is total income minus total outgo, e.g. (10 + 2 + 1) − (8
                        ' + 1 + 0) = 4; the opening balance in column 4 is not part of this
                        ' difference.
                        AddElement("П100000000020", Format(((DataSetCompanyPriodPeriod.Tables(0).Rows(q5)(8) + DataSetCompanyPriodPeriod.Tables(0).Rows(q5)(12) + q9) - (DataSetCompanyPriodPeriod.Tables(0).Rows(q5)(9) + DataSetCompanyPriodPeriod.Tables(0).Rows(q5)(13) + q10)), "0.0000"), DocumentTraking)   'TOTAL SALDO
                        DocumentTraking.WriteEndElement()

                        ' Closes СведПроизвИмпорт; Оборот stays open while the next row has the
                        ' same product code.
                        DocumentTraking.WriteEndElement()
                        iProducts = iProducts + 1
                        ' Looks ahead one row: when the next code differs, the current Оборот is
                        ' closed and Oborot is set so the next pass opens a new one. The last row
                        ' always closes the open Оборот, so each opened Оборот is closed exactly
                        ' once.
                        If Not (q5 = DataSetCompanyPriodPeriod.Tables(0).Rows.Count - 1) Then
                            If Not (LotID = Trim(DataSetCompanyPriodPeriod.Tables(0).Rows(q5 + 1)(7).ToString)) Then
                                LotID = Trim(DataSetCompanyPriodPeriod.Tables(0).Rows(q5 + 1)(7).ToString)
                                DocumentTraking.WriteEndElement()
                                Oborot = 1
                            End If

                        Else
                            DocumentTraking.WriteEndElement()
                        End If

                    Next
                End If
                ' Closes this object's ОбъемОборота, whether or not it had movements.
                DocumentTraking.WriteEndElement()
            Next
            ' Closes Документ.
            DocumentTraking.WriteEndElement()

            ' Closes the root element; WriteEndDocument then ends the document and Close flushes
            ' and releases the file.
            DocumentTraking.WriteEndElement()
            DocumentTraking.WriteEndDocument()
            DocumentTraking.Close()

            ' Reached only when every object was written without an early exit; the message shows
            ' the full path of the file.
            MsgBox("Успешный экспорт." & vbCrLf & "Расположение файла экспорта: " & UploadFileAlcoholic, vbInformation + vbOKOnly, "Aлкогольные декларации")
        Catch ex As Exception
            ' Reports any failure not handled by the three per-row handlers, such as empty grid
            ' cells, short name or address splits, number conversions or database and file errors.
            MsgBox("Ошибка. Описание ошибке:" & vbCrLf & ex.Message)
        End Try
    End Sub
#End Region 'Methods

#End Region 'Workspace

End Class
