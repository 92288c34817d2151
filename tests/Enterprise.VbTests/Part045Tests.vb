Option Strict Off
Imports System.IO
Imports System.Windows.Forms
Imports Enterprise.Tests
Imports JalreTia
Imports Xunit

' Part 045, export to WorkFlow: the invoices and debit/credit notes (1, 2, 16, 26, 27, 37, 38) of a date range to
' ExportWF_<short date>.txt, code page 1251, tab-terminated fields: each document's header line, then its good lines.
Public Class Part045Tests

    ' Acct 1 sale (invoice 101, 3 x 12 with VAT 2 and 2 x 6 with VAT 1), 2 credit note 102 to invoice 101 (two like lines),
    ' 3 purchase 5001 (10 x 8 with VAT 1.6; sold at 12 with VAT 2), 4 a sale before the range.
    Private Shared Function NewServer() As DeviceServer
        TestHost.NewDatabase()
        Dim db = GlobalData.WHPro.dbApp
        db.ExecuteNonQuery("INSERT INTO partners (ID, Code, Company, Bulstat, TaxNo, GroupID) VALUES (2, '2', 'Alfa', '111', 'BG111', 1), (3, '3', 'Beta', '222', 'BG222', 1)")
        db.ExecuteNonQuery("INSERT INTO goods (ID, Code, Name, Measure1, Catalog1, GroupID, TaxGroup) VALUES (2, 'A1', 'Aspirin', 'box', 'U', 1, 1), (3, 'V1', 'Vitamin', 'pcs', '', 1, 1)")
        For Each r In {"2,1,2,2,3,0,0,12,2", "2,1,2,3,2,0,0,6,1", "27,2,2,3,1,0,0,6,1", "27,2,2,3,1,0,0,6,1", "1,3,3,2,10,8,1.6,12,2", "2,4,2,2,1,0,0,12,2"}
            Dim v = r.Split(","c)
            db.ExecuteNonQuery("INSERT INTO operations (OperType, Acct, PartnerID, GoodID, Qtty, PriceIn, VATIn, PriceOut, VATOut, Date, ObjectID, Sign, Note) " &
                               "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, '2026-12-05', 1, 1, '')", v(0), v(1), v(2), v(3), v(4), v(5), v(6), v(7), v(8))
        Next
        db.ExecuteNonQuery("INSERT INTO documents (Acct, OperType, InvoiceNumber, InvoiceDate, PaymentType, ExternalInvoiceNumber, ExternalInvoiceDate, Reason) VALUES " &
                           "(1, 2, '101', '2026-12-05', 1, NULL, NULL, NULL), (2, 27, '102', '2026-12-08', 2, '101', '2026-12-05', 'Return'), " &
                           "(3, 1, '5001', '2026-12-03', 2, NULL, NULL, NULL), (4, 2, '100', '2026-11-20', 1, NULL, NULL, NULL)")
        Dim s As DeviceServer = TestHost.Plugin("WarehouseProExportToWorkFlow.dll", "WarehousePro Export To WorkFlow")
        Dim e As Text.Encoding = Text.Encoding.GetEncoding(1251)
        s.ServerEncoding = e.EncodingName & " (" & e.HeaderName & ", " & e.CodePage & ")"
        s.ServerName = "p045"
        s.StartDate = New Date(2026, 12, 1)
        s.EndDate = New Date(2026, 12, 15)
        s.GlobalExchangeFolder = Path.Combine(Path.GetTempPath(), "p045" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(s.GlobalExchangeFolder)
        Return s
    End Function

    Private Shared Function Export(s As DeviceServer) As String()
        Assert.Equal({"Информация"}, TestHost.Answer(DialogResult.OK, Sub() s.StartWorking()))
        Assert.False(s.Started)
        Dim lines = File.ReadAllText(Path.Combine(s.GlobalExchangeFolder, "ExportWF_" & Today.ToShortDateString() & ".txt"), Text.Encoding.GetEncoding(1251))
        Return lines.Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(l) l.Replace(vbTab, "|")).ToArray()
    End Function

    <Fact>
    Public Sub ExportsEachDocumentOfTheRangeWithItsLines()
        Dim s = NewServer()
        Assert.Equal({"101|1|101|05.12.2026|40|8|48|Alfa|111|BG111|ФАКТУРА|ПР|в брой||||ФАКТУРА|",
                      "101|2|30|Aspirin|box|U|10|3|",
                      "101|2|10|Vitamin|pcs|M|5|2|",
                      "102|1|102|08.12.2026|-10|-2|-12|Alfa|111|BG111|КРЕДИТНО ИЗВЕСТИЕ|ПР|по сметка|101|05.12.2026|Return|КРЕДИТНО ИЗВЕСТИЕ|",
                      "102|2|-10|Vitamin|pcs|M|-5|2|",
                      "5001|1|5001|03.12.2026|64|16|80|Beta|222|BG222|ФАКТУРА|П|по сметка||||ФАКТУРА|",
                      "5001|2|64|Aspirin|box|U|6.4|10|"}, Export(s))
    End Sub

    ' With net prices the purchase's gross adds its own (purchase) VAT.
    <Fact>
    Public Sub NetPricesAddTheVatToTheGross()
        Dim s = NewServer()
        GlobalData.WHPro.config.VATPrice = False
        Dim lines = Export(s)
        Assert.Equal("101|1|101|05.12.2026|48|8|56|", lines(0).Substring(0, 29))
        Assert.Equal("5001|1|5001|03.12.2026|80|16|96|", lines(5).Substring(0, 32))
    End Sub

    <Fact>
    Public Sub OnlyASqlServerDatabaseIsExported()
        Dim s = NewServer()
        GetType(Telbebex.Data.Database).GetProperty("DatabaseType").SetValue(GlobalData.WHPro.dbApp, Telbebex.Data.Database.DatabaseTypes.Oracle)
        Assert.Equal({"Внимание"}, TestHost.Answer(DialogResult.OK, Sub() s.StartWorking()))
        Assert.Equal(ServerActiveState.Stopped, s.ServerActiveState)
        Assert.Empty(Directory.GetFiles(s.GlobalExchangeFolder))
    End Sub
End Class
