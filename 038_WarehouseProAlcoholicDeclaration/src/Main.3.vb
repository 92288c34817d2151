' Prints a quarterly retail declaration as four Crystal Reports pages, sent straight to the
' selected printer: a header page, a per-object page, a movement page and a purchase page. One
' report set covers goods whose product code contains none of 500, 510 or 520, and the other
' covers goods whose code contains one of them. The chosen year and quarter become SQL date
' fragments held in shared fields (godina, PreviousDate, PreviuosPurchPeriod,
' PreviuosPurchPeriod1, datata), which the movement and purchase queries concatenate. For each
' page the code fills the shared ds1 through dbApp.ExecuteDataset, patches some columns, binds the
' table to a report file and prints it, then clears ds1 before the next page.
Imports CrystalDecisions.CrystalReports.Engine
Partial Public Class Main
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Does its printing only when CheckPrint is ticked. CbDeclarationType index 0 selects the
    ''' Declar11 report files and any other index selects Declar12. Both sets print the same four
    ''' pages in the same order and patch them in the same way.
    ''' </summary>
    Private Sub ExportDekl()
        ' The quarter number 1–4, which is written to the Kvartal column of the title page.
        Dim quarter As Integer = ComboPeriod.SelectedIndex + 1
        ' Maps the year combo's index to a calendar year, from index 0 for 2012 to index 8 for
        ' 2020, so index 3 gives godina = 2015. An index outside 0–8 leaves godina at whatever it
        ' held from an earlier call. datata takes its year from the combo's item text instead, so
        ' the items must read as the same four-digit years for the two to agree.
        Select Case ComboYear.SelectedIndex
            Case 0
                godina = 2012
            Case 1
                godina = 2013
            Case 2
                godina = 2014
            Case 3
                godina = 2015
            Case 4
                godina = 2016
            Case 5
                godina = 2017
            Case 6
                godina = 2018
            Case 7
                godina = 2019
            Case 8
                godina = 2020
        End Select
        ' Quarter 1: the opening balance (PreviousDate) covers all operations in earlier years,
        ' and the quarter's movements run from 1 January up to datata. For 2015 this gives
        ' YEAR(o.Date)<2015, o.Date>='2015-01-01' and datata '2015-03-31'. The o and oo variants
        ' are the same bound, written for the outer query's alias and for the NOT IN subquery's
        ' alias.
        If ComboPeriod.SelectedIndex = 0 Then
            PreviousDate = " and YEAR(o.Date)<" & godina.ToString & " "
            PreviuosPurchPeriod = " and o.Date>='" & godina.ToString & "-01-01' "
            PreviuosPurchPeriod1 = " and oo.Date>='" & godina.ToString & "-01-01' "
            datata = (ComboYear.SelectedItem + "-03-31")
        End If
        ' Quarters 2 to 4 bound the opening balance only from above, by the last day of the
        ' previous quarter, so it also takes in every earlier year. Quarter 2 of 2015 gives
        ' o.Date<='2015-03-31' for the balance and movements from '2015-04-01' to '2015-06-30'.
        If ComboPeriod.SelectedIndex = 1 Then
            PreviousDate = " and o.Date<= '" & godina.ToString & "-03-31'"
            PreviuosPurchPeriod = " and o.Date>='" & godina.ToString & "-04-01' "
            PreviuosPurchPeriod1 = " and oo.Date>='" & godina.ToString & "-04-01' "
            datata = (ComboYear.SelectedItem + "-06-30")
        End If
        If ComboPeriod.SelectedIndex = 2 Then
            PreviousDate = " and o.Date<= '" & godina.ToString & "-06-30'"
            PreviuosPurchPeriod = " and o.Date>='" & godina.ToString & "-07-01' "
            PreviuosPurchPeriod1 = " and oo.Date>='" & godina.ToString & "-07-01' "
            datata = (ComboYear.SelectedItem + "-09-30")
        End If
        ' Quarter 4 of 2015 gives a balance up to '2015-09-30' and movements from '2015-10-01' to
        ' '2015-12-31'. If no quarter is selected, none of the four blocks runs and the period
        ' fields keep their previous values.
        If ComboPeriod.SelectedIndex = 3 Then
            PreviousDate = "  and o.Date<= '" & godina.ToString & "-09-30'"
            PreviuosPurchPeriod = " and o.Date>='" & godina.ToString & "-10-01' "
            PreviuosPurchPeriod1 = " and oo.Date>='" & godina.ToString & "-10-01' "
            datata = (ComboYear.SelectedItem + "-12-31")
        End If
        ' report and viewer are replaced with new instances before each page, so every printed
        ' page loads into its own ReportDocument. The viewer only receives ReportSource and is not
        ' placed on any form in this method.
        Dim report As New ReportDocument
        Dim viewer As New CrystalDecisions.Windows.Forms.CrystalReportViewer
        ' firstdecl and adddecl end up as "0"/"1" text in the header's Type column. Each branch
        ' overwrites these defaults before using them.
        Dim firstdecl As String = "0"
        Dim adddecl As String = "0"
        Dim correctionnumber As String = BoxCorrectionNumber.Text
        Dim namerep As String
        ' With CheckPrint unticked, the method does nothing beyond setting the period fields
        ' above.
        If CheckPrint.Checked = True Then
            namerep = ""
            ' Index 0 is the set whose queries leave out product codes containing 500, 510 or 520.
            If CbDeclarationType.SelectedIndex = 0 Then
                ' Header data comes from the Registration row matched by code, with Kvartal, God
                ' and Type returned as placeholders (0, 0 and an empty string) so that code can
                ' fill them. Rows(0) below needs at least one returned row; with none, the indexer
                ' throws.
                ds1 = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("select company as Company,Mol as Mol,City as City,Phone as Phone,eMail as Email,0 as Kvartal,0 as God,bulstat as INN,Taxno as KPP,'' as Type,Address as Address from Registration where code like '999' ")
                ' Report paths are built from the process's current directory, so that directory
                ' must hold a Documents folder with these .rpt files.
                namerep = System.Environment.CurrentDirectory & "\Documents\Declar11Page1.rpt"
                report = New ReportDocument
                viewer = New CrystalDecisions.Windows.Forms.CrystalReportViewer
                firstdecl = "0"
                adddecl = "0"
                correctionnumber = BoxCorrectionNumber.Text
                ' Exactly one of firstdecl and adddecl becomes "1": a ticked CheckFirstDecl sets
                ' firstdecl, otherwise adddecl is set. correctionnumber is copied from
                ' BoxCorrectionNumber either way.
                If CheckFirstDecl.Checked = True Then
                    firstdecl = "1"
                    adddecl = "0"
                    correctionnumber = BoxCorrectionNumber.Text
                Else
                    firstdecl = "0"
                    adddecl = "1"
                    correctionnumber = BoxCorrectionNumber.Text
                End If
                ' Columns 5, 6 and 9 are Kvartal, God and Type by their position in the select
                ' list above, so reordering that list changes which fields these writes hit.
                ds1.Tables(0).Rows(0)(5) = quarter
                ds1.Tables(0).Rows(0)(6) = godina
                ' Type packs the fixed title and the three flags, separated by " ^ ". A first
                ' declaration with correction box "0" ends in "^ 1 ^ 0 ^ 0"; a non-first one with
                ' box "2" ends in "^ 0 ^ 1 ^ 2".
                ds1.Tables(0).Rows(0)(9) = "об объеме розничной продажи алкогольной (за исключением пива и пивных напитков) и спиртосодержащей продукции ^ " & firstdecl.ToString & " ^ " & adddecl.ToString & " ^ " & correctionnumber.ToString & ""
                ' The report file is loaded first so that SetDataSource has the loaded report's
                ' tables to bind the DataTable to.
                report.Load(namerep)
                report.SetDataSource(ds1.Tables(0))
                viewer.ReportSource = report
                ' The printer name is set on each new ReportDocument, because every page carries
                ' its own print options.
                report.PrintOptions.PrinterName = ComboPrinters.SelectedItem
                ' Prints one collated copy, with 0 as both the start and the end page; no preview
                ' is shown.
                report.PrintToPrinter(1, True, 0, 0)
                ' ds1 is shared by all pages and reset between them, so each page works only with
                ' the data set assigned after this line.
                ds1 = Nothing
                ' Per-object page: the cross join yields one row per ObjectsAlko row, each
                ' repeating the registration's INN, KPP and note1/note2 licence fields next to
                ' that object's own KPP and address.
                ds1 = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("select r.bulstat as INN,r.Taxno as KPP,r.note1 as License1,r.note2 as License2,oa.KPP as KPPObject,oa.Address as AddressKPP from Registration r cross join ObjectsAlko oa where r.code like '999' ")
                namerep = System.Environment.CurrentDirectory & "\Documents\Declar11Page11.rpt"
                report = New ReportDocument
                viewer = New CrystalDecisions.Windows.Forms.CrystalReportViewer
                report.Load(namerep)
                report.SetDataSource(ds1.Tables(0))
                viewer.ReportSource = report
                report.PrintOptions.PrinterName = ComboPrinters.SelectedItem
                report.PrintToPrinter(1, True, 0, 0)
                ds1 = Nothing
                ' Movement page, queried only when DatabaseType is 1. Goods qualify when the
                ' Catalog3 slice at 136 trims to '1' and the 15-character code slice at 166
                ' contains none of 500, 510 or 520. Each quantity is multiplied by the number in
                ' the slice at 151 and divided by 10. CASE on OperType then sends it to one
                ' column: 1 to BuyFromProducer, 2 and 16 to Sales, 3 and 11 to BrakIzpisvane, 4 to
                ' Revision, 34 to Return and 39 to ReturnProducer. The partner is the row whose
                ' Code equals the trimmed first 15 characters of lots.Location.
                If DatabaseType = 1 Then
                    ds1 = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("select p.Company2 as [Partner],p.Bulstat as [INN],p.TaxNo as [KPP],ISNULL(old.PrevQtty,0) as [PrevQtty],o.lotid as lotid,'' as [ProductionName],SUBSTRING(g.Catalog3, 166,15) as [ProductionCode],sum((case o.OperType when 1 then 1 else 0 end)*cast(rtrim(ltrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty/10) as [BuyFromProducer],sum((case o.OperType when 2 then 1 when 16 then 1 else 0 end)*cast(rtrim(ltrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty/10) as [Sales],sum((case o.OperType when 3 then 1 when 11 then 1 else 0 end)*cast(rtrim(ltrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty/10) as [BrakIzpisvane],sum((case o.OperType when 4 then 1 else 0 end)*cast(rtrim(ltrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty/10) as [Revision],sum((case o.OperType when 34 then 1 else 0 end)*cast(rtrim(ltrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty/10) as [Return],sum((case o.OperType when 39 then 1 else 0 end)*cast(rtrim(ltrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty/10) as [ReturnProducer],o.ObjectID as [ObjectID],ob.name,0 as [Ostatyk] " & _
                       "from operations o left join goods g on o.goodid=g.id left join objects ob on o.ObjectID=ob.id left join lots l on o.lotid=l.id left join partners p on ltrim(rtrim(left(L.Location,15)))=p.Code " & _
                       "left join (select o.objectid as objectid,o.lotid as lotid,SUBSTRING(g.Catalog3, 166,15) as [ProductionCode],(round(sum(cast(ltrim(rtrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty*o.sign/10),4)) as [PrevQtty] " & _
                       "from operations o left join goods g on o.goodid=g.id left join objects ob on o.ObjectID=ob.id left join lots l on o.lotid=l.id left join partners p on ltrim(rtrim(left(L.Location,15)))=p.Code " & _
                       "where rtrim(ltrim(SUBSTRING(g.Catalog3,136,15))) like '1' " & PreviousDate & " and (SUBSTRING(g.Catalog3, 166,15) not like '%500%' and SUBSTRING(g.Catalog3, 166,15) not like '%510%' and SUBSTRING(g.Catalog3, 166,15) not like '%520%')  " & _
                       "GROUP by SUBSTRING(g.Catalog3,166,15),o.LotID,ob.ID,ob.Name,o.ObjectID ) old on (o.lotid=old.lotid and o.ObjectID=old.objectid) " & _
                       "where o.opertype in (1,2,16,3,4,11,34,39) and rtrim(ltrim(SUBSTRING(g.Catalog3,136,15))) like '1' " & PreviuosPurchPeriod & " and YEAR(o.Date) =  " & godina.ToString & " AND o.Date <= '" & datata & "' and (SUBSTRING(g.Catalog3, 166,15) not like '%500%' and SUBSTRING(g.Catalog3, 166,15) not like '%510%' and SUBSTRING(g.Catalog3, 166,15) not like '%520%')  " & _
                       "GROUP by p.Company2,p.Bulstat,p.TaxNo,SUBSTRING(g.Catalog3,166,15),l.Location,o.LotID,ob.ID,ob.Name,o.ObjectID,old.PrevQtty,old.lotid,old.objectid " & _
                       "union all " & _
                       "select p.Company2 as [Partner],p.Bulstat as [INN],p.TaxNo as [KPP],(round(sum(cast(ltrim(rtrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty*o.sign/10),2)) as [PrevQtty] ,o.lotid as lotid,'' as [ProductionName],SUBSTRING(g.Catalog3, 166,15) as [ProductionCode],0 as [BuyFromProducer],0 as [sales],0 as [brakIzpisvane],0 as [Revision],0 as [Return],0 as [ReturnProducer],o.objectid as objectid,ob.name,0 as [Ostatyk] " & _
                       "from operations o left join goods g on o.goodid=g.id left join objects ob on o.ObjectID=ob.id left join lots l on o.lotid=l.id left join partners p on ltrim(rtrim(left(L.Location,15)))=p.Code " & _
                       "where rtrim(ltrim(SUBSTRING(g.Catalog3,136,15))) like '1'  " & PreviousDate & " and (SUBSTRING(g.Catalog3, 166,15) not like '%500%' and SUBSTRING(g.Catalog3, 166,15) not like '%510%' and SUBSTRING(g.Catalog3, 166,15) not like '%520%')  and o.LotID not in " & _
                       "(select oo.lotid from Operations oo left join goods gg on oo.goodid=gg.id where oo.opertype in (1,2,16,3,11,4,34,39,4) and rtrim(ltrim(SUBSTRING(gg.Catalog3,136,15))) like '1' " & PreviuosPurchPeriod1 & " and YEAR(oo.Date) =  " & godina.ToString & " AND oo.Date <= '" & datata & "' and (SUBSTRING(gg.Catalog3, 166,15) not like '%500%' and SUBSTRING(gg.Catalog3, 166,15) not like '%510%' and SUBSTRING(gg.Catalog3, 166,15) not like '%520%')) " & _
                       "GROUP by SUBSTRING(g.Catalog3,166,15),o.LotID,ob.ID,ob.Name,o.ObjectID,p.Company2,p.Bulstat,p.TaxNo " & _
                       "order by SUBSTRING(g.Catalog3,166,15)")
                End If
                ' TextBox1 receives the same SQL as text without running it, so edits to the query
                ' above need repeating here to keep the two alike. The first union branch groups
                ' the quarter's movements per lot, object, partner and code, and left-joins the
                ' old subquery. That subquery nets all pre-period operations per lot and object,
                ' weighted by o.sign and rounded to 4 places; where it has no row, ISNULL gives 0.
                ' The second branch adds lots with pre-period history but no qualifying operation
                ' in the quarter, with every movement column 0 and PrevQtty rounded to 2 places.
                TextBox1.Text = "select p.Company2 as [Partner],p.Bulstat as [INN],p.TaxNo as [KPP],ISNULL(old.PrevQtty,0) as [PrevQtty],o.lotid as lotid,'' as [ProductionName],SUBSTRING(g.Catalog3, 166,15) as [ProductionCode],sum((case o.OperType when 1 then 1 else 0 end)*cast(rtrim(ltrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty/10) as [BuyFromProducer],sum((case o.OperType when 2 then 1 when 16 then 1 else 0 end)*cast(rtrim(ltrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty/10) as [Sales],sum((case o.OperType when 3 then 1 when 11 then 1 else 0 end)*cast(rtrim(ltrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty/10) as [BrakIzpisvane],sum((case o.OperType when 4 then 1 else 0 end)*cast(rtrim(ltrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty/10) as [Revision],sum((case o.OperType when 34 then 1 else 0 end)*cast(rtrim(ltrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty/10) as [Return],sum((case o.OperType when 39 then 1 else 0 end)*cast(rtrim(ltrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty/10) as [ReturnProducer],o.ObjectID as [ObjectID],ob.name,0 as [Ostatyk] " & _
                           "from operations o left join goods g on o.goodid=g.id left join objects ob on o.ObjectID=ob.id left join lots l on o.lotid=l.id left join partners p on ltrim(rtrim(left(L.Location,15)))=p.Code " & _
                           "left join (select o.objectid as objectid,o.lotid as lotid,SUBSTRING(g.Catalog3, 166,15) as [ProductionCode],(round(sum(cast(ltrim(rtrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty*o.sign/10),4)) as [PrevQtty] " & _
                           "from operations o left join goods g on o.goodid=g.id left join objects ob on o.ObjectID=ob.id left join lots l on o.lotid=l.id left join partners p on ltrim(rtrim(left(L.Location,15)))=p.Code " & _
                           "where rtrim(ltrim(SUBSTRING(g.Catalog3,136,15))) like '1' " & PreviousDate & " and (SUBSTRING(g.Catalog3, 166,15) not like '%500%' and SUBSTRING(g.Catalog3, 166,15) not like '%510%' and SUBSTRING(g.Catalog3, 166,15) not like '%520%')  " & _
                           "GROUP by SUBSTRING(g.Catalog3,166,15),o.LotID,ob.ID,ob.Name,o.ObjectID ) old on (o.lotid=old.lotid and o.ObjectID=old.objectid) " & _
                           "where o.opertype in (1,2,16,3,4,11,34,39) and rtrim(ltrim(SUBSTRING(g.Catalog3,136,15))) like '1' " & PreviuosPurchPeriod & " and YEAR(o.Date) =  " & godina.ToString & " AND o.Date <= '" & datata & "' and (SUBSTRING(g.Catalog3, 166,15) not like '%500%' and SUBSTRING(g.Catalog3, 166,15) not like '%510%' and SUBSTRING(g.Catalog3, 166,15) not like '%520%')  " & _
                           "GROUP by p.Company2,p.Bulstat,p.TaxNo,SUBSTRING(g.Catalog3,166,15),l.Location,o.LotID,ob.ID,ob.Name,o.ObjectID,old.PrevQtty,old.lotid,old.objectid " & _
                           "union all " & _
                           "select p.Company2 as [Partner],p.Bulstat as [INN],p.TaxNo as [KPP],(round(sum(cast(ltrim(rtrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty*o.sign/10),2)) as [PrevQtty] ,o.lotid as lotid,'' as [ProductionName],SUBSTRING(g.Catalog3, 166,15) as [ProductionCode],0 as [BuyFromProducer],0 as [sales],0 as [brakIzpisvane],0 as [Revision],0 as [Return],0 as [ReturnProducer],o.objectid as objectid,ob.name,0 as [Ostatyk] " & _
                           "from operations o left join goods g on o.goodid=g.id left join objects ob on o.ObjectID=ob.id left join lots l on o.lotid=l.id left join partners p on ltrim(rtrim(left(L.Location,15)))=p.Code " & _
                           "where rtrim(ltrim(SUBSTRING(g.Catalog3,136,15))) like '1'  " & PreviousDate & " and (SUBSTRING(g.Catalog3, 166,15) not like '%500%' and SUBSTRING(g.Catalog3, 166,15) not like '%510%' and SUBSTRING(g.Catalog3, 166,15) not like '%520%')  and o.LotID not in " & _
                           "(select oo.lotid from Operations oo left join goods gg on oo.goodid=gg.id where oo.opertype in (1,2,16,3,11,4,34,39,4) and rtrim(ltrim(SUBSTRING(gg.Catalog3,136,15))) like '1' " & PreviuosPurchPeriod1 & " and YEAR(oo.Date) =  " & godina.ToString & " AND oo.Date <= '" & datata & "' and (SUBSTRING(gg.Catalog3, 166,15) not like '%500%' and SUBSTRING(gg.Catalog3, 166,15) not like '%510%' and SUBSTRING(gg.Catalog3, 166,15) not like '%520%')) " & _
                           "GROUP by SUBSTRING(g.Catalog3,166,15),o.LotID,ob.ID,ob.Name,o.ObjectID,p.Company2,p.Bulstat,p.TaxNo " & _
                           "order by SUBSTRING(g.Catalog3,166,15)"
                ' On the movement page, each row's ProductionName is filled in code from its
                ' product code before the table is bound.
                namerep = System.Environment.CurrentDirectory & "\Documents\Declar11Page2.rpt"
                report = New ReportDocument
                viewer = New CrystalDecisions.Windows.Forms.CrystalReportViewer
                Dim rowcount As Integer
                Dim productnum As Integer
                Try
                    ' Column 6 is ProductionCode and column 5 is ProductionName. The trimmed code
                    ' is converted implicitly to Integer and passed to CheckAlkCode, whose result
                    ' replaces the empty ProductionName. For example, a code slice of "200" padded
                    ' with spaces becomes 200.
                    For K = 0 To ds1.Tables(0).Rows.Count - 1
                        rowcount = Trim(ds1.Tables(0).Rows(K)(6))
                        ds1.Tables(0).Rows(K)(5) = CheckAlkCode(rowcount)
                    Next
                Catch ex As Exception
                    ' Any exception in the loop stops the method here with an error box, for
                    ' example a blank, NULL or non-numeric code that cannot become an Integer. By
                    ' then the header and per-object pages have already printed, and the later
                    ' pages are not printed.
                    MsgBox("Товар, определенный в базе как алкоголь, не правильно заполнен!", MsgBoxStyle.Critical, "Aлкогольные декларации")
                    Exit Sub
                End Try
                ' The table is bound only after the loop, so the report prints the patched
                ' ProductionName values.
                report.Load(namerep)
                report.SetDataSource(ds1.Tables(0))
                viewer.ReportSource = report
                report.PrintOptions.PrinterName = ComboPrinters.SelectedItem
                report.PrintToPrinter(1, True, 0, 0)
                ds1 = Nothing
                ' Purchase page, queried only when DatabaseType is 1: operations of type 1 in the
                ' quarter, with supplier p joined through o.partnerid and producer pp through the
                ' first 15 characters of lots.Location. Location is read as fixed 15-character
                ' fields, so characters 16–30 become TTN and 31–45 become Tamoj. Rows are grouped
                ' per location, code, both partners, date and object, and the date is formatted
                ' with style 104 (dd.mm.yyyy). Producer/Importer is the last character of
                ' p.BankVATName, or 0 when that is NULL.
                If DatabaseType = 1 Then
                    ds1 = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("select '' as [ProductionName],SUBSTRING(g.Catalog3, 166,15) as [ProductionCode],pp.company2 as [PartnerProducer],pp.Bulstat as [PartnerProducerINN],pp.TaxNo as [PartnerProducerKPP]," & _
                               "p.Company2 as [PartnerSupplier],p.Bulstat as [PartnerSupplierINN],p.TaxNo as [PartnerSupplierKPP]," & _
                               "'' as [SerNumLicense],'' as [DateLicenseFrom],'' as [DateLicenseExpired], '' as [FromWho]," & _
                               "convert(nvarchar,o.date,104) as datata,ltrim(rtrim(substring(L.Location,16,15))) as TTN,ltrim(rtrim(substring(L.Location,31,15))) as Tamoj, " & _
                               "sum(cast(rtrim(ltrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty/10) as [Qtty],o.ObjectID as [ObjectID],ob.name as [Object],o.partnerid as [PartnerID],ISNULL(right(p.BankVATName,1),0) as [Producer/Importer] " & _
                               "from (((((operations o left join goods g on o.goodid=g.id) left join partners p on o.partnerid=p.id) left join objects ob on o.ObjectID=ob.id) left join lots l on o.lotid=l.id) left join partners pp on ltrim(rtrim(left(L.Location,15)))=pp.Code )  " & _
                               "where o.opertype=1 and rtrim(ltrim(SUBSTRING(g.Catalog3,136,15))) like '1' " & PreviuosPurchPeriod & _
                               " and YEAR(o.Date) =  " & godina.ToString & " AND o.Date <= '" & datata.ToString & "' and (SUBSTRING(g.Catalog3, 166,15) not like '%500%' and SUBSTRING(g.Catalog3, 166,15) not like '%510%' and SUBSTRING(g.Catalog3, 166,15) not like '%520%')  " & _
                               "GROUP by l.location,SUBSTRING(g.Catalog3,166,15),p.Company2,p.Bulstat,p.TaxNo,pp.Company2,pp.Bulstat,pp.TaxNo,o.date,ob.ID,ob.Name,o.ObjectID,o.PartnerID,p.BankVATName order by o.date")
                End If
                ' TextBox2 receives the same purchase SQL as text only; it is not executed here.
                TextBox2.Text = "select '' as [ProductionName],SUBSTRING(g.Catalog3, 166,15) as [ProductionCode],pp.company2 as [PartnerProducer],pp.Bulstat as [PartnerProducerINN],pp.TaxNo as [PartnerProducerKPP]," & _
                              "p.Company2 as [PartnerSupplier],p.Bulstat as [PartnerSupplierINN],p.TaxNo as [PartnerSupplierKPP]," & _
                              "'' as [SerNumLicense],'' as [DateLicenseFrom],'' as [DateLicenseExpired], '' as [FromWho]," & _
                              "convert(nvarchar,o.date,104) as datata,ltrim(rtrim(substring(L.Location,16,15))) as TTN,ltrim(rtrim(substring(L.Location,31,15))) as Tamoj, " & _
                              "sum(cast(rtrim(ltrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty/10) as [Qtty],o.ObjectID as [ObjectID],ob.name as [Object],o.partnerid as [PartnerID],ISNULL(right(p.BankVATName,1),0) as [Producer/Importer] " & _
                              "from (((((operations o left join goods g on o.goodid=g.id) left join partners p on o.partnerid=p.id) left join objects ob on o.ObjectID=ob.id) left join lots l on o.lotid=l.id) left join partners pp on ltrim(rtrim(left(L.Location,15)))=pp.Code )  " & _
                              "where o.opertype=1 and rtrim(ltrim(SUBSTRING(g.Catalog3,136,15))) like '1' " & PreviuosPurchPeriod & _
                              " and YEAR(o.Date) =  " & godina.ToString & " AND o.Date <= '" & datata.ToString & "' and (SUBSTRING(g.Catalog3, 166,15) not like '%500%' and SUBSTRING(g.Catalog3, 166,15) not like '%510%' and SUBSTRING(g.Catalog3, 166,15) not like '%520%')  " & _
                              "GROUP by l.location,SUBSTRING(g.Catalog3,166,15),p.Company2,p.Bulstat,p.TaxNo,pp.Company2,pp.Bulstat,pp.TaxNo,o.date,ob.ID,ob.Name,o.ObjectID,o.PartnerID,p.BankVATName order by o.date"
                ' On the purchase page, each row gets its ProductionName and the supplier's
                ' licence data before binding.
                namerep = System.Environment.CurrentDirectory & "\Documents\Declar11Page3.rpt"
                report = New ReportDocument
                viewer = New CrystalDecisions.Windows.Forms.CrystalReportViewer
                Dim rowcount1 As Integer
                Dim productnum1 As Integer
                ' Unlike the movement page, this loop has no Try, so a code that cannot become an
                ' Integer, or a NULL PartnerID, raises out of the method instead of showing a
                ' message.
                For K = 0 To ds1.Tables(0).Rows.Count - 1
                    ' Column 18 is PartnerID, the supplier's id from o.partnerid, used as the key
                    ' into the licences grid.
                    productnum1 = ds1.Tables(0).Rows(K)(18)
                    rowcount1 = Trim(ds1.Tables(0).Rows(K)(1))
                    ' Column 1 (ProductionCode) goes through CheckAlkCode into column 0
                    ' (ProductionName), as on the movement page.
                    ds1.Tables(0).Rows(K)(0) = CheckAlkCode(rowcount1)
                    ' Every grid row is scanned for each data row, and a grid row matches when its
                    ' cell 7 equals PartnerID. If several grid rows match, the last one's values
                    ' remain; with no match, the four licence columns keep the empty strings the
                    ' query returned.
                    For J = 0 To DataGridLicensesSuppliers.RowCount - 1
                        If productnum1 = DataGridLicensesSuppliers.Rows(J).Cells(7).Value Then
                            ' SerNumLicense joins grid cells 0 and 1 with a comma, so cells "AB"
                            ' and "123" give "AB,123". Cells 2, 3 and 5 fill DateLicenseFrom,
                            ' DateLicenseExpired and FromWho.
                            ds1.Tables(0).Rows(K)(8) = DataGridLicensesSuppliers.Rows(J).Cells(0).Value + "," + DataGridLicensesSuppliers.Rows(J).Cells(1).Value
                            ds1.Tables(0).Rows(K)(9) = DataGridLicensesSuppliers.Rows(J).Cells(2).Value
                            ds1.Tables(0).Rows(K)(10) = DataGridLicensesSuppliers.Rows(J).Cells(3).Value
                            ds1.Tables(0).Rows(K)(11) = DataGridLicensesSuppliers.Rows(J).Cells(5).Value
                        End If
                    Next
                Next
                ' This page prints only after every row is patched, and it is the last page of the
                ' first set.
                report.Load(namerep)
                report.SetDataSource(ds1.Tables(0))
                viewer.ReportSource = report
                report.PrintOptions.PrinterName = ComboPrinters.SelectedItem
                report.PrintToPrinter(1, True, 0, 0)
                ds1 = Nothing

            Else
                ' Second set, used for any CbDeclarationType index other than 0. It prints the
                ' same four pages from the Declar12 files, with a different title in Type and the
                ' product-code filter inverted.
                ds1 = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("select company as Company,Mol as Mol,City as City,Phone as Phone,eMail as Email,0 as Kvartal,0 as God,bulstat as INN,Taxno as KPP,'' as Type,Address as Address from Registration where code like '999' ")
                namerep = System.Environment.CurrentDirectory & "\Documents\Declar12Page1.rpt"
                report = New ReportDocument
                viewer = New CrystalDecisions.Windows.Forms.CrystalReportViewer
                firstdecl = "0"
                adddecl = "0"
                correctionnumber = BoxCorrectionNumber.Text
                ' Same flag rule as the first set: a ticked CheckFirstDecl gives 1/0, otherwise
                ' 0/1.
                If CheckFirstDecl.Checked = True Then
                    firstdecl = "1"
                    adddecl = "0"
                    correctionnumber = BoxCorrectionNumber.Text
                Else
                    firstdecl = "0"
                    adddecl = "1"
                    correctionnumber = BoxCorrectionNumber.Text
                End If
                ds1.Tables(0).Rows(0)(5) = quarter
                ds1.Tables(0).Rows(0)(6) = godina
                ' Only the title text before the first " ^ " differs from the first set; the flag
                ' layout is the same.
                ds1.Tables(0).Rows(0)(9) = "об объеме розничной продажи пива и пивных напитков ^ " & firstdecl.ToString & " ^ " & adddecl.ToString & " ^ " & correctionnumber.ToString & ""
                report.Load(namerep)
                report.SetDataSource(ds1.Tables(0))
                viewer.ReportSource = report
                report.PrintOptions.PrinterName = ComboPrinters.SelectedItem
                report.PrintToPrinter(1, True, 0, 0)
                ds1 = Nothing
                ' Per-object rows come from the same cross join as in the first set; only the
                ' report file differs.
                ds1 = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("select r.bulstat as INN,r.Taxno as KPP,r.note1 as License1,r.note2 as License2,oa.KPP as KPPObject,oa.Address as AddressKPP from Registration r cross join ObjectsAlko oa where r.code like '999' ")
                namerep = System.Environment.CurrentDirectory & "\Documents\Declar12Page11.rpt"
                report = New ReportDocument
                viewer = New CrystalDecisions.Windows.Forms.CrystalReportViewer
                report.Load(namerep)
                report.SetDataSource(ds1.Tables(0))
                viewer.ReportSource = report
                report.PrintOptions.PrinterName = ComboPrinters.SelectedItem
                report.PrintToPrinter(1, True, 0, 0)
                ds1 = Nothing
                ' Same movement query as the first set, except that the code filter keeps only
                ' goods whose code slice contains 500, 510 or 520, so the two sets never share a
                ' product. The OperType list is written in a different order but names the same
                ' types. No text copy of this query goes to a text box.
                If DatabaseType = 1 Then
                    ds1 = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("select p.Company2 as [Partner],p.Bulstat as [INN],p.TaxNo as [KPP],ISNULL(old.PrevQtty,0) as [PrevQtty],o.lotid as lotid,'' as [ProductionName],SUBSTRING(g.Catalog3, 166,15) as [ProductionCode],sum((case o.OperType when 1 then 1 else 0 end)*cast(rtrim(ltrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty/10) as [BuyFromProducer],sum((case o.OperType when 2 then 1 when 16 then 1 else 0 end)*cast(rtrim(ltrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty/10) as [Sales],sum((case o.OperType when 3 then 1 when 11 then 1 else 0 end)*cast(rtrim(ltrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty/10) as [BrakIzpisvane],sum((case o.OperType when 4 then 1 else 0 end)*cast(rtrim(ltrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty/10) as [Revision],sum((case o.OperType when 34 then 1 else 0 end)*cast(rtrim(ltrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty/10) as [Return],sum((case o.OperType when 39 then 1 else 0 end)*cast(rtrim(ltrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty/10) as [ReturnProducer],o.ObjectID as [ObjectID],ob.name,0 as [Ostatyk] " & _
                       "from operations o left join goods g on o.goodid=g.id left join objects ob on o.ObjectID=ob.id left join lots l on o.lotid=l.id left join partners p on ltrim(rtrim(left(L.Location,15)))=p.Code " & _
                       "left join (select o.objectid as objectid,o.lotid as lotid,SUBSTRING(g.Catalog3, 166,15) as [ProductionCode],(round(sum(cast(ltrim(rtrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty*o.sign/10),4)) as [PrevQtty] " & _
                       "from operations o left join goods g on o.goodid=g.id left join objects ob on o.ObjectID=ob.id left join lots l on o.lotid=l.id left join partners p on ltrim(rtrim(left(L.Location,15)))=p.Code " & _
                       "where rtrim(ltrim(SUBSTRING(g.Catalog3,136,15))) like '1' " & PreviousDate & " and (SUBSTRING(g.Catalog3, 166,15) like '%500%' or SUBSTRING(g.Catalog3, 166,15) like '%510%' or SUBSTRING(g.Catalog3, 166,15) like '%520%')  " & _
                       "GROUP by SUBSTRING(g.Catalog3,166,15),o.LotID,ob.ID,ob.Name,o.ObjectID ) old on (o.lotid=old.lotid and o.ObjectID=old.objectid) " & _
                       "where o.opertype in (1,2,4,16,3,11,34,39) and rtrim(ltrim(SUBSTRING(g.Catalog3,136,15))) like '1' " & PreviuosPurchPeriod & " and YEAR(o.Date) =  " & godina.ToString & " AND o.Date <= '" & datata & "' and (SUBSTRING(g.Catalog3, 166,15) like '%500%' or SUBSTRING(g.Catalog3, 166,15) like '%510%' or SUBSTRING(g.Catalog3, 166,15) like '%520%')  " & _
                       "GROUP by p.Company2,p.Bulstat,p.TaxNo,SUBSTRING(g.Catalog3,166,15),l.Location,o.LotID,ob.ID,ob.Name,o.ObjectID,old.PrevQtty,old.lotid,old.objectid " & _
                       "union all " & _
                       "select p.Company2 as [Partner],p.Bulstat as [INN],p.TaxNo as [KPP],(round(sum(cast(ltrim(rtrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty*o.sign/10),2)) as [PrevQtty] ,o.lotid as lotid,'' as [ProductionName],SUBSTRING(g.Catalog3, 166,15) as [ProductionCode],0 as [BuyFromProducer],0 as [sales],0 as [brakIzpisvane],0 as [Revision],0 as [Return],0 as [ReturnProducer],o.objectid as objectid,ob.name,0 as [Ostatyk] " & _
                       "from operations o left join goods g on o.goodid=g.id left join objects ob on o.ObjectID=ob.id left join lots l on o.lotid=l.id left join partners p on ltrim(rtrim(left(L.Location,15)))=p.Code " & _
                       "where rtrim(ltrim(SUBSTRING(g.Catalog3,136,15))) like '1'  " & PreviousDate & " and (SUBSTRING(g.Catalog3, 166,15) like '%500%' or SUBSTRING(g.Catalog3, 166,15) like '%510%' or SUBSTRING(g.Catalog3, 166,15) like '%520%')  and o.LotID not in " & _
                       "(select oo.lotid from Operations oo left join goods gg on oo.goodid=gg.id where oo.opertype in (1,2,4,16,3,11,34,39) and rtrim(ltrim(SUBSTRING(gg.Catalog3,136,15))) like '1' " & PreviuosPurchPeriod1 & "  and YEAR(oo.Date) =  " & godina.ToString & " AND oo.Date <= '" & datata & "' and (SUBSTRING(gg.Catalog3, 166,15) like '%500%' or SUBSTRING(gg.Catalog3, 166,15) like '%510%' or SUBSTRING(gg.Catalog3, 166,15) like '%520%')) " & _
                       "GROUP by SUBSTRING(g.Catalog3,166,15),o.LotID,ob.ID,ob.Name,o.ObjectID,p.Company2,p.Bulstat,p.TaxNo " & _
                       "order by SUBSTRING(g.Catalog3,166,15)")
                End If
                namerep = System.Environment.CurrentDirectory & "\Documents\Declar12Page2.rpt"
                report = New ReportDocument
                viewer = New CrystalDecisions.Windows.Forms.CrystalReportViewer
                Dim rowcount As Integer
                Try
                    For K = 0 To ds1.Tables(0).Rows.Count - 1
                        ' As in the first set, column 6's code becomes an Integer for
                        ' CheckAlkCode, and the result fills column 5.
                        rowcount = Trim(ds1.Tables(0).Rows(K)(6))
                        ds1.Tables(0).Rows(K)(5) = CheckAlkCode(rowcount)
                    Next
                Catch ex As Exception
                    ' A failure here ends the method after this set's header and per-object pages
                    ' have printed.
                    MsgBox("Товар, определенный в базе как алкоголь, не правильно заполнен!", MsgBoxStyle.Critical, "Aлкогольные декларации")
                    Exit Sub
                End Try
                report.Load(namerep)
                report.SetDataSource(ds1.Tables(0))
                viewer.ReportSource = report
                report.PrintOptions.PrinterName = ComboPrinters.SelectedItem
                report.PrintToPrinter(1, True, 0, 0)
                ds1 = Nothing
                ' Purchase query for this set, identical to the first set's except that the code
                ' filter now requires 500, 510 or 520.
                If DatabaseType = 1 Then
                    ds1 = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("select '' as [ProductionName],SUBSTRING(g.Catalog3, 166,15) as [ProductionCode],pp.company2 as [PartnerProducer],pp.Bulstat as [PartnerProducerINN],pp.TaxNo as [PartnerProducerKPP]," & _
                       "p.Company2 as [PartnerSupplier],p.Bulstat as [PartnerSupplierINN],p.TaxNo as [PartnerSupplierKPP]," & _
                       "'' as [SerNumLicense],'' as [DateLicenseFrom],'' as [DateLicenseExpired], '' as [FromWho]," & _
                       "convert(nvarchar,o.date,104) as datata,ltrim(rtrim(substring(L.Location,16,15))) as TTN,ltrim(rtrim(substring(L.Location,31,15))) as Tamoj, " & _
                       "sum(cast(rtrim(ltrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty/10) as [Qtty],o.ObjectID as [ObjectID],ob.name as [Object],o.partnerid as [PartnerID],ISNULL(right(p.BankVATName,1),0) as [Producer/Importer] " & _
                       "from (((((operations o left join goods g on o.goodid=g.id) left join partners p on o.partnerid=p.id) left join objects ob on o.ObjectID=ob.id) left join lots l on o.lotid=l.id) left join partners pp on ltrim(rtrim(left(L.Location,15)))=pp.Code )  " & _
                       "where o.opertype=1 and rtrim(ltrim(SUBSTRING(g.Catalog3,136,15))) like '1' " & PreviuosPurchPeriod & _
                       " and YEAR(o.Date) =  " & godina.ToString & " AND o.Date <= '" & datata.ToString & "' and (SUBSTRING(g.Catalog3, 166,15) like '%500%' or SUBSTRING(g.Catalog3, 166,15) like '%510%' or SUBSTRING(g.Catalog3, 166,15) like '%520%')  " & _
                       "GROUP by l.location,SUBSTRING(g.Catalog3,166,15),p.Company2,p.Bulstat,p.TaxNo,pp.Company2,pp.Bulstat,pp.TaxNo,o.date,ob.ID,ob.Name,o.ObjectID,o.PartnerID,p.BankVATName order by o.date")
                End If
                namerep = System.Environment.CurrentDirectory & "\Documents\Declar12Page3.rpt"
                report = New ReportDocument
                viewer = New CrystalDecisions.Windows.Forms.CrystalReportViewer
                Dim rowcount1 As Integer
                Dim productnum1 As Integer
                ' Same patching as the first set: ProductionName comes from the code, and licence
                ' columns come from grid rows whose cell 7 equals PartnerID. This loop also has no
                ' Try.
                For K = 0 To ds1.Tables(0).Rows.Count - 1
                    productnum1 = ds1.Tables(0).Rows(K)(18)
                    rowcount1 = Trim(ds1.Tables(0).Rows(K)(1))
                    ds1.Tables(0).Rows(K)(0) = CheckAlkCode(rowcount1)
                    For J = 0 To DataGridLicensesSuppliers.RowCount - 1
                        If productnum1 = DataGridLicensesSuppliers.Rows(J).Cells(7).Value Then
                            ds1.Tables(0).Rows(K)(8) = DataGridLicensesSuppliers.Rows(J).Cells(0).Value + "," + DataGridLicensesSuppliers.Rows(J).Cells(1).Value
                            ds1.Tables(0).Rows(K)(9) = DataGridLicensesSuppliers.Rows(J).Cells(2).Value
                            ds1.Tables(0).Rows(K)(10) = DataGridLicensesSuppliers.Rows(J).Cells(3).Value
                            ds1.Tables(0).Rows(K)(11) = DataGridLicensesSuppliers.Rows(J).Cells(5).Value
                        End If
                    Next
                Next
                ' Last page of the second set; once it prints, the method ends with ds1 set to
                ' Nothing.
                report.Load(namerep)
                report.SetDataSource(ds1.Tables(0))
                viewer.ReportSource = report
                report.PrintOptions.PrinterName = ComboPrinters.SelectedItem
                report.PrintToPrinter(1, True, 0, 0)
                ds1 = Nothing
            End If
        End If
    End Sub
End Class
