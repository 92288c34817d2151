' Exports invoice, delivery and receipt totals for the StartDate–EndDate range from the
' application database into semicolon-separated text files in the global exchange folder.
' StartWorking is the only entry point. It refuses to run unless the database type is 1. It then
' marks the server as started and processing, runs SQL through GlobalData.WHPro.dbApp, and writes
' each result set to a code page 1251 file. Finally it calls StopWorking and lists the produced
' files in a message box. With AlternativeUnload set it produces four files (invoiced sales,
' deliveries, cash receipts, non-cash receipts); otherwise it produces one combined invoice file.
' The Started flag, shared with StopWorking, makes a repeated call skip the work, and any
' exception inside the export is logged and ends in StopWorking.
Imports System.IO
Imports JalreTia
Imports JalreTia.Interfaces
Imports JalreTia.Managers
Imports System.Reflection
Public Class WarehouseProExportToTalviNo
    Inherits DeviceServer

    Public Const SERVER_TYPE_NAME As String = "WarehousePro Export To TalviNo"
    ''' <summary>
    ''' Set from the ServerEncoding setting through GlobalData.EncodingDictionary on each start; the
    ''' export files themselves are always opened with code page 1251, not with this encoding.
    ''' </summary>
    Private Shared defString As Text.Encoding
    ''' <summary>
    ''' Holds the single combined result in the non-alternative mode; it is public and is replaced
    ''' on every such run, so it keeps the last export's rows after StartWorking returns.
    ''' </summary>
    Public ds As New DataSet
    ''' <summary>
    ''' Configures the inherited DeviceServer flags. The ones set True include every setting
    ''' StartWorking reads: StartDate, EndDate, GlobalExchangeFolder and AlternativeUnload. The
    ''' server is also limited to the File interface and the Csv file type.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        _FileType = False
        _AutoStart = True
        _BaudRate = False
        _Clients = True
        _DataBits = False
        _Enabled = True
        _Interface = True
        _Parity = False
        _Permission = True
        _PortNumber = False
        _RequestInterval = False
        _ServerId = True
        _ServerName = True
        _ServerType = True
        _Started = True
        _StopBit = False
        _SupportedInterfaces = True
        _ECRSerialNumber = False
        _Liter = True
        _Partner = True
        _Object = False
        _RecordId = False
        _DecimalPlaces = False
        _ServerEncoding = False
        _ServerObject = False
        _ServerPartner = False
        _IPAddress = False
        _IPPort = False
        _Company = False
        _DatabasePath = False
        _DocumentType = False
        _StartDate = True
        _EndDate = True
        _GoodsGroup = False
        _GoodsGroupList = False
        _DocumentTypesList = False
        _GlobalExchangeFolder = True
        _AlternativeUnload = True
        LicenseRequired = True
        ExtendedLicenseRequired = True
        SupportedInterfaces = New List(Of JalreTia.Interfaces) From {JalreTia.Interfaces.File}
        SetCulture()
        ' WHProInit(True) is called here and again inside StartWorking, so each run re-initialises
        ' GlobalData.WHPro before querying.
        GlobalData.WHProInit(True)
        AssemblyVersion = Assembly.GetExecutingAssembly.GetName().ToString()

        FileTypes = New List(Of JalreTia.FileTypes) From {JalreTia.FileTypes.Csv}

    End Sub

    Public Overrides Sub StartWorking()
        ' These two 0/1 factors are inlined into every SQL amount formula as ABS(1 - factor), so
        ' exactly one of the two VAT terms survives. The defaults treat stored prices as net of
        ' VAT.
        Dim dblVatOut As Double = 0
        Dim dblPriceOut As Double = 1
        Dim intDataBaseType As Integer = GlobalData.WHPro.dbApp.DatabaseType
        Dim blnVatPrice As Boolean = GlobalData.WHPro.config.VatPrice
        ' Only database type 1 proceeds. For any other type the warning is shown and the method
        ' returns before the base start, the encoding lookup or any state change.
        If intDataBaseType <> 1 Then
            MsgBox("Експорта се поддържа само за база от данни тип: MSDE,MS Sql Server!", MsgBoxStyle.Exclamation, "Внимание")
            Exit Sub
        End If
        MyBase.StartWorking()
        ' This lookup sits outside the Try, so a ServerEncoding missing from the dictionary, or an
        ' unknown encoding, propagates to the caller instead of being logged.
        defString = Text.Encoding.GetEncoding(GlobalData.EncodingDictionary.Item(ServerEncoding))

        Try
            ' Guards against re-entry: if Started is already True, nothing is queried or written.
            ' StopWorking clears the flag again at the end.
            If Not Started Then
                Started = True
                GlobalData.WHProInit(True)
                Logger.RegisterMessage(Me, "Started")
                Me.ServerActiveState = JalreTia.ServerActiveState.DataProcessing

                ' With VatPrice the stored price already includes VAT. Example: PriceOut 12,
                ' VatOut 2, qtty 3. By default the amount with VAT is 3*(12+1*2)=42 and the amount
                ' without VAT is 3*(12-0*2)=36. With VatPrice it is 3*(12+0*2)=36 with VAT and
                ' 3*(12-1*2)=30 without.
                If blnVatPrice = True Then
                    dblVatOut = 1
                    dblPriceOut = 0
                End If

                Dim dsProd As New DataSet
                Dim dsDost As New DataSet
                Dim dsCash As New DataSet
                Dim dsNoCash As New DataSet
                ' Each name embeds today's date formatted by the current culture's short date
                ' pattern, so a second export on the same day overwrites the earlier files.
                Dim strExportFileProdName As String = GlobalExchangeFolder.ToString + "\ExportMSInvProd_" + Today.ToShortDateString + ".csv"
                Dim strExportFileDostName As String = GlobalExchangeFolder.ToString + "\ExportMSInvDost_" + Today.ToShortDateString + ".csv"
                Dim strExportFileCashName As String = GlobalExchangeFolder.ToString + "\ExportMSReceiptsSaleCash_" + Today.ToShortDateString + ".csv"
                Dim strExportFileNoCashName As String = GlobalExchangeFolder.ToString + "\ExportMSReceiptsSaleNoCash_" + Today.ToShortDateString + ".csv"

                ' Only assigned in the single-file branch; in alternative mode it stays empty and
                ' the final message lists the four names instead.
                Dim strExportFileName As String = ""

                ' Alternative mode splits the export into four per-good result sets. Each is
                ' grouped by good name and code and also by o.qtty, so lines with different
                ' quantities of the same good in one invoice come out as separate rows.
                If AlternativeUnload Then
                    ' Invoiced sales: documents of operation types 2, 16 and 27 joined to their
                    ' operations, goods and partners. PaymentType 1 becomes 'T' and anything else
                    ' 'P', and the date comes out as dd.mm.yyyy (style 104). Operations with sign
                    ' -1 count positive and all others are negated; for example, qtty 3 at price
                    ' 10 with sign 1 contributes -30 to the amount without VAT.
                    dsProd = GlobalData.WHPro.dbApp.ExecuteDataset("select d.invoicenumber,(case d.PaymentType when 1 then 'T' when 2 then 'P' else 'P' end)," & _
                                                                   "convert(nvarchar(10),d.invoicedate,104),0," & _
                                                                   "Sum(case o.sign when -1 " & _
                                                                   "then O.qtty*(o.PriceOut + (ABS(1 - " & dblVatOut & " )) *o.VatOut) else " & _
                                                                   "-1*O.qtty*(o.PriceOut + (ABS(1 - " & dblVatOut & " )) *o.VatOut) " & _
                                                                   "end) as [Сума с ДДС]," & _
                                                                   "Sum(case o.sign when -1 then O.qtty*(o.PriceOut - (ABS(1 - " & dblPriceOut & " )) *o.VatOut) " & _
                                                                   "else -1*O.qtty*(o.PriceOut - (ABS(1 - " & dblPriceOut & " )) *o.VatOut) " & _
                                                                   "end) as [Сума без ДДС]," & _
                                                                   "Sum(case o.sign when -1 then o.VatOut*o.Qtty else " & _
                                                                   "-1*o.VatOut*o.Qtty end) as [ДДС],Sum(case o.sign when -1 then o.qtty else " & _
                                                                   "-1*o.qtty end) as qtty,0,g.name,g.code,p.company,p.taxno " & _
                                                                   "from documents d  left join Operations o on d.Acct=o.acct and " & _
                                                                   "d.OperType=o.OperType left join goods g on o.goodid=g.id left join Partners p " & _
                                                                   "on o.PartnerID=p.id where d.OperType in (2,16,27) and d.InvoiceDate>='" & _
                                                                   StartDate.ToString("yyyy-MM-dd") & "' and d.InvoiceDate<='" & _
                                                                   EndDate.ToString("yyyy-MM-dd") _
                                                                   & "' group by g.name,g.code,o.qtty,d.invoicenumber,d.paymenttype," & _
                                                                   "d.InvoiceDate,p.Company,p.taxno")
                    ' Deliveries: operation types 1 and 38, using the incoming price and VAT
                    ' columns. The sign rule is reversed compared with sales: sign -1 rows are
                    ' negated and the others stay positive.
                    dsDost = GlobalData.WHPro.dbApp.ExecuteDataset("select d.invoicenumber,(case d.PaymentType when 1 then 'T' when 2 then 'P' else 'P' end)," & _
                                                                  "convert(nvarchar(10),d.invoicedate,104),0," & _
                                                                  "Sum(case o.sign when -1 " & _
                                                                  "then -1*O.qtty*(o.PriceIn + (ABS(1 - " & dblVatOut & " )) *o.VatIN) else " & _
                                                                  "O.qtty*(o.PriceIN + (ABS(1 - " & dblVatOut & " )) *o.VatIN) " & _
                                                                  "end) as [Сума с ДДС]," & _
                                                                  "Sum(case o.sign when -1 then -1*O.qtty*(o.PriceIN - (ABS(1 - " & dblPriceOut & " )) *o.VatIN) " & _
                                                                  "else O.qtty*(o.PriceIN - (ABS(1 - " & dblPriceOut & " )) *o.VatIN) " & _
                                                                  "end) as [Сума без ДДС]," & _
                                                                  "Sum(case o.sign when -1 then -1*o.VatIN*o.Qtty else " & _
                                                                  "o.VatIN*o.Qtty end) as [ДДС],Sum(case o.sign when -1 then -1*o.qtty else " & _
                                                                  "o.qtty end) as qtty,0,g.name,g.code,p.company,p.taxno " & _
                                                                  "from documents d  left join Operations o on d.Acct=o.acct and " & _
                                                                  "d.OperType=o.OperType left join goods g on o.goodid=g.id left join Partners p " & _
                                                                  "on o.PartnerID=p.id where d.OperType in (1,38) and d.InvoiceDate>='" & _
                                                                  StartDate.ToString("yyyy-MM-dd") & "' and d.InvoiceDate<='" & _
                                                                  EndDate.ToString("yyyy-MM-dd") _
                                                                  & "' group by g.name,g.code,o.qtty,d.invoicenumber,d.paymenttype," & _
                                                                  "d.InvoiceDate,p.Company,p.taxno")
                    ' Cash receipts: sales operations (types 2, 16, 27) whose account has no
                    ' document, matched to a payment row with mode -1 and type 1. The first column
                    ' is '000100000' followed by the EndDate month, which SQL reads as a number.
                    ' March gives (03), cast to '3', so the value is 0001000003; December gives
                    ' 00010000012. The date column is EndDate, and the partner name and tax number
                    ' are fixed literals.
                    dsCash = GlobalData.WHPro.dbApp.ExecuteDataset("select '000100000'+cast((" & EndDate.ToString("MM") & ") as nvarchar),(case pp.Type when 1 then 'T' when 2 then 'P' else 'P' end)," & _
                                                                   "'" & EndDate.ToString("dd.MM.yyyy") & "',0," & _
                                                                   "Sum(case o.sign when -1 " & _
                                                                   "then O.qtty*(o.PriceOut + (ABS(1 - " & dblVatOut & " )) *o.VatOut) else " & _
                                                                   "-1*O.qtty*(o.PriceOut + (ABS(1 - " & dblVatOut & " )) *o.VatOut) " & _
                                                                   "end) as [Сума с ДДС]," & _
                                                                   "Sum(case o.sign when -1 then O.qtty*(o.PriceOut - (ABS(1 - " & dblPriceOut & " )) *o.VatOut) " & _
                                                                   "else -1*O.qtty*(o.PriceOut - (ABS(1 - " & dblPriceOut & " )) *o.VatOut) " & _
                                                                   "end) as [Сума без ДДС]," & _
                                                                   "Sum(case o.sign when -1 then o.VatOut*o.Qtty else " & _
                                                                   "-1*o.VatOut*o.Qtty end) as [ДДС],Sum(case o.sign when -1 then o.qtty else " & _
                                                                   "-1*o.qtty end) as qtty,0,g.name,g.code,'Клиент в брой','999999991' " & _
                                                                   "from Operations o left join payments pp on (o.acct=pp.acct and " & _
                                                                   "o.opertype=pp.opertype and pp.mode=-1) left join goods g on o.goodid=g.id " & _
                                                                   "where pp.type=1 and o.OperType in (2,16,27) and o.Date>='" & _
                                                                   StartDate.ToString("yyyy-MM-dd") & "' and o.Date<='" & _
                                                                   EndDate.ToString("yyyy-MM-dd") _
                                                                   & "' and o.acct not in (select acct from documents) " & _
                                                                   "group by g.name,g.code,o.qtty,o.Date,pp.type")
                    ' Same as the cash query but for payment types other than 1, with prefix
                    ' '000200000' and its own literal partner fields. Because pp.type is tested in
                    ' WHERE, operations with no matching payment row are left out of both receipt
                    ' files.
                    dsNoCash = GlobalData.WHPro.dbApp.ExecuteDataset("select '000200000'+cast((" & EndDate.ToString("MM") & ") as nvarchar),(case pp.Type when 1 then 'T' when 2 then 'P' else 'P' end)," & _
                                                                   "'" & EndDate.ToString("dd.MM.yyyy") & "',0," & _
                                                                   "Sum(case o.sign when -1 " & _
                                                                   "then O.qtty*(o.PriceOut + (ABS(1 - " & dblVatOut & " )) *o.VatOut) else " & _
                                                                   "-1*O.qtty*(o.PriceOut + (ABS(1 - " & dblVatOut & " )) *o.VatOut) " & _
                                                                   "end) as [Сума с ДДС]," & _
                                                                   "Sum(case o.sign when -1 then O.qtty*(o.PriceOut - (ABS(1 - " & dblPriceOut & " )) *o.VatOut) " & _
                                                                   "else -1*O.qtty*(o.PriceOut - (ABS(1 - " & dblPriceOut & " )) *o.VatOut) " & _
                                                                   "end) as [Сума без ДДС]," & _
                                                                   "Sum(case o.sign when -1 then o.VatOut*o.Qtty else " & _
                                                                   "-1*o.VatOut*o.Qtty end) as [ДДС],Sum(case o.sign when -1 then o.qtty else " & _
                                                                   "-1*o.qtty end) as qtty,0,g.name,g.code,'Свободни продажби с карта','999999995' " & _
                                                                   "from Operations o left join payments pp on (o.acct=pp.acct and " & _
                                                                   "o.opertype=pp.opertype and pp.mode=-1) left join goods g on o.goodid=g.id " & _
                                                                   "where pp.type<>1 and o.OperType in (2,16,27) and o.Date>='" & _
                                                                   StartDate.ToString("yyyy-MM-dd") & "' and o.Date<='" & _
                                                                   EndDate.ToString("yyyy-MM-dd") _
                                                                   & "' and o.acct not in (select acct from documents) " & _
                                                                   "group by g.name,g.code,o.qtty,o.Date,pp.type")
                    ' Each value is written via ToString (current culture) followed by ';',
                    ' including after the last column, and each row ends with CRLF. False means an
                    ' existing file is overwritten rather than appended.
                    Dim objStreamWriterProd As New StreamWriter(strExportFileProdName, False, System.Text.Encoding.GetEncoding(1251))
                    For Each r As DataRow In dsProd.Tables(0).Rows
                        For Each c As DataColumn In dsProd.Tables(0).Columns
                            ' The PT branch converts a numeric payment type to T/P. None of these
                            ' four queries names a column PT, because their SQL already emits the
                            ' letters, so every value takes the plain branch here.
                            If c.Caption = "PT" Then
                                If r(c) = 1 Then objStreamWriterProd.Write("T;")
                                If r(c) <> 1 Then objStreamWriterProd.Write("P;")
                            Else
                                objStreamWriterProd.Write(r(c).ToString & ";")
                            End If
                        Next
                        objStreamWriterProd.Write(vbCrLf)
                    Next
                    objStreamWriterProd.Close()

                    ' Same row format as the sales file, applied to the delivery result set.
                    Dim objStreamWriterDost As New StreamWriter(strExportFileDostName, False, System.Text.Encoding.GetEncoding(1251))
                    For Each r As DataRow In dsDost.Tables(0).Rows
                        For Each c As DataColumn In dsDost.Tables(0).Columns
                            If c.Caption = "PT" Then
                                If r(c) = 1 Then objStreamWriterDost.Write("T;")
                                If r(c) <> 1 Then objStreamWriterDost.Write("P;")
                            Else
                                objStreamWriterDost.Write(r(c).ToString & ";")
                            End If
                        Next
                        objStreamWriterDost.Write(vbCrLf)
                    Next
                    objStreamWriterDost.Close()

                    ' Same row format, applied to the cash receipts result set.
                    Dim objStreamWriterCash As New StreamWriter(strExportFileCashName, False, System.Text.Encoding.GetEncoding(1251))
                    For Each r As DataRow In dsCash.Tables(0).Rows
                        For Each c As DataColumn In dsCash.Tables(0).Columns
                            If c.Caption = "PT" Then
                                If r(c) = 1 Then objStreamWriterCash.Write("T;")
                                If r(c) <> 1 Then objStreamWriterCash.Write("P;")
                            Else
                                objStreamWriterCash.Write(r(c).ToString & ";")
                            End If
                        Next
                        objStreamWriterCash.Write(vbCrLf)
                    Next
                    objStreamWriterCash.Close()

                    ' Same row format, applied to the non-cash receipts result set.
                    Dim objStreamWriterNoCash As New StreamWriter(strExportFileNoCashName, False, System.Text.Encoding.GetEncoding(1251))
                    For Each r As DataRow In dsNoCash.Tables(0).Rows
                        For Each c As DataColumn In dsNoCash.Tables(0).Columns
                            If c.Caption = "PT" Then
                                If r(c) = 1 Then objStreamWriterNoCash.Write("T;")
                                If r(c) <> 1 Then objStreamWriterNoCash.Write("P;")
                            Else
                                objStreamWriterNoCash.Write(r(c).ToString & ";")
                            End If
                        Next
                        objStreamWriterNoCash.Write(vbCrLf)
                    Next
                    objStreamWriterNoCash.Close()


                Else
                    ' This query keeps PaymentType as a numeric column named PT, which the writer
                    ' below turns into T or P. It builds the date with format() and nested
                    ' parenthesised joins rather than convert, and it has no sign handling.
                    If intDataBaseType = 0 Then
                        ds = GlobalData.WHPro.dbApp.ExecuteDataset("select d.invoicenumber,d.PaymentType as [PT],format(d.invoicedate,""dd.mm.yyyy""),0," & _
                                                                   "Sum(O.qtty*(o.PriceOut + ((1 - " & dblVatOut & " )) *o.VatOut))," & _
                                                                   "Sum(O.qtty*(o.PriceOut - ((1 - " & dblPriceOut & " )) *o.VatOut))," & _
                                                                   "Sum(o.VatOut*o.Qtty),0,0,0,0,p.company,p.taxno " & _
                                                                   "from ((documents d left join Operations o on d.Acct=o.acct and " & _
                                                                   "d.OperType=o.OperType) left join Partners p " & _
                                                                   "on o.PartnerID=p.id) where (d.OperType=2 or d.OperType=16 or " & _
                                                                   "d.opertype=26 or d.opertype=27) and d.InvoiceDate>='" & _
                                                                   StartDate.ToString("yyyy-MM-dd") & "' and d.InvoiceDate<='" & _
                                                                   EndDate.ToString("yyyy-MM-dd") _
                                                                   & "' group by d.invoicenumber,d.paymenttype," & _
                                                                   "d.InvoiceDate,p.Company,p.taxno")
                    End If
                    ' One row per invoice, payment type, date, partner and operation type, across
                    ' types 2, 16, 26 and 27. Rows with sign -1 use outgoing price and VAT; all
                    ' others use incoming price and VAT, both added unsigned. d.opertype is
                    ' selected only so the loop below can find type 27 rows.
                    If intDataBaseType = 1 Then
                        ds = GlobalData.WHPro.dbApp.ExecuteDataset("select d.invoicenumber,(case d.PaymentType when 1 then 'T' when 2 then 'P' else 'P' end)," & _
                                                                   "convert(nvarchar(10),d.invoicedate,104),0," & _
                                                                   "Sum(case o.sign when -1 then O.qtty*(o.PriceOut + (ABS(1 - " & dblVatOut & " )) *o.VatOut) " & _
                                                                   "else O.qtty*(o.PriceIN + (ABS(1 - " & dblVatOut & " )) *o.VatIN) " & _
                                                                   "end) as [Сума с ДДС]," & _
                                                                   "Sum(case o.sign when -1 then O.qtty*(o.PriceOut - (ABS(1 - " & dblPriceOut & " )) *o.VatOut) " & _
                                                                   "else O.qtty*(o.PriceIN - (ABS(1 - " & dblPriceOut & " )) *o.VatIN) " & _
                                                                   "end) as [Сума без ДДС]," & _
                                                                   "Sum(case o.sign when -1 then o.VatOut*o.Qtty else " & _
                                                                   "o.VatIN*o.Qtty end) as [ДДС],0,0,0,0,p.company,p.taxno,d.opertype as Opertype " & _
                                                                   "from documents d  left join Operations o on d.Acct=o.acct and " & _
                                                                   "d.OperType=o.OperType left join Partners p on o.PartnerID=p.id where d.OperType in (2,16,26,27) and " & _
                                                                   "d.InvoiceDate>='" & StartDate.ToString("yyyy-MM-dd") & "' and d.InvoiceDate<='" & _
                                                                   EndDate.ToString("yyyy-MM-dd") _
                                                                   & "' group by d.invoicenumber,d.paymenttype," & _
                                                                   "d.InvoiceDate,p.Company,p.taxno,d.opertype")
                    End If
                    ' Flips the sign of all three amount columns on operation type 27 rows, found
                    ' by the SQL aliases. For example, a row with 120 with VAT, 100 without and 20
                    ' VAT is written as -120, -100, -20.
                    For i As Integer = 0 To ds.Tables(0).Rows.Count - 1
                        If ds.Tables(0).Rows(i).Item("Opertype") = 27 Then
                            ds.Tables(0).Rows(i).Item("Сума с ДДС") = ds.Tables(0).Rows(i).Item("Сума с ДДС") * (-1)
                            ds.Tables(0).Rows(i).Item("Сума без ДДС") = ds.Tables(0).Rows(i).Item("Сума без ДДС") * (-1)
                            ds.Tables(0).Rows(i).Item("ДДС") = ds.Tables(0).Rows(i).Item("ДДС") * (-1)
                        End If
                    Next
                    ' The operation type is removed after the sign pass so it is not written as an
                    ' extra CSV column.
                    ds.Tables(0).Columns.Remove("Opertype")
                    strExportFileName = GlobalExchangeFolder.ToString + "\ExportMS_" + Today.ToShortDateString + ".csv"

                    ' Writes the combined rows with the same ';'-terminated, CRLF-separated
                    ' format, in code page 1251, overwriting any file of the same name.
                    Dim objStreamWriter As New StreamWriter(strExportFileName, False, System.Text.Encoding.GetEncoding(1251))
                    For Each r As DataRow In ds.Tables(0).Rows
                        For Each c As DataColumn In ds.Tables(0).Columns
                            If c.Caption = "PT" Then
                                If r(c) = 1 Then objStreamWriter.Write("T;")
                                If r(c) <> 1 Then objStreamWriter.Write("P;")
                            Else
                                objStreamWriter.Write(r(c).ToString & ";")
                            End If
                        Next
                        objStreamWriter.Write(vbCrLf)
                    Next
                    objStreamWriter.Close()
                End If

                ' The state goes back to Idle before StopWorking, which then sets it to Stopped
                ' and clears Started. The success message appears only after the server has
                ' stopped.
                Me.ServerActiveState = JalreTia.ServerActiveState.Idle
                StopWorking()
                If AlternativeUnload Then
                    MsgBox("Успешен експорт.Генерирани файлове:" & vbCrLf &
                           strExportFileProdName & vbCrLf &
                           strExportFileDostName & vbCrLf &
                           strExportFileCashName & vbCrLf &
                           strExportFileNoCashName, vbInformation, "Информация")
                Else
                    MsgBox("Успешен експорт в файл: " & strExportFileName, vbInformation, "Информация")
                End If
            End If
        Catch ex As Exception
            ' Any failure in the queries or file writing is logged and the server is stopped, so
            ' Started does not stay True. No success message is shown, and files already written
            ' remain in place.
            Logger.RegisterMessage(Me, ex)
            StopWorking()
        End Try
        ' Runs after both the success and the failure paths.
        GC.Collect()
    End Sub
    ''' <summary>
    ''' Does nothing unless Started is True, so calling it twice (as StartWorking's catch path may
    ''' after a partial run) stops the base server and logs "Stopped" only once.
    ''' </summary>
    Public Overrides Sub StopWorking()
        Try
            If Started Then
                Started = False
                GC.Collect()
                MyBase.StopWorking()
                Logger.RegisterMessage(Me, "Stopped")
                Me.ServerActiveState = JalreTia.ServerActiveState.Stopped
            End If
        Catch ex As Exception
            ' Rethrows with the original stack trace, so failures from the base StopWorking reach
            ' the caller unchanged.
            Throw
        End Try
        GC.Collect()
    End Sub
    ''' <summary>
    ''' Returns the constant display name rather than the configured server name.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return SERVER_TYPE_NAME
    End Function
End Class
