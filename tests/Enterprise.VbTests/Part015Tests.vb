Option Strict Off
Imports System.Data
Imports System.IO
Imports System.Threading
Imports System.Xml.Linq
Imports Enterprise.Tests
Imports JalreTia
Imports Xunit

' Part 015, export to WizCount: document headers with totals, payment and partner as <Telbebex><ExportData> records in
' WarehouseProExport_<yyyyMMdd-HHmmss>.xml. Without AlternativeUnload every sales/purchase document not yet marked goes
' out and gets "Marked" before its note; with it, the documents of the date range go out and nothing is marked.
Public Class Part015Tests

    ' Acct 1 sale (invoice 101, 3 x 12 and 2 x 6, paid 48 in cash), 2 purchase (5001, 10 x 8), 3 a sale already marked,
    ' 4 a sale of November (invoice 100), outside the range.
    Private Shared Function NewServer(startType As StartTypes) As DeviceServer
        TestHost.NewDatabase()
        Dim db = GlobalData.WHPro.dbApp
        db.ExecuteNonQuery("INSERT INTO partners (ID, Code, Company, City, Address, MOL, Bulstat, TaxNo, GroupID) VALUES (2, 'P2', 'Alfa', 'Sofia', 'Main 1', 'Ivan', '111', 'BG111', 1)")
        For Each r In {"2,1,3,8,12,,2026-12-05", "2,1,2,4,6,,2026-12-05", "1,2,10,8,12,,2026-12-03", "2,3,1,8,12,Marked,2026-12-06", "2,4,1,8,12,,2026-11-20"}
            Dim v = r.Split(","c)
            db.ExecuteNonQuery("INSERT INTO operations (OperType, Acct, Qtty, PriceIn, PriceOut, Note, Date, GoodID, PartnerID, ObjectID, CurrencyID, CurrencyRate, Sign) " &
                               "VALUES (?, ?, ?, ?, ?, ?, ?, 1, 2, 1, 1, 1, -1)", v(0), v(1), v(2), v(3), v(4), v(5), v(6))
        Next
        db.ExecuteNonQuery("INSERT INTO documents (Acct, OperType, InvoiceNumber, InvoiceDate, PaymentType) VALUES (1, 2, '101', '2026-12-05', 1), " &
                           "(2, 1, '5001', '2026-12-03', 1), (3, 2, '102', '2026-12-06', 1), (4, 2, '100', '2026-11-20', 1)")
        db.ExecuteNonQuery("INSERT INTO payments (Acct, OperType, PartnerID, Qtty, Mode, Sign, Type) VALUES (1, 2, 2, 48, 1, 1, 1)")
        Dim s As DeviceServer = TestHost.Plugin("WarehouseProExportToWizCount.dll", "WarehousePro Export To WizCount")
        Dim e As Text.Encoding = Text.Encoding.GetEncoding(1251)
        s.ServerEncoding = e.EncodingName & " (" & e.HeaderName & ", " & e.CodePage & ")"
        s.ServerName = "p015"
        s.StartTypeSendData = startType
        s.SendDataInterval = 5
        s.StartDate = New Date(2026, 12, 1)
        s.EndDate = New Date(2026, 12, 15)
        s.GlobalExchangeFolder = Path.Combine(Path.GetTempPath(), "p015" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(s.GlobalExchangeFolder)
        Return s
    End Function

    ' The exported records as "StockReceiptType/StockReceiptNo/DocumentType/InvoiceNo/DocTotal/VATTotal/PaymentAmount/PaymentType/PartnerName".
    Private Shared Function Exported(s As DeviceServer) As String()
        Dim files = Directory.GetFiles(s.GlobalExchangeFolder, "WarehouseProExport_*.xml")
        Return files.SelectMany(Function(f) XDocument.Load(f).Root.Elements("ExportData")).Select(
            Function(x) String.Join("/", {"StockReceiptType", "StockReceiptNo", "DocumentType", "InvoiceNo", "DocTotal", "VATTotal", "PaymentAmount", "PaymentType", "PartnerName"}.Select(Function(n) CStr(x.Element(n))))).ToArray()
    End Function

    Private Shared Function Notes() As String
        Dim t = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT Acct, Note FROM operations ORDER BY ID").Tables(0)
        Return String.Join(",", t.Rows.Cast(Of DataRow)().Select(Function(r) r(0) & ":" & r(1)))
    End Function

    Private Shared Sub WaitFor(check As Func(Of Boolean))
        Dim until = DateTime.Now.AddSeconds(10)
        While Not check() AndAlso DateTime.Now < until
            Thread.Sleep(100)
        End While
    End Sub

    <Fact>
    Public Sub AtStartExportsTheUnmarkedDocumentsOnceAndMarksThem()
        Dim s = NewServer(StartTypes.WithServerStart)
        GlobalData.WHPro.dbApp.ExecuteNonQuery("UPDATE operations SET Note = NULL WHERE Acct = 4")    ' saved without a note
        s.StartWorking()
        Assert.False(s.Started)
        Assert.Equal({"1/0000000002/1/5001/80/13.33/0/0/Alfa", "2/0000000001/1/101/48/8/48/1/Alfa", "2/0000000004/1/100/12/2/0/0/Alfa"}, Exported(s))
        Assert.Equal("1:Marked,1:Marked,2:Marked,3:Marked,4:Marked", Notes())
        Assert.Equal("Exportare cu succes 3 document(e) ", s.ServerMessage)
        s.StartWorking()
        Assert.Single(Directory.GetFiles(s.GlobalExchangeFolder))
        Assert.Equal("Exportare cu succes 0 document(e) ", s.ServerMessage)
    End Sub

    <Fact>
    Public Sub AlternativeUnloadExportsTheRangeAndMarksNothing()
        Dim s = NewServer(StartTypes.WithServerStart)
        s.AlternativeUnload = True
        s.StartWorking()
        Assert.Equal({"1/0000000002/1/5001/80/13.33/0/0/Alfa", "2/0000000001/1/101/48/8/48/1/Alfa", "2/0000000003/1/102/12/2/0/0/Alfa"}, Exported(s))
        Assert.Equal("1:,1:,2:,3:Marked,4:", Notes())
    End Sub

    Private Shared Function Timer(s As DeviceServer) As Timers.Timer
        Return CType(s.GetType().GetField("_myTimer", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(s), Timers.Timer)
    End Function

    <Fact>
    Public Sub CycleExportsEverySendDataIntervalMinutes()
        Dim s = NewServer(StartTypes.Cycle)
        s.StartWorking()
        Assert.Equal(5 * 60000.0, Timer(s).Interval)
        Timer(s).Interval = 300
        WaitFor(Function() s.ServerMessage <> "")
        Assert.True(s.Started)
        s.StopWorking()
        Assert.Equal(3, Exported(s).Length)
    End Sub

    ' The timed modes poll each second (here every 0.2 s, so that no second is missed) for the set time.
    <Fact>
    Public Sub TimedModesExportAtTheSetTime()
        For Each mode In {StartTypes.EveryDayAtExactTime, StartTypes.ExactDateTime}
            Dim s = NewServer(mode)
            s.TimeToSendData = DateTime.Now.AddSeconds(2)
            s.StartWorking()
            Assert.Equal(1000.0, Timer(s).Interval)
            Timer(s).Interval = 200
            Thread.Sleep(1000)
            Assert.Empty(Exported(s))
            WaitFor(Function() s.ServerMessage <> "")
            Assert.Equal(3, Exported(s).Length)
            s.StopWorking()
        Next
    End Sub

    <Fact>
    Public Sub AMissingFolderStopsTheServerWithTheError()
        Dim s = NewServer(StartTypes.WithServerStart)
        s.GlobalExchangeFolder = Path.Combine(s.GlobalExchangeFolder, "missing")
        s.StartWorking()
        Assert.False(s.Started)
        Assert.Equal(ServerActiveState.ServerError, s.ServerActiveState)
        Assert.StartsWith("Error:", s.ServerMessage)
    End Sub
End Class
