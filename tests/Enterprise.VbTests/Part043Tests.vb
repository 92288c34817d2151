Option Strict Off
Imports System.IO
Imports System.Windows.Forms
Imports Enterprise.Tests
Imports JalreTia
Imports Xunit

' Part 043, export to TalviNo: per document (ExportMS_<date>.csv, credit notes negated) or, with AlternativeUnload,
' per good line into four files (sales, purchases, cash and non-cash receipts); ";"-terminated fields, code page 1251.
Public Class Part043Tests

    ' Acct 1 sale (invoice 101, cash), 2 credit note (102, bank), 3 sale before the range, 4 purchase (5001), 5 and 6
    ' receipts without a document, paid in cash and by card.
    Private Shared Function NewServer(folder As String) As DeviceServer
        TestHost.NewDatabase()
        Dim db = GlobalData.WHPro.dbApp
        db.ExecuteNonQuery("INSERT INTO partners (ID, Code, Company, TaxNo, GroupID) VALUES (2, '2', 'Alfa', 'BG111', 1), (3, '3', 'Beta', 'BG222', 1)")
        db.ExecuteNonQuery("INSERT INTO goods (ID, Code, Name, Measure1, GroupID, TaxGroup) VALUES (2, 'A1', 'Aspirin', 'box', 1, 1), (3, 'V1', 'Vitamin', 'pcs', 1, 1)")
        For Each r In {"2,1,2,2,3,0,0,12,2,-1,2026-12-05", "2,1,2,3,2,0,0,6,1,-1,2026-12-05", "27,2,2,3,1,0,0,6,1,-1,2026-12-08", "2,3,2,2,1,0,0,12,2,-1,2026-11-20",
                       "1,4,3,2,10,8,1.6,0,0,1,2026-12-03", "2,5,1,3,4,0,0,6,1,-1,2026-12-09", "2,6,1,2,2,0,0,12,2,-1,2026-12-10"}
            Dim v = r.Split(","c)
            db.ExecuteNonQuery("INSERT INTO operations (OperType, Acct, PartnerID, GoodID, Qtty, PriceIn, VATIn, PriceOut, VATOut, Sign, Date, ObjectID, Note) " &
                               "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, 1, '')", v(0), v(1), v(2), v(3), v(4), v(5), v(6), v(7), v(8), v(9), v(10))
        Next
        db.ExecuteNonQuery("INSERT INTO documents (Acct, OperType, InvoiceNumber, InvoiceDate, PaymentType) VALUES (1, 2, '101', '2026-12-05', 1), " &
                           "(2, 27, '102', '2026-12-08', 2), (3, 2, '100', '2026-11-20', 1), (4, 1, '5001', '2026-12-03', 2)")
        db.ExecuteNonQuery("INSERT INTO payments (Acct, OperType, PartnerID, Qtty, Mode, Sign, Type) VALUES (5, 2, 1, 24, -1, 1, 1), (6, 2, 1, 24, -1, 1, 3)")
        Dim s As DeviceServer = TestHost.Plugin("WarehouseProExportToTalviNo.dll", "WarehousePro Export To TalviNo")
        Dim e As Text.Encoding = Text.Encoding.GetEncoding(1251)
        s.ServerEncoding = e.EncodingName & " (" & e.HeaderName & ", " & e.CodePage & ")"
        s.ServerName = "p043"
        s.StartDate = New Date(2026, 12, 1)
        s.EndDate = New Date(2026, 12, 15)
        s.GlobalExchangeFolder = folder
        Return s
    End Function

    Private Shared Function Folder() As String
        Dim f = Path.Combine(Path.GetTempPath(), "p043" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(f)
        Return f
    End Function

    Private Shared Function Read(s As DeviceServer, name As String) As String
        Return File.ReadAllText(Path.Combine(s.GlobalExchangeFolder, name & "_" & Today.ToShortDateString() & ".csv"), Text.Encoding.GetEncoding(1251))
    End Function

    <Fact>
    Public Sub ExportsOneLinePerDocumentWithCreditNotesNegated()
        Dim s = NewServer(Folder())
        Assert.Equal({"Информация"}, TestHost.Answer(DialogResult.OK, Sub() s.StartWorking()))
        Assert.False(s.Started)
        Assert.Equal("101;T;05.12.2026;0;48;40;8;0;0;0;0;Alfa;BG111;" & vbCrLf &
                     "102;P;08.12.2026;0;-6;-5;-1;0;0;0;0;Alfa;BG111;" & vbCrLf, Read(s, "ExportMS"))
        Assert.Single(Directory.GetFiles(s.GlobalExchangeFolder))
    End Sub

    <Fact>
    Public Sub AlternativeUnloadWritesGoodLinesIntoFourFiles()
        Dim s = NewServer(Folder())
        s.AlternativeUnload = True
        Assert.Equal({"Информация"}, TestHost.Answer(DialogResult.OK, Sub() s.StartWorking()))
        Assert.Equal("101;T;05.12.2026;0;36;30;6;3;0;Aspirin;A1;Alfa;BG111;" & vbCrLf &
                     "102;P;08.12.2026;0;6;5;1;1;0;Vitamin;V1;Alfa;BG111;" & vbCrLf &
                     "101;T;05.12.2026;0;12;10;2;2;0;Vitamin;V1;Alfa;BG111;" & vbCrLf, Read(s, "ExportMSInvProd"))
        Assert.Equal("5001;P;03.12.2026;0;80;64;16;10;0;Aspirin;A1;Beta;BG222;" & vbCrLf, Read(s, "ExportMSInvDost"))
        Assert.Equal("00010000012;T;15.12.2026;0;24;20;4;4;0;Vitamin;V1;Клиент в брой;999999991;" & vbCrLf, Read(s, "ExportMSReceiptsSaleCash"))
        Assert.Equal("00020000012;P;15.12.2026;0;24;20;4;2;0;Aspirin;A1;Свободни продажби с карта;999999995;" & vbCrLf, Read(s, "ExportMSReceiptsSaleNoCash"))
    End Sub

    <Fact>
    Public Sub AMissingFolderIsLoggedAndStopsTheServer()
        Dim s = NewServer(Path.Combine(Path.GetTempPath(), "p043-missing", "x"))
        Assert.Empty(TestHost.Answer(DialogResult.OK, Sub() s.StartWorking()))
        Assert.False(s.Started)
        Assert.Equal(ServerActiveState.Stopped, s.ServerActiveState)
    End Sub
End Class
