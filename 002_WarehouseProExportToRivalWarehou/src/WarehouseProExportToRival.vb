' Exports invoice and operation totals for operation types 2, 16, 26 and 27 in a date range from
' the shared warehouse database into a caret-separated text file in the exchange folder, and then
' stops itself. The constructor flags which base settings apply and sets up the shared data.
' StartWorking checks the database type and picks a query built for that database's SQL syntax.
' When AlternativeUnload is set, a second query takes the payment type from the payments table. It
' then writes every result row to the file and stops the server through StopWorking. Both methods
' share the Started flag: StartWorking sets it before exporting, and StopWorking only acts while
' it is True.
Imports System.IO
Imports System.Text
Imports JalreTia
Imports JalreTia.Managers
Imports JalreTia.DeviceServer

''' <summary>
''' A device server that runs a single export per start rather than talking to a device; it supports
''' only the Serial interface and only the TXT file type.
''' </summary>
Public Class WarehouseProExportToRival
    Inherits JalreTia.DeviceServer

    ''' <summary>
    ''' Display name returned by ToString.
    ''' </summary>
    Public Const SERVER_TYPE_NAME As String = "WarehousePro Export To Rival"
    ''' <summary>
    ''' Shared by all instances; StartWorking assigns it from the configured server encoding each
    ''' time the export passes the database check.
    ''' </summary>
    Private Shared defString As System.Text.Encoding
    ''' <summary>
    ''' StopWorking stops this timer on every stop that finds Started set.
    ''' </summary>
    Private WithEvents myTimer As New System.Timers.Timer

    ''' <summary>
    ''' Flags the base settings and loads the shared data, so settings and database are ready before
    ''' StartWorking runs.
    ''' </summary>
    Sub New()
        MyBase.New()


        ' Each flag marks one base setting True or False. StartWorking reads the date range,
        ' exchange folder, object and alternative unload settings, and all of these are flagged
        ' True here.
        _FileType = True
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
        _Object = True
        _RecordId = False
        _DecimalPlaces = False
        _ServerEncoding = False
        _ServerObject = True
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

        ' The only interface offered is Serial.
        Me.SupportedInterfaces = New List(Of Interfaces)(New Interfaces() {Interfaces.Serial})

        ' Culture is set before the shared data is loaded.
        MyBase.SetCulture()
        GlobalData.WHProInit(True)

        ' Full assembly name and version, taken from the running assembly.
        Me.AssemblyVersion = System.Reflection.Assembly.GetExecutingAssembly.GetName.ToString
        Me.FileTypes = New List(Of JalreTia.FileTypes)(New JalreTia.FileTypes() {JalreTia.FileTypes.TXT})

    End Sub
    REM SERVICE_CODE_START
    Public ds As New DataSet
    Public ds1 As New DataSet

