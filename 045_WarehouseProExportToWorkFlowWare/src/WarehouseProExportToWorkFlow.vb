' Exports WarehousePro invoices and debit and credit notes for a date range into a tab-separated
' text file, and separately reports new orders of one partner on a timer. StartWorking checks the
' database type, fills ds with one summary row per document and ds1 with one row per document
' line, then writes each summary row followed by its lines. The export runs once per start while
' Started is False. It then sets the state to Idle and stops the base server. The timer handler
' reuses ds, so both paths share that field.
Imports Telbebex.CommonComponents
Imports Telbebex.Data
Imports System.Text
Imports JalreTia
Imports System.IO

Public Class WarehouseProExportToWorkFlow
    Inherits DeviceServer
    ''' <summary>
    ''' Returned by ToString, so this text is the server type's display name.
    ''' </summary>
    Public Const SERVER_TYPE_NAME As String = "WarehousePro Export To WorkFlow"
    ''' <summary>
    ''' Assigned in StartWorking from the configured ServerEncoding, whereas the export file itself
    ''' is always written in code page 1251.
    ''' </summary>
    Shared defString As System.Text.Encoding
    ''' <summary>
    ''' Its Elapsed event drives myTimer_Tick; StopWorking stops it.
    ''' </summary>
    Private WithEvents myTimer As New System.Timers.Timer
    ''' <summary>
    ''' Holds the per-document summary query result during export, and is overwritten by the order
    ''' query in myTimer_Tick.
    ''' </summary>
    Public ds As New System.Data.DataSet
    ''' <summary>
    ''' Holds the per-line query result and is matched against ds rows by invoice number.
    ''' </summary>
    Public ds1 As New System.Data.DataSet


#Region "Misc"

    ''' <summary>
    ''' Sets the inherited underscore flags, declares that a license and an extended license are
    ''' needed, restricts the server to the WareHousePro interface and TXT files, and initialises
    ''' GlobalData.WHPro here and again in StartWorking.
    ''' </summary>
    Public Sub New()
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

        ' Both license flags are set so the base class can check them.
        LicenseRequired = True
        ExtendedLicenseRequired = True

        Me.SupportedInterfaces = New List(Of Interfaces) From {Interfaces.WareHousePro}

        MyBase.SetCulture()

        ' Initialising here lets WHPro be used before StartWorking is ever called.
        GlobalData.WHProInit(True)

        AssemblyVersion = System.Reflection.Assembly.GetExecutingAssembly.GetName.ToString()

        FileTypes = New List(Of FileTypes) From {JalreTia.FileTypes.TXT}

    End Sub

    ''' <summary>
    ''' Reports operations of type 12 for the partner whose company matches ServerPartner, from the
    ''' last 10 days and without "Marked" in the note. It shows one message box per operation, then
    ''' appends "Marked" to their notes so later ticks skip them.
    ''' </summary>
    Private Sub myTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles myTimer.Elapsed
        Try

            Dim autsrch As Boolean = False
            ' ServerPartner is used as a LIKE pattern, so wildcards in it match several companies;
            ' doubling single quotes keeps the literal valid.
            ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT o.Acct,ob.name,p.company FROM Operations o left join [Objects] ob on o.ObjectID=ob.ID left join partners p on o.PartnerID=p.id where o.OperType=12 and p.Company like '" + ServerPartner.ToString.Replace("'", "''") + "' and date>=getdate()-10 and note not like '%Marked%'")
            For Each row As DataRow In ds.Tables(0).Rows()
                MsgBox("Получена нова заявка №" + CStr(row(0).ToString) + " от обект:" + CStr(row(1).ToString), MsgBoxStyle.Information, "Telbebex Warehouse Pro Received orders")
                ' Tracks whether any order was shown, so the UPDATE runs only when something was
                ' reported.
                autsrch = True
            Next
            If autsrch Then
                ' Unlike the SELECT, this has no 10-day filter, so it marks every unmarked type 12
                ' operation of the matching partners.
                GlobalData.WHPro.dbApp.ExecuteNonQuery("Update operations set operations.note=operations.note+'Marked' from operations left join partners on operations.partnerid=partners.id where operations.Opertype=12 and partners.company like '" + ServerPartner.ToString.Replace("'", "''") + "' and note not like '%Marked%'")
            End If

        Catch ex As Exception
            ' Rethrows unchanged, so any database error leaves the handler.
            Throw
        End Try
    End Sub

#End Region

#Region "Methods"
    ''' <summary>
    ''' Exports once per start. It aborts unless DatabaseType is 1. Otherwise it queries document
    ''' totals and document lines between StartDate and EndDate, writes them to the exchange folder,
    ''' and leaves the server Idle with the base server stopped.
    ''' </summary>
    Public Overrides Sub StartWorking()


        ' Multiplier for VAT subtracted from stored prices when computing net values; 0 means
        ' prices are treated as net.
        Dim vatIncluded As Double = 0
        ' Multiplier for VAT added to stored prices when computing gross values; 1 means VAT must
        ' be added.
        Dim vatExcluded As Double = 1


        ' Both queries use SQL Server syntax (getdate, convert style 104, ISNULL), so other
        ' database types stop the server instead of exporting.
        If GlobalData.WHPro.dbApp.DatabaseType <> 1 Then
            MsgBox("Експорта се поддържа само за база от данни тип: MSDE,MS Sql Server!.За повече информация се свържете с office@support.example", vbExclamation, "Внимание")
            Me.myTimer.Stop()
            GC.Collect()
            MyBase.StopWorking()
            Managers.Logger.RegisterMessage(Me, "Stopped")
            ServerActiveState = ServerActiveState.Stopped
        Else

            MyBase.StartWorking()
            ' Looks up the code page name for ServerEncoding; GlobalData.EncodingDictionary must
            ' contain that key or this throws.
            defString = System.Text.Encoding.GetEncoding(GlobalData.EncodingDictionary(ServerEncoding))

            Try
                ' The guard makes the export run only when Started is False; it sets Started to
                ' True and does not reset it afterwards.
                If Not Started Then
                    Started = True
                    GlobalData.WHProInit(True)
                    Managers.Logger.RegisterMessage(Me, "Started")
                    ServerActiveState = ServerActiveState.Working

                    ' With VATPrice set, stored prices already include VAT, so vatIncluded = 1
                    ' subtracts VAT to get the net value and vatExcluded = 0 adds nothing to the gross.
                    ' Otherwise prices are net and the multipliers swap. Example with qtty 3,
                    ' price 12, VAT 2: VAT-inclusive gives net 3*(12-2)=30 and gross 36. Net
                    ' pricing gives net 36 and gross 3*(12+2)=42.
                    If GlobalData.WHPro.config.VATPrice = True Then
                        vatIncluded = 1
                        vatExcluded = 0
                    End If

                    ' Returns one row per document, grouped by invoice number, date, partner,
                    ' operation type, payment and reason fields. Column order is invoice number,
                    ' literal 1 marking a header row, invoice number again, date as dd.mm.yyyy,
                    ' net, VAT and gross sums, partner data, then label columns. Types 1, 37 and
                    ' 38 use purchase prices and the others use sales prices. Types 27 and 37 are
                    ' negated in all three sums. Example: a type 27 document with net 50 is
                    ' written as -50.
                    ds = GlobalData.WHPro.dbApp.ExecuteDataset("select d.invoicenumber,1 as Oper,d.invoicenumber,convert(nvarchar(10),d.InvoiceDate,104) as invoicedate," _
                                                                + "(case d.opertype when 2 then round(SUM(o.qtty*(o.priceout-o.vatout*" + CStr(vatIncluded) + ")),2) " _
                                                                + "when 1 then round(SUM(o.qtty*(o.pricein-o.vatin*" + CStr(vatIncluded) + ")),2) " _
                                                                + " when 16 then round(SUM(o.qtty*(o.priceout-o.vatout*" + CStr(vatIncluded) + ")),2)" _
                                                                + " when 26 then round(SUM(o.qtty*(o.priceout-o.vatout*" + CStr(vatIncluded) + ")),2)" _
                                                                + " when 27 then round(SUM(o.qtty*(o.priceout-o.vatout*" + CStr(vatIncluded) + ")),2)*-1" _
                                                                + " when 37 then round(SUM(o.qtty*(o.pricein-o.vatin*" + CStr(vatIncluded) + ")),2)*-1" _
                                                                + " when 38 then round(SUM(o.qtty*(o.pricein-o.vatin*" + CStr(vatIncluded) + ")),2) " _
                                                                + " else 0 end) as sumabezdds," _
                                                                + "(case d.opertype" _
                                                                + " when 2 then round(SUM(o.qtty*o.Vatout),2)" _
                                                                + " when 1 then round(SUM(o.qtty*o.Vatin),2) " _
                                                                + " when 16 then round(SUM(o.qtty*o.Vatout),2)" _
                                                                + " when 26 then round(SUM(o.qtty*o.Vatout),2)" _
                                                                + " when 27 then round(SUM(o.qtty*o.Vatout),2)*-1" _
                                                                + " when 37 then round(SUM(o.qtty*o.Vatin),2)*-1" _
                                                                + " when 38 then round(SUM(o.qtty*o.Vatin),2) " _
                                                                + " else 0 end) as SumVat," _
                                                                + "(case d.opertype" _
                                                                + " when 2 then round(SUM(o.qtty*(o.priceout+o.vatout*" + CStr(vatExcluded) + ")),2)" _
                                                                + " when 1 then round(SUM(o.qtty*(o.pricein+o.vatin*" + CStr(vatExcluded) + ")),2) " _
                                                                + " when 16 then round(SUM(o.qtty*(o.priceout+o.vatout*" + CStr(vatExcluded) + ")),2)" _
                                                                + " when 26 then round(SUM(o.qtty*(o.priceout+o.vatout*" + CStr(vatExcluded) + ")),2)" _
                                                                + " when 27 then round(SUM(o.qtty*(o.priceout+o.vatout*" + CStr(vatExcluded) + ")),2)*-1" _
                                                                + " when 37 then round(SUM(o.qtty*(o.pricein+o.vatin*" + CStr(vatExcluded) + ")),2)*-1" _
                                                                + " when 38 then round(SUM(o.qtty*(o.pricein+o.vatin*" + CStr(vatExcluded) + ")),2) " _
                                                                + " else 0 end) as SumWithVat,p.company,p.bulstat,p.TaxNo," _
                                                                + "(case d.opertype" _
                                                                + " when 2 then 'ФАКТУРА'" _
                                                                + " when 1 then 'ФАКТУРА' " _
                                                                + " when 16 then 'ФАКТУРА'" _
                                                                + " when 26 then 'ДЕБИТНО ИЗВЕСТИЕ'" _
                                                                + " when 27 then 'КРЕДИТНО ИЗВЕСТИЕ'" _
                                                                + " when 37 then 'ДЕБИТНО ИЗВЕСТИЕ'" _
                                                                + " when 38 then 'КРЕДИТНО ИЗВЕСТИЕ' " _
                                                                + " else 'НЕПОЗНАТ' end) as [Типа на документа]," _
                                                                + "(case d.opertype" _
                                                                + " when 2 then 'ПР'" _
                                                                + " when 1 then 'П' " _
                                                                + " when 16 then 'ПР'" _
                                                                + " when 26 then 'ПР'" _
                                                                + " when 27 then 'ПР'" _
                                                                + " when 37 then 'П'" _
                                                                + " when 38 then 'П' " _
                                                                + " else 'НЕПОЗНАТ' end) as [Вид на документа]," _
                                                                + "(case d.paymenttype" _
                                                                + " when 1 then 'в брой'" _
                                                                + " when 2 then 'по сметка'" _
                                                                + " when 3 then 'по сметка'" _
                                                                + " when 4 then 'по сметка'" _
                                                                + " end) as [Вид на плащане]," _
                                                                + "d.ExternalInvoiceNumber as [Към ф-ра номер за КИ]," _
                                                                + "convert(nvarchar(10),ISNULL(d.ExternalInvoiceDate,''),104) as [Към ф-ра дата за КИ]," _
                                                                + "d.Reason," _
                                                                + "(case d.opertype" _
                                                                + " when 2 then 'ФАКТУРА'" _
                                                                + " when 1 then 'ФАКТУРА' " _
                                                                + " when 16 then 'ФАКТУРА'" _
                                                                + " when 26 then 'ДЕБИТНО ИЗВЕСТИЕ'" _
                                                                + " when 27 then 'КРЕДИТНО ИЗВЕСТИЕ'" _
                                                                + " when 37 then 'ДЕБИТНО ИЗВЕСТИЕ'" _
                                                                + " when 38 then 'КРЕДИТНО ИЗВЕСТИЕ' " _
                                                                + " else 'НЕПОЗНАТ' end) as [Име на документа]" _
                                                                + " from Operations o" _
                                                                + " left join Documents d on o.Acct=d.acct " _
                                                                + " left join Partners p on o.partnerid=p.id" _
                                                                + " where o.OperType=d.OperType and d.opertype in (1,2,16,26,27,37,38)" _
                                                                + " and d.InvoiceDate>='" + CStr(StartDate.ToString("yyyy.MM.dd")) + "'" _
                                                                + " and d.InvoiceDate<='" + CStr(EndDate.ToString("yyyy.MM.dd")) + "'" _
                                                                + " group by d.InvoiceNumber,d.InvoiceDate,p.Company,p.Bulstat,p.TaxNo,d.opertype,d.PaymentType,d.ExternalInvoiceDate,d.ExternalInvoiceNumber,d.reason" _
                                                                + " order by d.invoicenumber")

                    ' Returns document lines, with literal 2 marking a line row. The grouping
                    ' includes qtty and prices, so lines of the same good with equal quantity and
                    ' price merge into one row. Example with net pricing: two lines of qty 2 at
                    ' price 5 give one row with К-во 4 and Ст-ст 20, while the unit price stays 5.
                    ' Catalog1 "U" is kept and any other value becomes "M".
                    ds1 = GlobalData.WHPro.dbApp.ExecuteDataset("select d.invoicenumber,2 as oper,(case d.opertype" _
                                                                 + " when 2 then round(SUM(o.qtty*(o.priceout-o.vatout*" + CStr(vatIncluded) + ")),2)" _
                                                                 + " when 1 then round(SUM(o.qtty*(o.pricein-o.vatin*" + CStr(vatIncluded) + ")),2) " _
                                                                 + " when 16 then round(SUM(o.qtty*(o.priceout-o.vatout*" + CStr(vatIncluded) + ")),2)" _
                                                                 + " when 26 then round(SUM(o.qtty*(o.priceout-o.vatout*" + CStr(vatIncluded) + ")),2)" _
                                                                 + " when 27 then round(SUM(o.qtty*(o.priceout-o.vatout*" + CStr(vatIncluded) + ")),2)*-1" _
                                                                 + " when 37 then round(SUM(o.qtty*(o.pricein-o.vatin*" + CStr(vatIncluded) + ")),2)*-1" _
                                                                 + " when 38 then round(SUM(o.qtty*(o.pricein-o.vatin*" + CStr(vatIncluded) + ")),2) " _
                                                                 + " else 0 end) as [Ст-ст]," _
                                                                 + "g.name as [Наименование],g.Measure1 as [Мярка],(case g.Catalog1 when 'U' then 'U' else 'M' end) as [Вид на ресурса]," _
                                                                 + " (case d.opertype" _
                                                                 + " when 2 then round((o.priceout-o.vatout*" + CStr(vatIncluded) + "),2)" _
                                                                 + " when 1 then round((o.pricein-o.vatin*" + CStr(vatIncluded) + "),2) " _
                                                                 + " when 16 then round((o.priceout-o.vatout*" + CStr(vatIncluded) + "),2)" _
                                                                 + " when 26 then round((o.priceout-o.vatout*" + CStr(vatIncluded) + "),2)" _
                                                                 + " when 27 then round((o.priceout-o.vatout*" + CStr(vatIncluded) + "),2)*-1" _
                                                                 + " when 37 then round((o.pricein-o.vatin*" + CStr(vatIncluded) + "),2)*-1" _
                                                                 + " when 38 then round((o.pricein-o.vatin*" + CStr(vatIncluded) + "),2) " _
                                                                 + " else 0 end) as [Ед. Цена],SUM(o.Qtty) as [К-во]" _
                                                                 + " from Operations o" _
                                                                 + " left join Goods g on o.GoodID=g.id" _
                                                                 + " left join Documents d on o.Acct=d.Acct" _
                                                                 + " where o.OperType=d.OperType" _
                                                                 + " and d.opertype in (1,2,16,26,27,37,38)" _
                                                                 + " and d.InvoiceDate>='" + CStr(StartDate.ToString("yyyy.MM.dd")) + "'" _
                                                                 + " and d.InvoiceDate<='" + CStr(EndDate.ToString("yyyy.MM.dd")) + "'" _
                                                                 + " group by D.InvoiceDate,d.invoicenumber,o.acct,g.Name,g.Measure1,o.priceout,o.qtty,g.Catalog1,d.opertype,o.pricein,o.vatin,o.vatout" _
                                                                 + " order by d.invoicenumber")

                    '*exporting to txt
                    Dim filepath As String = GlobalExchangeFolder.ToString + "\ExportWF_" + DateAndTime.Today.ToShortDateString + ".txt"


                    ' Append is False, so a second export on the same day overwrites the file. The
                    ' file name uses ToShortDateString, so its form follows the current culture
                    ' set in the constructor.
                    Dim sw As StreamWriter = New StreamWriter(filepath, False, System.Text.Encoding.GetEncoding(1251))


                    ' Invoice number of the header row currently being written; line rows are
                    ' matched against it as text.
                    Dim facture As String
                    ' Index of the first ds1 row not yet written. Both queries sort by invoice
                    ' number, so lines of earlier invoices lie before it and each inner scan can
                    ' start there.
                    Dim counter As Integer

                    facture = ""
                    counter = 0
                    ' For each header row, writes its fields, then every ds1 row from counter
                    ' onward whose first column equals that invoice number.
                    For j = 0 To ds.Tables(0).Rows.Count - 1
                        facture = ds.Tables(0).Rows(j).Item(0).ToString
                        For k = 0 To ds.Tables(0).Columns.Count - 1
                            ' Every field, including the last, is followed by a tab, and DBNull
                            ' values become empty fields. A row of three fields "A","B","" is
                            ' written as "A\tB\t\t" before the CRLF.
                            sw.Write(ds.Tables(0).Rows(j).Item(k).ToString + vbTab)
                        Next
                        sw.Write(vbCrLf)
                        For l = counter To ds1.Tables(0).Rows.Count - 1
                            If ds1.Tables(0).Rows(l).Item(0).ToString = facture Then
                                For m = 0 To ds1.Tables(0).Columns.Count - 1
                                    sw.Write(ds1.Tables(0).Rows(l).Item(m).ToString + vbTab)
                                Next
                                sw.Write(vbCrLf)
                                ' counter counts matched lines only; non-matching rows in the
                                ' scanned range do not move it.
                                counter = counter + 1
                            End If
                        Next
                    Next


                    ' Closing flushes the buffered text to disk. An exception earlier in the loop
                    ' skips this call and goes to the rethrow.
                    sw.Close()


                    ' The export ends as Idle, not Stopped. Started stays True, so StopWorking
                    ' still runs its guarded branch later.
                    ServerActiveState = ServerActiveState.Idle
                    MyBase.StopWorking()
                    MsgBox("Успешен експорт в файл: " + filepath, MsgBoxStyle.Information, "Информация")
                End If
            Catch ex As Exception
                Throw
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Runs the stop sequence only while Started is True, so repeated calls do nothing beyond the
    ''' trailing GC.Collect.
    ''' </summary>
    Public Overrides Sub StopWorking()
        Try
            If Started Then
                Started = False
                ' Stops the order-polling timer before the base server is stopped and the state
                ' becomes Stopped.
                Me.myTimer.Stop()
                GC.Collect()
                MyBase.StopWorking()
                Managers.Logger.RegisterMessage(Me, "Stopped")

                ServerActiveState = ServerActiveState.Stopped
            End If
        Catch ex As Exception
            Throw
        End Try

        ' Runs whether or not the server was started.
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Gives the fixed server type name rather than per-instance data.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return SERVER_TYPE_NAME
    End Function

#End Region

End Class
