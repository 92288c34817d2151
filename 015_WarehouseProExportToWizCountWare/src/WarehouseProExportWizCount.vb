' Exports warehouse stock documents from the database to an XML file in GlobalExchangeFolder,
' running as a DeviceServer that a host starts and stops. StartWorking reads StartTypeSendData and
' either runs one export at once or arms myTimer, whose Elapsed handler decides on each tick
' whether ExporttoWizCount should run. The export queries one row per document (OperType plus
' Acct) with computed totals, normalizes every value in the shared ds DataSet, drops the raw
' database columns and writes the table as XML. With AlternativeUnload set, documents are chosen
' by a StartDate to EndDate range; otherwise exported documents get "Marked" prefixed to their
' note so later runs skip them. Errors in the tick or in start-up stop the timer and leave the
' server in the ServerError state.
Imports System.IO
Imports System.Text
Imports Microsoft.Win32
Imports JalreTia
Imports JalreTia.Managers
Imports System.Net.Sockets
Imports Telbebex.CommonClasses
Imports Telbebex.CommonClasses.Classes.PC
Imports JalreTia.Interfaces

''' <summary>
''' A file-interface server: the only output is the XML file written at the end of ExporttoWizCount.
''' </summary>
Public Class WarehouseProExportWizCount
    Inherits DeviceServer
    ''' <summary>
    ''' Display name of this server type, returned by ToString.
    ''' </summary>
    Public Const SERVER_TYPE_NAME As String = "WarehousePro Export To WizCount"
    Private Shared defString As Encoding
    ''' <summary>
    ''' WithEvents lets myTimer_Tick handle Elapsed; the interval is set in StartWorking from the
    ''' chosen start type.
    ''' </summary>
    Private WithEvents myTimer As New Timers.Timer
    ''' <summary>
    ''' Shared between the query and the formatting steps of one export; each run replaces it with a
    ''' fresh query result and releases it once the file is written.
    ''' </summary>
    Public ds As New DataSet("Telbebex")


    ''' <summary>
    ''' The underscore flags set True match settings this class reads later (StartDate, EndDate,
    ''' TimeToSendData, SendDataInterval, GlobalExchangeFolder, AlternativeUnload,
    ''' StartTypeSendData); serial and network flags such as baud rate, parity and IP port are
    ''' False.
    ''' </summary>
    Public Sub New()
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
        _TimeToSendData = True
        _SendDataInterval = True
        _OnlyTimeToSendData = True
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
        _AlternativeUnload = True
        _StartTypeSendData = True
        LicenseRequired = False

        ' File is the only interface offered and XML the only file type, matching ds.WriteXml as
        ' the sole output.
        SupportedInterfaces = New List(Of Interfaces) From {Interfaces.File}
        MyBase.SetCulture()
        ' GlobalData.WHPro must be set up before any query, since ExporttoWizCount reads
        ' GlobalData.WHPro.dbApp and GlobalData.WHPro.config; StartWorking calls this again on
        ' each start.
        GlobalData.WHProInit(True)
        ' AssemblyName.ToString gives the full display name (name, version, culture, public key
        ' token), not only the version number.
        AssemblyVersion = System.Reflection.Assembly.GetExecutingAssembly.GetName.ToString
        FileTypes = New List(Of FileTypes) From {JalreTia.FileTypes.XML}


    End Sub

    ''' <summary>
    ''' Runs on every Elapsed event and decides by StartTypeSendData whether this tick triggers an
    ''' export; WithServerStart has no case here because StartWorking never arms the timer for it.
    ''' </summary>
    Private Sub myTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles myTimer.Elapsed
        Try
            Select Case StartTypeSendData
                Case JalreTia.StartTypes.Cycle
                    Call ExporttoWizCount()
                Case JalreTia.StartTypes.EveryDayAtExactTime
                    ' Only hour, minute and second are compared, so the export runs each day; with
                    ' the 1000 ms interval from StartWorking, each tick whose second matches
                    ' TimeToSendData triggers it.
                    If Date.Now.ToString("HH:mm:ss") = Me.TimeToSendData.ToString("HH:mm:ss") Then
                        Call ExporttoWizCount()
                    End If
                Case JalreTia.StartTypes.ExactDateTime
                    ' The date is part of the compared text as well, so this matches only within
                    ' the single second of TimeToSendData.
                    If Date.Now.ToString("dd/MM/yyyy HH:mm:ss") = Me.TimeToSendData.ToString("dd/MM/yyyy HH:mm:ss") Then
                        Call ExporttoWizCount()
                    End If
            End Select

            GC.Collect()
        Catch ex As Exception
            ' Any failure during an export ends the schedule: the timer is stopped and the base
            ' server stopped, so no further ticks run until the server is started again.
            Logger.RegisterMessage(Me, ex.Message)
            Me.ServerMessage = "Error:" & vbCrLf &
                            ex.Message
            Me.myTimer.Stop()
            MyBase.StopWorking()
            Me.ServerActiveState = JalreTia.ServerActiveState.ServerError
        End Try
        GC.Collect()

    End Sub

    ''' <summary>
    ''' Runs one export: selects documents, fills the placeholder columns in VB, writes the XML file
    ''' when OperCount is above zero, and restarts the timer if the server is still started.
    ''' </summary>
    Private Sub ExporttoWizCount()
        Dim PriceRate As Double = 0.0
        Dim VatRate As Double = 1.0
        Dim operationType As Integer = GlobalData.WHPro.dbApp.DatabaseType
        ' Stopping the timer first keeps a further Elapsed event from starting a second export on
        ' ds while this one runs; the timer is started again only at the end.
        myTimer.Stop()
        Me.ServerActiveState = ServerActiveState.Working
        If GlobalData.WHPro.config.VATPrice Then
            PriceRate = 1.0
            VatRate = 0.0
        End If
        ' Filled only in the marking mode with one "(opertype=.. and acct=.. )  or " clause per
        ' exported row.
        Dim whereOperList As String = " "
        ' Decides whether a file is written at all; in date-range mode it is the row count, in
        ' marking mode the number of rows marked.
        Dim OperCount As Integer = 0
        If AlternativeUnload Then
            ' The derived table o groups operations by their header fields, giving one row per
            ' document (OperType, Acct). DocTotal prices type 1 at PriceIn and all others at
            ' PriceOut; VATTotal takes the VAT out of a gross price as price minus
            ' price/(1+rate/100), e.g. PriceOut 120 at VATValue 20 gives 120 - 100 = 20 per unit;
            ' NetAssetTotal is PriceIn without VAT. The ' ' and -1 columns are placeholders filled
            ' later. Invoiced documents are filtered by InvoiceDate, uninvoiced types 1, 2, 16 and
            ' 34 by operation Date, both with inclusive BETWEEN.
            ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT o.OperType AS StockReceiptType, o.Acct AS StockReceiptNoDatabase, ' ' AS StockReceiptNo, " _
                                                       & "o.Date AS StockReceiptDateDatabase, ' ' AS StockReceiptDate, d.InvoiceNumber AS InvoiceNo, " _
                                                       & "d.InvoiceDate AS InvoiceDateDatabase, ' ' AS InvoiceDate," _
                                                       & "-1 AS DocumentType, " _
                                                       & "(SELECT SUM(operations.Qtty * CASE operations.OperType " _
                                                       & "WHEN 1 THEN operations.PriceIn " _
                                                       & "ELSE operations.PriceOut " _
                                                       & "END) " _
                                                       & "FROM operations " _
                                                       & "WHERE operations.OperType = o.OperType AND operations.Acct = o.Acct) AS DocTotal," _
                                                       & "(SELECT SUM(operations.Qtty * operations.PriceOut ) " _
                                                       & "FROM operations " _
                                                       & "WHERE operations.OperType = o.OperType AND operations.Acct = o.Acct) AS SaleSumTotal, " _
                                                       & "(SELECT SUM(operations.Qtty * CASE operations.OperType " _
                                                       & "WHEN 1 THEN (operations.PriceIn - (operations.PriceIn / (1 + vg.VATValue/100))) " _
                                                       & "ELSE (operations.PriceOut - (operations.PriceOut / (1 + vg.VATValue/100))) " _
                                                       & "END) " _
                                                       & "FROM operations, goods, vatgroups vg " _
                                                       & "WHERE operations.GoodID = goods.ID AND goods.TaxGroup = vg.ID " _
                                                       & "AND operations.OperType = o.OperType AND operations.Acct = o.Acct) AS VATTotal, " _
                                                       & "(SELECT SUM(operations.Qtty * operations.PriceIn / (1 + vg.VATValue/100)) " _
                                                       & "FROM operations, goods, vatgroups vg " _
                                                       & "WHERE operations.GoodID = goods.ID AND goods.TaxGroup = vg.ID " _
                                                       & "AND operations.OperType = o.OperType AND operations.Acct = o.Acct) AS NetAssetTotal, " _
                                                       & "(SELECT SUM(paym.Qtty) " _
                                                       & "FROM payments paym " _
                                                       & "WHERE paym.OperType = o.OperType AND paym.Acct = o.Acct " _
                                                       & "AND paym.Mode = 1) AS PaymentAmount, " _
                                                       & "(SELECT MIN(pt.PaymentMethod) " _
                                                       & "FROM payments pay1, paymenttypes pt " _
                                                       & "WHERE pay1.OperType = o.OperType AND pay1.Acct = o.Acct " _
                                                       & "AND pay1.Mode = 1 AND pay1.Type = pt.ID) AS PaymentType, " _
                                                       & "p.Code AS PartnerCode, p.Company AS PartnerName, p.City AS PartnerCity, " _
                                                       & "p.Address AS PartnerAddress, p.MOL AS PartnerContactName, p.Bulstat AS PartnerTaxID, " _
                                                       & "p.TaxNo AS PartnerVATID,pg.name as PartnerGroup,Currencies.Currency as Currency,o.CurrencyRate as CurrencyRate,ob.Name as ObjectName, " _
                                                       & "o.Note AS OperationDescription " _
                                                       & "FROM ((((((SELECT OperType, Acct,CurrencyRate,CurrencyID, [Date], PartnerID, ObjectID, [Note] FROM operations GROUP BY OperType, Acct, [Date], PartnerID,CurrencyID ,ObjectID,CurrencyRate, [Note]) o " _
                                                       & "LEFT JOIN documents d ON (o.OperType = d.OperType " _
                                                       & "AND o.Acct = d.Acct)) LEFT JOIN partners p ON o.PartnerID = p.ID) LEFT JOIN PartnersGroups PG on abs(p.groupid)=abs(pg.id)) LEFT JOIN Currencies on o.CurrencyID=Currencies.id) LEFT JOIN Objects ob on o.objectid=ob.id) " _
                                                       & "WHERE ((o.OperType = 1 AND d.InvoiceDate BETWEEN '" & Me.StartDate.ToString("yyyy-MM-dd") & "' AND '" & Me.EndDate.ToString("yyyy-MM-dd") & "') " _
                                                       & "OR (o.OperType = 1 AND d.InvoiceNumber IS NULL AND o.Date " _
                                                       & "BETWEEN '" & Me.StartDate.ToString("yyyy-MM-dd") & "' AND '" & Me.EndDate.ToString("yyyy-MM-dd") & "') " _
                                                       & "OR (o.OperType = 34 AND d.InvoiceNumber IS NULL AND o.Date " _
                                                       & "BETWEEN '" & Me.StartDate.ToString("yyyy-MM-dd") & "' AND '" & Me.EndDate.ToString("yyyy-MM-dd") & "') " _
                                                       & "OR ((o.OperType = 2 OR o.OperType = 16) AND d.InvoiceNumber IS NULL AND o.Date BETWEEN '" & Me.StartDate.ToString("yyyy-MM-dd") & "' AND '" & Me.EndDate.ToString("yyyy-MM-dd") & "') " _
                                                       & "OR ((o.OperType = 2 OR o.OperType = 16) AND d.InvoiceDate BETWEEN '" & Me.StartDate.ToString("yyyy-MM-dd") & "' AND '" & Me.EndDate.ToString("yyyy-MM-dd") & "') " _
                                                       & "OR (o.OperType = 26 AND d.InvoiceDate BETWEEN '" & Me.StartDate.ToString("yyyy-MM-dd") & "' AND '" & Me.EndDate.ToString("yyyy-MM-dd") & "') " _
                                                       & "OR (o.OperType = 27 AND d.InvoiceDate BETWEEN '" & Me.StartDate.ToString("yyyy-MM-dd") & "' AND '" & Me.EndDate.ToString("yyyy-MM-dd") & "')) " _
                                                       & "GROUP BY o.OperType, o.Acct, o.Date, o.Note, d.InvoiceNumber, d.InvoiceDate, d.OperType, p.Code, p.Company, " _
                                                       & "p.City, p.Address, p.MOL, p.Bulstat, p.TaxNo,pg.name, d.OperType, d.Acct,Currencies.Currency,o.CurrencyRate,ob.Name")
            ' In date-range mode nothing is marked, so the same documents are exported again on
            ' every run that covers their dates.
            OperCount = ds.Tables(0).Rows.Count

        Else
            ' In this mode only type 34 is limited to the StartDate to EndDate range. Types 1, 2,
            ' 16, 26 and 27 are taken whatever their date, until their note contains "Marked". A
            ' NULL note counts as empty, so documents without a note are selected too.
            ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT o.OperType AS StockReceiptType, o.Acct AS StockReceiptNoDatabase, ' ' AS StockReceiptNo, " _
                                                       & "o.Date AS StockReceiptDateDatabase, ' ' AS StockReceiptDate, d.InvoiceNumber AS InvoiceNo, " _
                                                       & "d.InvoiceDate AS InvoiceDateDatabase, ' ' AS InvoiceDate," _
                                                       & "-1 AS DocumentType, " _
                                                       & "(SELECT SUM(operations.Qtty * CASE operations.OperType " _
                                                       & "WHEN 1 THEN operations.PriceIn " _
                                                       & "ELSE operations.PriceOut " _
                                                       & "END) " _
                                                       & "FROM operations " _
                                                       & "WHERE operations.OperType = o.OperType AND operations.Acct = o.Acct) AS DocTotal," _
                                                       & "(SELECT SUM(operations.Qtty * operations.PriceOut ) " _
                                                       & "FROM operations " _
                                                       & "WHERE operations.OperType = o.OperType AND operations.Acct = o.Acct) AS SaleSumTotal, " _
                                                       & "(SELECT SUM(operations.Qtty * CASE operations.OperType " _
                                                       & "WHEN 1 THEN (operations.PriceIn - (operations.PriceIn / (1 + vg.VATValue/100))) " _
                                                       & "ELSE (operations.PriceOut - (operations.PriceOut / (1 + vg.VATValue/100))) " _
                                                       & "END) " _
                                                       & "FROM operations, goods, vatgroups vg " _
                                                       & "WHERE operations.GoodID = goods.ID AND goods.TaxGroup = vg.ID " _
                                                       & "AND operations.OperType = o.OperType AND operations.Acct = o.Acct) AS VATTotal, " _
                                                       & "(SELECT SUM(operations.Qtty * operations.PriceIn / (1 + vg.VATValue/100)) " _
                                                       & "FROM operations, goods, vatgroups vg " _
                                                       & "WHERE operations.GoodID = goods.ID AND goods.TaxGroup = vg.ID " _
                                                       & "AND operations.OperType = o.OperType AND operations.Acct = o.Acct) AS NetAssetTotal, " _
                                                       & "(SELECT SUM(paym.Qtty) " _
                                                       & "FROM payments paym " _
                                                       & "WHERE paym.OperType = o.OperType AND paym.Acct = o.Acct " _
                                                       & "AND paym.Mode = 1) AS PaymentAmount, " _
                                                       & "(SELECT MIN(pt.PaymentMethod) " _
                                                       & "FROM payments pay1, paymenttypes pt " _
                                                       & "WHERE pay1.OperType = o.OperType AND pay1.Acct = o.Acct " _
                                                       & "AND pay1.Mode = 1 AND pay1.Type = pt.ID) AS PaymentType, " _
                                                       & "p.Code AS PartnerCode, p.Company AS PartnerName, p.City AS PartnerCity, " _
                                                       & "p.Address AS PartnerAddress, p.MOL AS PartnerContactName, p.Bulstat AS PartnerTaxID, " _
                                                       & "p.TaxNo AS PartnerVATID,pg.name as PartnerGroup,Currencies.Currency as Currency,o.CurrencyRate as CurrencyRate,ob.Name as ObjectName, " _
                                                       & "o.Note AS OperationDescription " _
                                                       & "FROM ((((((SELECT OperType, Acct,CurrencyRate,CurrencyID, [Date], PartnerID, ObjectID, [Note] FROM operations GROUP BY OperType, Acct, [Date], PartnerID,CurrencyID ,ObjectID,CurrencyRate, [Note]) o " _
                                                       & "LEFT JOIN documents d ON (o.OperType = d.OperType " _
                                                       & "AND o.Acct = d.Acct)) LEFT JOIN partners p ON o.PartnerID = p.ID) LEFT JOIN PartnersGroups PG on abs(p.groupid)=abs(pg.id)) LEFT JOIN Currencies on o.CurrencyID=Currencies.id) LEFT JOIN Objects ob on o.objectid=ob.id) " _
                                                       & "WHERE ISNULL(o.Note,'') not like '%Marked%' and ((o.OperType = 1 ) " _
                                                       & "OR (o.OperType = 1 AND d.InvoiceNumber IS NULL) " _
                                                       & "OR (o.OperType = 34 AND d.InvoiceNumber IS NULL AND o.Date " _
                                                       & "BETWEEN '" & Me.StartDate.ToString("yyyy-MM-dd") & "' AND '" & Me.EndDate.ToString("yyyy-MM-dd") & "') " _
                                                       & "OR ((o.OperType = 2 OR o.OperType = 16) AND d.InvoiceNumber IS NULL ) " _
                                                       & "OR ((o.OperType = 2 OR o.OperType = 16) ) " _
                                                       & "OR (o.OperType = 26 ) " _
                                                       & "OR (o.OperType = 27 )) GROUP BY o.OperType, o.Acct, o.Date, o.Note, d.InvoiceNumber, d.InvoiceDate, d.OperType, p.Code, p.Company, " _
                                                       & "p.City, p.Address, p.MOL, p.Bulstat, p.TaxNo, d.OperType,pg.name, d.Acct,Currencies.currency,o.CurrencyRate,ob.Name")


            Dim sw As New StreamWriter(Path.Combine(Path.GetTempPath(), "1.txt"), False, System.Text.Encoding.Default)

            sw.Write("SELECT o.OperType AS StockReceiptType, o.Acct AS StockReceiptNoDatabase, ' ' AS StockReceiptNo, " _
                                                       & "o.Date AS StockReceiptDateDatabase, ' ' AS StockReceiptDate, d.InvoiceNumber AS InvoiceNo, " _
                                                       & "d.InvoiceDate AS InvoiceDateDatabase, ' ' AS InvoiceDate," _
                                                       & "-1 AS DocumentType, " _
                                                       & "(SELECT SUM(operations.Qtty * CASE operations.OperType " _
                                                       & "WHEN 1 THEN operations.PriceIn " _
                                                       & "ELSE operations.PriceOut " _
                                                       & "END) " _
                                                       & "FROM operations " _
                                                       & "WHERE operations.OperType = o.OperType AND operations.Acct = o.Acct) AS DocTotal," _
                                                       & "(SELECT SUM(operations.Qtty * operations.PriceOut ) " _
                                                       & "FROM operations " _
                                                       & "WHERE operations.OperType = o.OperType AND operations.Acct = o.Acct) AS SaleSumTotal, " _
                                                       & "(SELECT SUM(operations.Qtty * CASE operations.OperType " _
                                                       & "WHEN 1 THEN (operations.PriceIn - (operations.PriceIn / (1 + vg.VATValue/100))) " _
                                                       & "ELSE (operations.PriceOut - (operations.PriceOut / (1 + vg.VATValue/100))) " _
                                                       & "END) " _
                                                       & "FROM operations, goods, vatgroups vg " _
                                                       & "WHERE operations.GoodID = goods.ID AND goods.TaxGroup = vg.ID " _
                                                       & "AND operations.OperType = o.OperType AND operations.Acct = o.Acct) AS VATTotal, " _
                                                       & "(SELECT SUM(operations.Qtty * operations.PriceIn / (1 + vg.VATValue/100)) " _
                                                       & "FROM operations, goods, vatgroups vg " _
                                                       & "WHERE operations.GoodID = goods.ID AND goods.TaxGroup = vg.ID " _
                                                       & "AND operations.OperType = o.OperType AND operations.Acct = o.Acct) AS NetAssetTotal, " _
                                                       & "(SELECT SUM(paym.Qtty) " _
                                                       & "FROM payments paym " _
                                                       & "WHERE paym.OperType = o.OperType AND paym.Acct = o.Acct " _
                                                       & "AND paym.Mode = 1) AS PaymentAmount, " _
                                                       & "(SELECT MIN(pt.PaymentMethod) " _
                                                       & "FROM payments pay1, paymenttypes pt " _
                                                       & "WHERE pay1.OperType = o.OperType AND pay1.Acct = o.Acct " _
                                                       & "AND pay1.Mode = 1 AND pay1.Type = pt.ID) AS PaymentType, " _
                                                       & "p.Code AS PartnerCode, p.Company AS PartnerName, p.City AS PartnerCity, " _
                                                       & "p.Address AS PartnerAddress, p.MOL AS PartnerContactName, p.Bulstat AS PartnerTaxID, " _
                                                       & "p.TaxNo AS PartnerVATID,pg.name as PartnerGroup,Currencies.Currency as Currency,o.CurrencyRate as CurrencyRate,ob.Name as ObjectName, " _
                                                       & "o.Note AS OperationDescription " _
                                                       & "FROM ((((((SELECT OperType, Acct,CurrencyRate,CurrencyID, [Date], PartnerID, ObjectID, [Note] FROM operations GROUP BY OperType, Acct, [Date], PartnerID,CurrencyID ,ObjectID,CurrencyRate, [Note]) o " _
                                                       & "LEFT JOIN documents d ON (o.OperType = d.OperType " _
                                                       & "AND o.Acct = d.Acct)) LEFT JOIN partners p ON o.PartnerID = p.ID) LEFT JOIN PartnersGroups PG on abs(p.groupid)=abs(pg.id)) LEFT JOIN Currencies on o.CurrencyID=Currencies.id) LEFT JOIN Objects ob on o.objectid=ob.id) " _
                                                       & "WHERE ISNULL(o.Note,'') not like '%Marked%' and ((o.OperType = 1 ) " _
                                                       & "OR (o.OperType = 1 AND d.InvoiceNumber IS NULL) " _
                                                       & "OR (o.OperType = 34 AND d.InvoiceNumber IS NULL AND o.Date " _
                                                       & "BETWEEN '" & Me.StartDate.ToString("yyyy-MM-dd") & "' AND '" & Me.EndDate.ToString("yyyy-MM-dd") & "') " _
                                                       & "OR ((o.OperType = 2 OR o.OperType = 16) AND d.InvoiceNumber IS NULL ) " _
                                                       & "OR ((o.OperType = 2 OR o.OperType = 16) ) " _
                                                       & "OR (o.OperType = 26 ) " _
                                                       & "OR (o.OperType = 27 )) GROUP BY o.OperType, o.Acct, o.Date, o.Note, d.InvoiceNumber, d.InvoiceDate, d.OperType, p.Code, p.Company, " _
                                                       & "p.City, p.Address, p.MOL, p.Bulstat, p.TaxNo, d.OperType,pg.name, d.Acct,Currencies.currency,o.CurrencyRate,ob.Name")

            sw.Close()

            ' Column 0 is StockReceiptType (OperType) and column 1 StockReceiptNoDatabase (Acct),
            ' the key of each exported document.
            For Each dr As DataRow In ds.Tables(0).Rows
                whereOperList = whereOperList & "(opertype=" & dr(0).ToString & " and acct=" & dr(1).ToString & " )  or "
                OperCount = OperCount + 1
            Next
            If OperCount > 0 Then
                ' Drops the trailing "or " so the clause ends in " )  ", e.g. rows (1,15) and
                ' (2,7) give " (opertype=1 and acct=15 )  or (opertype=2 and acct=7 )  ".
                whereOperList = Left(whereOperList, Len(whereOperList) - 3)
                ' Prefixing "Marked" makes the NOT LIKE '%Marked%' filter of the query above
                ' exclude these documents from later runs; the update happens before the XML file
                ' is written below.
                GlobalData.WHPro.dbApp.ExecuteNonQuery("Update operations set note='Marked'+ISNULL(note,'') where " & whereOperList & " ")

            End If
        End If

        ' Formatting runs only on a query result that has a table; an empty table still gets its
        ' columns renamed and removed.
        If Not ds Is Nothing Then
            If ds.Tables.Count > 0 Then

                ' WriteXml uses DataSetName as the root element and TableName as the element name
                ' of each row, so these two names shape the output file.
                ds.DataSetName = "Telbebex"
                ds.Tables(0).TableName = "ExportData"

                ' A single space is the filler for every missing or blank text value, including
                ' InvoiceNo and InvoiceDate.
                Dim invNo As String = " "

                If ds.Tables(0).Rows.Count > 0 Then
                    For Each dr As DataRow In ds.Tables(0).Rows
                        ' DocumentType, returned as -1 by the query, becomes 2 for a document
                        ' without an invoice and 1 for an invoiced one.
                        If dr.Item("InvoiceNo") Is DBNull.Value Then
                            dr("DocumentType") = 2
                            dr("InvoiceNo") = invNo
                        Else
                            dr("DocumentType") = 1
                        End If
                        ' StockReceiptDateDatabase comes from o.Date, which the query selects for
                        ' every row; the text is written as day.month.year.
                        dr("StockReceiptDate") = CDate(dr("StockReceiptDateDatabase")).ToString("dd.MM.yyyy")
                        ' A document without an invoice has a NULL InvoiceDate from the LEFT JOIN,
                        ' so the filler is used instead of a date.
                        If dr.Item("InvoiceDateDatabase") Is DBNull.Value Then
                            dr("InvoiceDate") = invNo
                        Else
                            dr("InvoiceDate") = CDate(dr("InvoiceDateDatabase")).ToString("dd.MM.yyyy")
                        End If


                        ' Normalizes each column of the row by its type so the XML has no empty or
                        ' NULL elements.
                        For Each dc As DataColumn In ds.Tables(0).Columns
                            Select Case dc.ColumnName
                                Case "StockReceiptNoDatabase"
                                    ' Pads the account number to ten digits, e.g. 42 becomes
                                    ' "0000000042". Since StockReceiptNoDatabase comes before
                                    ' StockReceiptNo in the SELECT list, StockReceiptNo already
                                    ' holds this text when its own turn in Case Else comes, so it
                                    ' is not blanked.
                                    dr("StockReceiptNo") = Strings.Format(dr(dc), "0000000000")
                                ' Both were filled before this loop, so they are left as they are.
                                Case "InvoiceNo", "InvoiceDate"

                                Case Else
                                    ' Text columns that are NULL or only whitespace become the
                                    ' single-space filler; non-blank text is kept untrimmed.
                                    If dc.DataType Is GetType(String) Then
                                        If dr(dc) Is DBNull.Value Then
                                            dr(dc) = invNo
                                        ElseIf CStr(dr(dc)).Trim = String.Empty Then
                                            dr(dc) = invNo
                                        End If

                                    ElseIf dc.DataType Is GetType(Double) Then
                                        ' NULL sums such as a document without payments become 0;
                                        ' others are rounded to two places with Math.Round's
                                        ' default to-even rule, e.g. 0.125 becomes 0.12.
                                        If dr(dc) Is DBNull.Value Then
                                            dr(dc) = 0
                                        Else
                                            dr(dc) = Math.Round(CDbl(dr(dc)), 2)
                                        End If
                                    ElseIf dc.DataType Is GetType(Integer) Then
                                        ' NULL becomes 0; the CInt assignment writes back the same
                                        ' value.
                                        If dr(dc) Is DBNull.Value Then
                                            dr(dc) = 0
                                        Else
                                            dr(dc) = CInt(dr(dc))
                                        End If
                                    ElseIf dc.DataType Is GetType(Long) Then
                                        ' NULL becomes 0; the CLng assignment writes back the same
                                        ' value.
                                        If dr(dc) Is DBNull.Value Then
                                            dr(dc) = 0
                                        Else
                                            dr(dc) = CLng(dr(dc))
                                        End If

                                    End If
                            End Select
                        Next
                    Next
                End If
                ' The raw database columns are removed only after the loop, which reads them; the
                ' XML carries just their formatted copies.
                ds.Tables(0).Columns.Remove("StockReceiptNoDatabase")
                ds.Tables(0).Columns.Remove("StockReceiptDateDatabase")
                ds.Tables(0).Columns.Remove("InvoiceDateDatabase")
            End If
        End If

        ' No file is written when no document was selected, but the message and state below are
        ' still set.
        If OperCount > 0 Then
            ' Each part is padded to two digits, e.g. 9:05:03 gives hour "09", mi "05", ss "03".
            Dim hour As String = Now.Hour.ToString
            Dim mi As String = Now.Minute.ToString
            Dim ss As String = Now.Second.ToString
            Dim mm As String = Today.Month.ToString
            Dim dd As String = Today.Day.ToString

            If Len(hour) = 1 Then hour = "0" & hour
            If Len(mi) = 1 Then mi = "0" & mi
            If Len(ss) = 1 Then ss = "0" & ss
            If Len(mm) = 1 Then mm = "0" & mm
            If Len(dd) = 1 Then dd = "0" & dd
            ' Builds
            ' GlobalExchangeFolder\WarehouseProExport_<year><month><day>-<hour><minute><second>.xml;
            ' two exports within the same second get the same name.
            Dim fileexportto As String = GlobalExchangeFolder.ToString & "\WarehouseProExport_" & Today.Year.ToString & mm.ToString & dd.ToString & "-" & hour.ToString & mi.ToString & ss.ToString & ".xml"

            ds.WriteXml(fileexportto)
            ' Releases the exported data; the next run assigns ds again from its own query.
            ds = Nothing
            Me.ServerActiveState = JalreTia.ServerActiveState.Idle
        End If
        ' Set after every run, with the document count, including a run that found none.
        Me.ServerMessage = "Exportare cu succes " + OperCount.ToString + " document(e) "
        Me.ServerActiveState = JalreTia.ServerActiveState.Idle

        ' If StopWorking ran during the export, Started is False and the timer stays stopped.
        If Me.Started Then myTimer.Start()
        GC.Collect()

    End Sub
    
    ''' <summary>
    ''' Starts the server once per stop; the Started check makes a second call while running do
    ''' nothing.
    ''' </summary>
    Public Overrides Sub StartWorking()
        MyBase.StartWorking()
        ' Runs before the Try blocks, so a ServerEncoding missing from EncodingDictionary throws
        ' to the caller instead of setting ServerError.
        defString = System.Text.Encoding.GetEncoding(GlobalData.EncodingDictionary(ServerEncoding))
        Try
            If Not Me.Started Then
                Me.Started = True

                ' Sets up GlobalData.WHPro again so each start queries with a fresh database
                ' setup.
                GlobalData.WHProInit(True)



                Try

                    Select Case Me.StartTypeSendData
                        ' Runs one export at once on the calling thread, then stops the server and
                        ' exits before the timer is ever armed.
                        Case StartTypes.WithServerStart
                            Me.ExporttoWizCount()
                            Me.myTimer.Stop()
                            MyBase.StopWorking()
                            Me.StopWorking()
                            Me.ServerActiveState = JalreTia.ServerActiveState.ServerError

                            Exit Sub

                        Case StartTypes.Cycle
                            ' SendDataInterval is in minutes, so 15 gives 900000 ms.
                            myTimer.Interval = If(Me.StartTypeSendData = StartTypes.Cycle, Me.SendDataInterval * 60000, 60000)
                            ' Setting Enabled to True already starts a Timers.Timer; Start does
                            ' the same again.
                            myTimer.Enabled = True
                            Me.myTimer.Start()
                        Case StartTypes.EveryDayAtExactTime
                            ' Exact-time modes poll once a second, and myTimer_Tick compares the
                            ' clock with TimeToSendData on each tick.
                            myTimer.Interval = 1000
                            myTimer.Enabled = True
                            Me.myTimer.Start()
                        Case StartTypes.ExactDateTime
                            myTimer.Interval = 1000
                            myTimer.Enabled = True
                            Me.myTimer.Start()

                    End Select



                    Logger.RegisterMessage(Me, "Started")

                    GC.Collect()
                Catch ex As Exception
                    ' A start-up failure stops the timer and the base server and clears Started so
                    ' a later StartWorking call can try again.
                    Logger.RegisterMessage(Me, ex.Message)
                    Me.ServerMessage = "Error:" & vbCrLf &
                                    ex.Message
                    Me.myTimer.Stop()

                    MyBase.StopWorking()
                    Me.ServerActiveState = JalreTia.ServerActiveState.ServerError
                    Me.Started = False
                    Exit Sub


                End Try
                ' Reached after the timer is armed; WithServerStart and the error path leave
                ' through Exit Sub before this.
                Me.ServerActiveState = JalreTia.ServerActiveState.Idle

            End If
        Catch ex As Exception
            ' Catches failures outside the scheduling block, such as in MyBase-free steps after
            ' the Started check, and leaves the server stopped with Started cleared.
            Logger.RegisterMessage(Me, ex)
            Me.ServerActiveState = JalreTia.ServerActiveState.ServerError
            Me.StopWorking()
            Me.Started = False
        End Try

    End Sub
    ''' <summary>
    ''' Clearing Started first means an export still running ends without restarting the timer;
    ''' calling this when not started does nothing.
    ''' </summary>
    Public Overrides Sub StopWorking()
        Try
            If Me.Started Then
                Me.Started = False
                Me.myTimer.Stop()

                GC.Collect()
                MyBase.StopWorking()
                Logger.RegisterMessage(Me, "Stopped")
                Me.ServerActiveState = JalreTia.ServerActiveState.ServerError
            End If
        Catch ex As Exception
            ' Rethrows with the original stack, so callers see the failure of MyBase.StopWorking
            ' or the logger.
            Throw
        End Try
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Returns the display name of the server type, not instance details such as server id or name.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return SERVER_TYPE_NAME
    End Function


End Class