#Region "StartWorking"
    ''' <summary>
    ''' Runs the whole export in one call. It validates the database type, starts the base server,
    ''' runs one query into ds, writes ds to a file and stops again. If Started is already True when
    ''' the Try block is reached, nothing is queried or written.
    ''' </summary>
    Public Overloads Overrides Sub StartWorking()
        Dim Procent As Double = 0
        ' Feeds the SQL term ABS(1 - VatPrice)*VatOut. With 1 the term is 0 and the amount is
        ' qtty*PriceOut. With 0 the term is VatOut, so VAT is taken off each unit price.
        Dim VatPrice As Double = 1
        Dim DatabaseType = CInt(GlobalData.WHPro.dbApp.DatabaseType)
        ' When this VAT setting is True, VatPrice is switched to 0 below. Amounts then become net
        ' of VAT: qtty 2, PriceOut 12, VatOut 2 gives 2*(12-2)=20 instead of 24.
        Dim VATSetting = GlobalData.WHPro.config.VATPrice
        ' Only database types 0 (Access syntax below), 1 and 2 (SQL Server syntax) go on. The
        ' check comes before MyBase.StartWorking, so a rejected database never starts the base
        ' server.
        If DatabaseType > 2 Then
            MsgBox("Експорта се поддържа само за база от данни тип: Access,MSDE,MS Sql Server." + vbCrLf + "За повече информация се свържете с office@vendor.example", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Внимание")
            ServerActiveState = ServerActiveState.Stopped
            StopWorking()
            Exit Sub
        End If
        MyBase.StartWorking()
        defString = Encoding.GetEncoding(GlobalData.EncodingDictionary(Me.ServerEncoding))

        Try
            If Not Me.Started Then
                Me.Started = True
                GlobalData.WHProInit(True)
                Logger.RegisterMessage(Me, "Started")
                ServerActiveState = ServerActiveState.Working
                ' Changes only the numbers spliced into the query text; the query shape stays the
                ' same.
                If VATSetting = True Then
                    Procent = 1
                    VatPrice = 0
                End If
                ' Access syntax. The first half reads invoiced documents: type 2 or 16 becomes 1,
                ' 26 becomes 2, 27 becomes 3, and PaymentType 1 becomes 1 while 2 to 4 become 2.
                ' The second half takes operations whose Acct has no document and marks them type
                ' 4, payment 1, with Acct as the number. Both halves give ten columns: type,
                ' payment, number, date as yyyymmdd, amount, VAT, then four partner fields.
                If DatabaseType = 0 Then
                    ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT switch(d.opertype=2,""1"",d.opertype=16,""1"",d.opertype=26,""2"",d.opertype=27,""3""),choose([d.PaymentType],""1"",""2"",""2"",""2""),d.InvoiceNumber,format(d.invoicedate,""yyyymmdd""),sum(case d.opertype when 27 then o.qtty*(o.PriceOut - (ABS(1 - " & VatPrice & ")) *o.VatOut)*-1 else O.qtty*(o.PriceOut - (ABS(1 - " & VatPrice & ")) *o.VatOut) end),sum(case d.opertype when 27 then o.VatOut*o.Qtty*-1 else o.VatOut*o.Qtty end),p.Bulstat,p.TaxNo,p.Company,p.City" & _
                                                       " FROM (((Documents d left join Operations o on d.Acct=o.Acct) left join Partners p on o.PartnerID=p.id) left join Objects ob on o.ObjectID=ob.id) " & _
                                                       " where d.OperType in (2,16,26,27) and d.OperType=o.opertype and d.InvoiceDate>='" + StartDate.ToString("yyyy-MM-dd") + "' and d.InvoiceDate<='" + EndDate.ToString("yyyy-MM-dd") + "' AND ob.Name LIKE '" & ServerObject.ToString.Replace("'", "''") & "%'" & _
                                                       " group by d.opertype,d.PaymentType,d.InvoiceNumber,d.InvoiceDate,p.Bulstat,p.TaxNo,p.Company,p.city" & _
                                                       " union all " & _
                                                       "select 4,1,o.acct,format(o.date,""yyyymmdd"") ,sum(case o.opertype when 27 then O.qtty*(o.PriceOut - (ABS(1 - " & VatPrice & " )) *o.VatOut)*-1 else O.qtty*(o.PriceOut - (ABS(1 - " & VatPrice & " )) *o.VatOut) end) , " & _
                                                       "sum(case o.opertype when 27 then o.VatOut*o.Qtty*-1 else o.VatOut*o.Qtty end),p.bulstat,p.taxno,p.company,p.city " & _
                                                       "from ((Operations o left join partners p on o.PartnerID=p.ID) left join Objects ob on o.ObjectID=ob.id) where o.Acct not in (select Acct from Documents) and o.OperType in (2,16,26,27) and o.Date>='" + StartDate.ToString("yyyy-MM-dd") + "' and o.Date<='" + EndDate.ToString("yyyy-MM-dd") + "' AND ob.Name LIKE '" & ServerObject.ToString.Replace("'", "''") & "%' group by o.opertype,o.acct,o.date,p.Bulstat,p.TaxNo,p.Company,p.city,ob.name")
                End If
                ' SQL Server syntax. Because the WHERE clause keeps only types 2, 16, 26 and 27,
                ' exactly one of the four summed CASE terms is non-zero, giving the same 1/1/2/3
                ' mapping as the Access switch. Any PaymentType other than 1 becomes 2.
                If DatabaseType = 1 Then
                    ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT (case d.opertype when 2 then 1 else 0 end) + (case d.opertype when 16 then 1 else 0 end) + (case d.opertype when 27 then 3 else 0 end) + (case d.opertype when 26 then 2 else 0 end),(case d.PaymentType when 1 then 1 when 2 then 2 when 3 then 2 else 2 end),d.InvoiceNumber,convert(nvarchar(8),d.invoicedate,112),sum(case d.opertype when 27 then o.qtty*(o.PriceOut - (ABS(1 - " & VatPrice & ")) *o.VatOut)*-1 else O.qtty*(o.PriceOut - (ABS(1 - " & VatPrice & ")) *o.VatOut) end),sum(case d.opertype when 27 then o.VatOut*o.Qtty*-1 else o.VatOut*o.Qtty end),p.Bulstat,p.TaxNo,p.Company,p.City" & _
                                                       " FROM (((Documents d left join Operations o on d.Acct=o.Acct) left join Partners p on o.PartnerID=p.id) left join Objects ob on o.ObjectID=ob.id) " & _
                                                       " where d.OperType in (2,16,26,27) and d.OperType=o.opertype and d.InvoiceDate>='" + StartDate.ToString("yyyy-MM-dd") + "' and d.InvoiceDate<='" + EndDate.ToString("yyyy-MM-dd") + "' AND ob.Name LIKE '" & ServerObject.ToString.Replace("'", "''") & "%'" & _
                                                       " group by d.opertype,d.PaymentType,d.InvoiceNumber,d.InvoiceDate,p.Bulstat,p.TaxNo,p.Company,p.city" & _
                                                       " union all " & _
                                                       " select 4,1,o.acct,convert(nvarchar(8),o.date,112),sum(case o.opertype when 27 then O.qtty*(o.PriceOut - (ABS(1 - " & VatPrice & " )) *o.VatOut)*-1 else O.qtty*(o.PriceOut - (ABS(1 - " & VatPrice & " )) *o.VatOut) end) , " & _
                                                       "sum(case o.opertype when 27 then o.VatOut*o.Qtty*-1 else o.VatOut*o.Qtty end),p.bulstat,p.taxno,p.company,p.city " & _
                                                       "from ((Operations o left join partners p on o.PartnerID=p.ID) left join Objects ob on o.ObjectID=ob.id) where o.Acct not in (select Acct from Documents) and o.OperType in (2,16,26,27) and o.Date>='" + StartDate.ToString("yyyy-MM-dd") + "' and o.Date<='" + EndDate.ToString("yyyy-MM-dd") + "' AND ob.Name LIKE '" & ServerObject.ToString.Replace("'", "''") & "%' group by o.opertype,o.acct,o.date,p.Bulstat,p.TaxNo,p.Company,p.city,ob.name")
                End If
                ' Same query text as type 1.
                If DatabaseType = 2 Then
                    ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT (case d.opertype when 2 then 1 else 0 end) + (case d.opertype when 16 then 1 else 0 end) + (case d.opertype when 27 then 3 else 0 end) + (case d.opertype when 26 then 2 else 0 end),(case d.PaymentType when 1 then 1 when 2 then 2 when 3 then 2 else 2 end),d.InvoiceNumber,convert(nvarchar(8),d.invoicedate,112),sum(case d.opertype when 27 then o.qtty*(o.PriceOut - (ABS(1 - " & VatPrice & ")) *o.VatOut)*-1 else O.qtty*(o.PriceOut - (ABS(1 - " & VatPrice & ")) *o.VatOut) end),sum(case d.opertype when 27 then o.VatOut*o.Qtty*-1 else o.VatOut*o.Qtty end),p.Bulstat,p.TaxNo,p.Company,p.City" & _
                                                       " FROM (((Documents d left join Operations o on d.Acct=o.Acct) left join Partners p on o.PartnerID=p.id) left join Objects ob on o.ObjectID=ob.id) " & _
                                                        " where d.OperType in (2,16,26,27) and d.OperType=o.opertype and d.InvoiceDate>='" + StartDate.ToString("yyyy-MM-dd") + "' and d.InvoiceDate<='" + EndDate.ToString("yyyy-MM-dd") + "' AND ob.Name LIKE '" & ServerObject.ToString.Replace("'", "''") & "%'" & _
                                                       " group by d.opertype,d.PaymentType,d.InvoiceNumber,d.InvoiceDate,p.Bulstat,p.TaxNo,p.Company,p.city" & _
                                                                                   " union all " & _
                                                       " select 4,1,o.acct,convert(nvarchar(8),o.date,112),sum(case o.opertype when 27 then O.qtty*(o.PriceOut - (ABS(1 - " & VatPrice & " )) *o.VatOut)*-1 else O.qtty*(o.PriceOut - (ABS(1 - " & VatPrice & " )) *o.VatOut) end) , " & _
                                                       "sum(case o.opertype when 27 then o.VatOut*o.Qtty*-1 else o.VatOut*o.Qtty end),p.bulstat,p.taxno,p.company,p.city " & _
                                                       "from ((Operations o left join partners p on o.PartnerID=p.ID) left join Objects ob on o.ObjectID=ob.id) where o.Acct not in (select Acct from Documents) and o.OperType in (2,16,26,27) and o.Date>='" + StartDate.ToString("yyyy-MM-dd") + "' and o.Date<='" + EndDate.ToString("yyyy-MM-dd") + "' AND ob.Name LIKE '" & ServerObject.ToString.Replace("'", "''") & "%' group by o.opertype,o.acct,o.date,p.Bulstat,p.TaxNo,p.Company,p.city,ob.name")
                End If
                ' When set, this replaces the ds produced above. Both queries run, and only this
                ' result is written. Here PaymentType is passed through unmapped, and the type-4
                ' rows take their payment type from payments rows with mode 1 on the same Acct and
                ' operation type.
                If AlternativeUnload = True Then
                    If DatabaseType = 0 Then
                        ' A type-4 operation with no matching mode-1 payment still appears,
                        ' because of the left join, with an empty payment column. An operation
                        ' with several matching payment types yields one row per type, since
                        ' pp.type is in the GROUP BY.
                        ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT switch(d.opertype=2,""1"",d.opertype=16,""1"",d.opertype=26,""2"",d.opertype=27,""3""),d.PaymentType,d.InvoiceNumber,format(d.invoicedate,""yyyymmdd""),sum(case d.opertype when 27 then o.qtty*(o.PriceOut - (ABS(1 - " & VatPrice & ")) *o.VatOut)*-1 else O.qtty*(o.PriceOut - (ABS(1 - " & VatPrice & ")) *o.VatOut) end),sum(case d.opertype when 27 then o.VatOut*o.Qtty*-1 else o.VatOut*o.Qtty end),p.Bulstat,p.TaxNo,p.Company,p.City" & _
                                                                                   " FROM (((Documents d left join Operations o on d.Acct=o.Acct) left join Partners p on o.PartnerID=p.id) left join Objects ob on o.ObjectID=ob.id) " & _
                                                                                   " where d.OperType in (2,16,26,27) and d.OperType=o.opertype and d.InvoiceDate>='" + StartDate.ToString("yyyy-MM-dd") + "' and d.InvoiceDate<='" + EndDate.ToString("yyyy-MM-dd") + "' AND ob.Name LIKE '" & ServerObject.ToString.Replace("'", "''") & "%'" & _
                                                                                               " group by d.opertype,d.PaymentType,d.InvoiceNumber,d.InvoiceDate,p.Bulstat,p.TaxNo,p.Company,p.city" & _
                                                                                               " union all " & _
                                                                                               "select 4,pp.type,o.acct,format(o.date,""yyyymmdd"") ,sum(case o.opertype when 27 then O.qtty*(o.PriceOut - (ABS(1 - " & VatPrice & " )) *o.VatOut)*-1 else O.qtty*(o.PriceOut - (ABS(1 - " & VatPrice & " )) *o.VatOut) end) , " & _
                                                                                               "sum(case o.opertype when 27 then o.VatOut*o.Qtty*-1 else o.VatOut*o.Qtty end),p.bulstat,p.taxno,p.company,p.city " & _
                                                                                               "from (((Operations o left join partners p on o.PartnerID=p.ID) left join Objects ob on o.ObjectID=ob.id) left join payments pp on (o.acct=pp.acct and o.opertype=pp.opertype and pp.mode=1)) where o.Acct not in (select Acct from Documents) and o.OperType in (2,16,26,27) and o.Date>='" + StartDate.ToString("yyyy-MM-dd") + "' and o.Date<='" + EndDate.ToString("yyyy-MM-dd") + "' AND ob.Name LIKE '" & ServerObject.ToString.Replace("'", "''") & "%' group by o.opertype,o.acct,o.date,p.Bulstat,p.TaxNo,p.Company,p.city,ob.name,pp.type")
                    End If
                    ' SQL Server variant of the alternative query, with the same column order as
                    ' the Access one.
                    If DatabaseType = 1 Then
                        ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT (case d.opertype when 2 then 1 else 0 end) + (case d.opertype when 16 then 1 else 0 end) + (case d.opertype when 27 then 3 else 0 end) + (case d.opertype when 26 then 2 else 0 end),d.PaymentType,d.InvoiceNumber,convert(nvarchar(8),d.invoicedate,112),sum(case d.opertype when 27 then o.qtty*(o.PriceOut - (ABS(1 - " & VatPrice & ")) *o.VatOut)*-1 else O.qtty*(o.PriceOut - (ABS(1 - " & VatPrice & ")) *o.VatOut) end),sum(case d.opertype when 27 then o.VatOut*o.Qtty*-1 else o.VatOut*o.Qtty end),p.Bulstat,p.TaxNo,p.Company,p.City" & _
                                                                                   " FROM (((Documents d left join Operations o on d.Acct=o.Acct) left join Partners p on o.PartnerID=p.id) left join Objects ob on o.ObjectID=ob.id) " & _
                                                                                    " where d.OperType in (2,16,26,27) and d.OperType=o.opertype and d.InvoiceDate>='" + StartDate.ToString("yyyy-MM-dd") + "' and d.InvoiceDate<='" + EndDate.ToString("yyyy-MM-dd") + "' AND ob.Name LIKE '" & ServerObject.ToString.Replace("'", "''") & "%'" & _
                                                                                   " group by d.opertype,d.PaymentType,d.InvoiceNumber,d.InvoiceDate,p.Bulstat,p.TaxNo,p.Company,p.city" & _
                                                                                               " union all " & _
                                                                                               " select 4,pp.type,o.acct,convert(nvarchar(8),o.date,112),sum(case o.opertype when 27 then O.qtty*(o.PriceOut - (ABS(1 - " & VatPrice & " )) *o.VatOut)*-1 else O.qtty*(o.PriceOut - (ABS(1 - " & VatPrice & " )) *o.VatOut) end) , " & _
                                                                                               "sum(case o.opertype when 27 then o.VatOut*o.Qtty*-1 else o.VatOut*o.Qtty end),p.bulstat,p.taxno,p.company,p.city " & _
                                                                                               "from (((Operations o left join partners p on o.PartnerID=p.ID) left join Objects ob on o.ObjectID=ob.id) left join payments pp on (o.acct=pp.acct and o.opertype=pp.opertype and pp.mode=1)) where o.Acct not in (select Acct from Documents) and o.OperType in (2,16,26,27) and o.Date>='" + StartDate.ToString("yyyy-MM-dd") + "' and o.Date<='" + EndDate.ToString("yyyy-MM-dd") + "' AND ob.Name LIKE '" & ServerObject.ToString.Replace("'", "''") & "%' group by pp.type,o.opertype,o.acct,o.date,p.Bulstat,p.TaxNo,p.Company,p.city,ob.name")
                    End If
                    ' Identical to the type 1 alternative query.
                    If DatabaseType = 2 Then
                        ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT (case d.opertype when 2 then 1 else 0 end) + (case d.opertype when 16 then 1 else 0 end) + (case d.opertype when 27 then 3 else 0 end) + (case d.opertype when 26 then 2 else 0 end),d.PaymentType,d.InvoiceNumber,convert(nvarchar(8),d.invoicedate,112),sum(case d.opertype when 27 then o.qtty*(o.PriceOut - (ABS(1 - " & VatPrice & ")) *o.VatOut)*-1 else O.qtty*(o.PriceOut - (ABS(1 - " & VatPrice & ")) *o.VatOut) end),sum(case d.opertype when 27 then o.VatOut*o.Qtty*-1 else o.VatOut*o.Qtty end),p.Bulstat,p.TaxNo,p.Company,p.City" & _
                                                                                   " FROM (((Documents d left join Operations o on d.Acct=o.Acct) left join Partners p on o.PartnerID=p.id) left join Objects ob on o.ObjectID=ob.id) " & _
                                                                                    " where d.OperType in (2,16,26,27) and d.OperType=o.opertype and d.InvoiceDate>='" + StartDate.ToString("yyyy-MM-dd") + "' and d.InvoiceDate<='" + EndDate.ToString("yyyy-MM-dd") + "' AND ob.Name LIKE '" & ServerObject.ToString.Replace("'", "''") & "%'" & _
                                                                                   " group by d.opertype,d.PaymentType,d.InvoiceNumber,d.InvoiceDate,p.Bulstat,p.TaxNo,p.Company,p.city" & _
                                                                                                                                          " union all " & _
                                                                                               " select 4,pp.type,o.acct,convert(nvarchar(8),o.date,112),sum(case o.opertype when 27 then O.qtty*(o.PriceOut - (ABS(1 - " & VatPrice & " )) *o.VatOut)*-1 else O.qtty*(o.PriceOut - (ABS(1 - " & VatPrice & " )) *o.VatOut) end) , " & _
                                                                                               "sum(case o.opertype when 27 then o.VatOut*o.Qtty*-1 else o.VatOut*o.Qtty end),p.bulstat,p.taxno,p.company,p.city " & _
                                                                                               "from (((Operations o left join partners p on o.PartnerID=p.ID) left join Objects ob on o.ObjectID=ob.id) left join payments pp on (o.acct=pp.acct and o.opertype=pp.opertype and pp.mode=1)) where o.Acct not in (select Acct from Documents) and o.OperType in (2,16,26,27) and o.Date>='" + StartDate.ToString("yyyy-MM-dd") + "' and o.Date<='" + EndDate.ToString("yyyy-MM-dd") + "' AND ob.Name LIKE '" & ServerObject.ToString.Replace("'", "''") & "%' group by pp.type,o.opertype,o.acct,o.date,p.Bulstat,p.TaxNo,p.Company,p.city,ob.name")
                    End If
                End If
                ' One file per calendar day. Running again on the same day replaces that file,
                ' because the writer below opens with append set to False.
                Dim Path As String = GlobalExchangeFolder.ToString + "\ExportRival_" + Today.ToShortDateString & ".txt"
                ' Writes with the system default ANSI code page.
                Dim oWriteFile As New StreamWriter(Path, False, Encoding.Default)
                ' Only the first table is written. Each value is followed by a caret, so a row
                ' with values 1, 2 and 20 becomes "1^2^20^" and then CRLF. Null values print as
                ' empty text between carets.
                For Each row As DataRow In Me.ds.Tables(0).Rows
                    For Each c As DataColumn In Me.ds.Tables(0).Columns
                        oWriteFile.Write(row(c).ToString() + "^")
                    Next
                    ' Row separator, written after the trailing caret of the row.
                    oWriteFile.Write(vbCrLf)
                Next
                ' Closing flushes the file before the success message names it.
                oWriteFile.Close()
                ' The export is finished, so the server is marked stopped rather than left
                ' working.
                ServerActiveState = ServerActiveState.Stopped
                ' Started is still True here, so StopWorking runs the base stop and logs
                ' Stopped before the flag is cleared.
                StopWorking()
                ' StopWorking has already cleared the flag. Setting it here keeps the value False
                ' even if that call skipped its body.
                Me.Started = False
                ' Shown only after the file is closed, so the user can open the reported path
                ' right away.
                MsgBox("Успешен експорт в файл: " & Path, MsgBoxStyle.Information, "Информация")
            End If
        Catch ex As System.Exception
            ' Any failure, from the query, the file path or the writing, is logged here instead of
            ' being shown, and the server is stopped.
            Logger.RegisterMessage(Me, ex)
            ServerActiveState = ServerActiveState.Stopped
            ' Started is still True if the failure came after it was set, so StopWorking also
            ' stops the base server; the next line makes sure the flag ends False either way.
            StopWorking()
            Me.Started = False
        End Try
    End Sub
#End Region

#Region "StopWorking"
    ''' <summary>
    ''' Stops only when Started is True, so repeat calls and the calls made by StartWorking after an
    ''' export are harmless. The flag is cleared first, so a nested call finds nothing left to do.
    ''' </summary>
    Public Overloads Overrides Sub StopWorking()
        Try
            If Me.Started Then
                Me.Started = False
                ' The timer is stopped before the base server is stopped.
                myTimer.Stop()
                GC.Collect()
                ' The base stop runs after the local state is cleared, and "Stopped" is logged
                ' only once that stop returns without error.
                MyBase.StopWorking()
                Logger.RegisterMessage(Me, "Stopped")
                ServerActiveState = ServerActiveState.Stopped
            End If
        Catch ex As Exception

            ' Rethrows with the original stack. The caller gets the failure, and the collection
            ' after the Try block does not run in that case.
            Throw
        End Try

        ' Runs on every call that does not throw, including calls where Started was already False.
        GC.Collect()
    End Sub
#End Region

    ''' <summary>
    ''' Returns the display name constant, not the instance's own settings.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return WarehouseProExportToRival.SERVER_TYPE_NAME
    End Function
End Class
