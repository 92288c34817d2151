Option Strict Off
Imports System.IO
Imports System.Windows.Forms
Imports Enterprise.Tests
Imports JalreTia
Imports Xunit

' Part 042, export to FSD: the sales invoices (2, 16) of a date range at the objects whose name starts with
' ServerObject (" " = all), and the cash-register sales without an invoice, nine comma-joined fields a line.
Public Class Part042Tests

    ' Objects 2 "Shop Sofia", 3 "Store Varna". Acct 1 invoice 101 at the shop; 2 invoice 102 (type 16) at the store;
    ' 4 a receipt at the shop; 5 a sale without a receipt; 6 an invoice before the range.
    Private Shared Function NewServer(folder As String, objectName As String) As DeviceServer
        TestHost.NewDatabase()
        Dim db = GlobalData.WHPro.dbApp
        db.ExecuteNonQuery("INSERT INTO objects (ID, Code, Name) VALUES (2, '2', 'Shop Sofia'), (3, '3', 'Store Varna')")
        db.ExecuteNonQuery("INSERT INTO partners (ID, Code, Company, TaxNo, GroupID) VALUES (2, '2', 'Alfa', 'BG111', 1)")
        For Each r In {"2,1,2,2,3,12,2,2026-12-05", "2,1,2,2,2,6,1,2026-12-05", "16,2,3,2,1,12,2,2026-12-06", "2,4,2,1,4,6,1,2026-12-09",
                       "2,5,2,1,1,6,1,2026-12-09", "2,6,2,2,1,12,2,2026-11-20"}
            Dim v = r.Split(","c)
            db.ExecuteNonQuery("INSERT INTO operations (OperType, Acct, ObjectID, PartnerID, Qtty, PriceOut, VATOut, Date, GoodID, Sign, Note) VALUES (?, ?, ?, ?, ?, ?, ?, ?, 1, -1, '')",
                               v(0), v(1), v(2), v(3), v(4), v(5), v(6), v(7))
        Next
        db.ExecuteNonQuery("INSERT INTO documents (Acct, OperType, InvoiceNumber, InvoiceDate, PaymentType) VALUES (1, 2, '101', '2026-12-05', 1), " &
                           "(2, 16, '102', '2026-12-06', 2), (6, 2, '100', '2026-11-20', 1)")
        db.ExecuteNonQuery("INSERT INTO ecrreceipts (OperType, Acct, ReceiptID, ReceiptType, Total, UserID) VALUES (2, 4, 1, 1, 24, 1)")
        Dim s As DeviceServer = TestHost.Plugin("WarehouseProExportToFSD.dll", "WarehousePro Export To FSD")
        Dim e As Text.Encoding = Text.Encoding.GetEncoding(1251)
        s.ServerEncoding = e.EncodingName & " (" & e.HeaderName & ", " & e.CodePage & ")"
        s.ServerName = "p042"
        s.StartDate = New Date(2026, 12, 1)
        s.EndDate = New Date(2026, 12, 15)
        s.ServerObject = objectName
        s.GlobalExchangeFolder = folder
        Return s
    End Function

    Private Shared Function Folder() As String
        Dim f = Path.Combine(Path.GetTempPath(), "p042" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(f)
        Return f
    End Function

    Private Shared Function Export(s As DeviceServer) As String()
        Dim seen = TestHost.Answer(DialogResult.OK, Sub() s.StartWorking())
        Assert.Equal({"Информация"}, seen)
        Assert.False(s.Started)
        Return File.ReadAllLines(Path.Combine(s.GlobalExchangeFolder, "ExportSale_" & Today.ToShortDateString() & ".txt"), Text.Encoding.UTF8)
    End Function

    <Fact>
    Public Sub ExportsTheObjectsInvoicesAndReceiptsOfTheRange()
        Dim s = NewServer(Folder(), "Shop")
        GlobalData.WHPro.dbApp.ExecuteNonQuery("UPDATE partners SET Company = 'Alfa, Ltd' WHERE ID = 2")
        Assert.Equal({"101,05.12.2026,BG111,""Alfa, Ltd"",40,8,48,1,2", "4,09.12.2026,,Default,20,4,24,1,1"}, Export(s))
        Assert.Equal(ServerActiveState.Stopped, s.ServerActiveState)
    End Sub

    <Fact>
    Public Sub ASpaceForTheObjectTakesEveryObject()
        Dim s = NewServer(Folder(), " ")
        Assert.Equal({"101,05.12.2026,BG111,Alfa,40,8,48,1,2", "102,06.12.2026,BG111,Alfa,10,2,12,2,2", "4,09.12.2026,,Default,20,4,24,1,1"}, Export(s))
    End Sub

    <Fact>
    Public Sub AMissingFolderIsLoggedAndStopsTheServer()
        Dim s = NewServer(Path.Combine(Path.GetTempPath(), "p042-missing", "x"), "Shop")
        Assert.Empty(TestHost.Answer(DialogResult.OK, Sub() s.StartWorking()))
        Assert.False(s.Started)
        Assert.Equal(ServerActiveState.Stopped, s.ServerActiveState)
    End Sub
End Class
