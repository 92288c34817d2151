Option Strict Off
Imports System.IO
Imports System.Windows.Forms
Imports Enterprise.Tests
Imports JalreTia
Imports Xunit

' Part 044, export to Pharma Store: the sale lines of one invoice (StringOption0) at one object to <invoice>.S$$,
' "^"-terminated fields. Its own trial gate shows "Test version!" on every start and, from April to December of
' 2013 and any later year, refuses the run (with the message of an unsupported database) and writes nothing.
Public Class Part044Tests

    ' Invoice 0000000101 at "Pharmacy 1": 3 x Aspirin at 12 (VAT 2) less 20 %, lot L1; 2 x Vitamin at 6 (VAT 1).
    ' Invoice 0000000102 at the same object.
    Private Shared Function NewServer() As DeviceServer
        TestHost.NewDatabase()
        Dim db = GlobalData.WHPro.dbApp
        db.ExecuteNonQuery("INSERT INTO objects (ID, Code, Name) VALUES (2, '2', 'Pharmacy 1')")
        db.ExecuteNonQuery("INSERT INTO goods (ID, Code, Name, Measure1, GroupID, TaxGroup) VALUES (2, 'A1', 'Aspirin', 'box', 1, 1), (3, 'V1', 'Vitamin', 'pcs', 1, 1)")
        db.ExecuteNonQuery("INSERT INTO lots (ID, SerialNo, EndDate) VALUES (1, 'L1', '2027-06-30')")
        db.ExecuteNonQuery("INSERT INTO operations (OperType, Acct, ObjectID, GoodID, Qtty, PriceOut, VATOut, Discount, Lot, LotID, PartnerID, Date, Sign) VALUES " &
                           "(2, 1, 2, 2, 3, 12, 2, 20, 'L1', 1, 1, '2026-12-05', -1), (2, 1, 2, 3, 2, 6, 1, 0, '', NULL, 1, '2026-12-05', -1), " &
                           "(2, 2, 2, 2, 1, 12, 2, 0, '', NULL, 1, '2026-12-06', -1)")
        db.ExecuteNonQuery("INSERT INTO documents (Acct, OperType, InvoiceNumber, InvoiceDate, PaymentType) VALUES (1, 2, '0000000101', '2026-12-05', 1), (2, 2, '0000000102', '2026-12-06', 1)")
        Dim s As DeviceServer = TestHost.Plugin("WarehouseProExportToPharmaStore.dll", "WarehousePro Export To Pharma Store")
        Dim e As Text.Encoding = Text.Encoding.GetEncoding(1251)
        s.ServerEncoding = e.EncodingName & " (" & e.HeaderName & ", " & e.CodePage & ")"
        s.ServerName = "p044"
        s.StringOption0 = "0000000101"
        s.ServerObject = "Pharmacy 1"
        s.GlobalExchangeFolder = Path.Combine(Path.GetTempPath(), "p044" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(s.GlobalExchangeFolder)
        Return s
    End Function

    <Fact>
    Public Sub ExportsTheInvoiceOnlyWhereTheTrialGateLetsItRun()
        Dim s = NewServer()
        Dim seen = TestHost.Answer(DialogResult.OK, Sub() s.StartWorking())
        Assert.False(s.Started)
        Assert.Equal(ServerActiveState.Stopped, s.ServerActiveState)
        Dim file = Path.Combine(s.GlobalExchangeFolder, "0000000101.S$$")
        If Today.Month > 3 Then
            Assert.Equal("Внимание", seen(1))
            Assert.False(IO.File.Exists(file))
        Else
            Assert.Equal("Информация", seen(1))
            Assert.Equal("A1^Aspirin^3^box^12.5^10^" & New Date(2027, 6, 30).ToString() & "^L1^^21.88^" & vbCrLf &
                         "V1^Vitamin^2^pcs^5^5^^^^8.75^" & vbCrLf, IO.File.ReadAllText(file))
        End If
        Assert.Equal(2, seen.Count)
    End Sub
End Class
