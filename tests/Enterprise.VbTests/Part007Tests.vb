Option Strict Off
Imports System.IO
Imports System.Windows.Forms
Imports Enterprise.Tests
Imports JalreTia
Imports Xunit

' Part 007, export to PlusMinus: the lines of the sales documents (2, 16, 26, 27, 36, 37; Col1 "1") and then of the
' purchase documents (1; Col1 "21") of a date range, 25 "|"-terminated fields a line, code page 1251.
Public Class Part007Tests

    ' Acct 1 sale (invoice 101, 3 x 12 with VAT 2 and 2 x 6 with VAT 1), acct 2 purchase (5001, 10 x 8 with VAT 1.6),
    ' acct 3 a sale before the range.
    Private Shared Function NewServer(folder As String) As DeviceServer
        TestHost.NewDatabase()
        Dim db = GlobalData.WHPro.dbApp
        db.ExecuteNonQuery("INSERT INTO partners (ID, Code, Company, Bulstat, TaxNo, GroupID) VALUES (2, '2', 'Alfa', '111', 'BG111', 1)")
        db.ExecuteNonQuery("INSERT INTO goods (ID, Code, Name, Measure1, GroupID, TaxGroup) VALUES (2, 'A1', 'Aspirin', 'box', 1, 1), (3, 'V1', 'Vitamin', 'pcs', 1, 1)")
        For Each r In {"2,1,2,3,0,0,12,2,2026-12-05", "2,1,3,2,0,0,6,1,2026-12-05", "1,2,2,10,8,1.6,0,0,2026-12-03", "2,3,2,1,0,0,12,2,2026-11-20"}
            Dim v = r.Split(","c)
            db.ExecuteNonQuery("INSERT INTO operations (OperType, Acct, GoodID, Qtty, PriceIn, VATIn, PriceOut, VATOut, Date, ObjectID, PartnerID, CurrencyID, Sign, Note) " &
                               "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, 1, 2, 1, 1, '')", v(0), v(1), v(2), v(3), v(4), v(5), v(6), v(7), v(8))
        Next
        db.ExecuteNonQuery("INSERT INTO documents (Acct, OperType, InvoiceNumber, InvoiceDate, PaymentType) VALUES (1, 2, '101', '2026-12-05', 2), " &
                           "(2, 1, '5001', '2026-12-03', 1), (3, 2, '100', '2026-11-20', 1)")
        Dim s As DeviceServer = TestHost.Plugin("WarehouseProExportToPlusMinus.dll", "WarehousePro Export To PlusMinus")
        Dim e As Text.Encoding = Text.Encoding.GetEncoding(1251)
        s.ServerEncoding = e.EncodingName & " (" & e.HeaderName & ", " & e.CodePage & ")"
        s.ServerName = "p007"
        s.StartDate = New Date(2026, 12, 1)
        s.EndDate = New Date(2026, 12, 15)
        s.GlobalExchangeFolder = folder
        Return s
    End Function

    Private Shared Function Folder() As String
        Dim f = Path.Combine(Path.GetTempPath(), "p007" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(f)
        Return f
    End Function

    <Fact>
    Public Sub ExportsSalesThenPurchasesLineByLineInCp1251()
        Dim s = NewServer(Folder())
        Dim seen = TestHost.Answer(DialogResult.OK, Sub() s.StartWorking())
        Assert.Equal({"Информация"}, seen)
        Assert.False(s.Started)
        Dim written = File.ReadAllText(Path.Combine(s.GlobalExchangeFolder, "PMExport" & Today.ToShortDateString() & ".txt"), Text.Encoding.GetEncoding(1251))
        Assert.Equal("1|05122026|101|Alfa|111|BG111|Default|Default||Aspirin|10|30|10|30|лв.|3|box|B|30|0|0|6|6|36|10|" & vbCrLf &
                     "1|05122026|101|Alfa|111|BG111|Default|Default||Vitamin|5|10|5|10|лв.|2|pcs|B|10|0|0|2|2|12|5|" & vbCrLf &
                     "21|03122026|5001|Alfa|111|BG111|Default|Default||Aspirin|6.4|64|6.4|64|лв.|10|box|N|64|0|0|16|16|80|6.4|" & vbCrLf, written)
    End Sub

    <Fact>
    Public Sub OnlyASqlServerDatabaseIsExported()
        Dim s = NewServer(Folder())
        Dim db As Telbebex.Data.Database = GlobalData.WHPro.dbApp
        Dim typeField = GetType(Telbebex.Data.Database).GetProperty("DatabaseType")
        typeField.SetValue(db, Telbebex.Data.Database.DatabaseTypes.Oracle)
        Dim seen = TestHost.Answer(DialogResult.OK, Sub() s.StartWorking())
        Assert.Equal({"Внимание"}, seen)
        Assert.False(s.Started)
        Assert.Empty(Directory.GetFiles(s.GlobalExchangeFolder))
    End Sub
End Class
