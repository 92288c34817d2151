Option Strict Off
Imports System.IO
Imports System.Windows.Forms
Imports Enterprise.Tests
Imports JalreTia
Imports Xunit

' Part 002, export to Rival: the sales documents (2, 16, 26, 27) of a date range at the objects whose name starts
' with ServerObject, and the sales without a document, as "^"-terminated lines in ExportRival_<short date>.txt.
Public Class Part002Tests

    ' Objects 2 "Shop Sofia", 3 "Store Varna". Acct 1 sale (invoice 101) and 2 credit note (102, paid by card) at the
    ' shop; 3 a sale at the store; 4 a sale without a document (paid by card); 5 a sale before the range.
    Private Shared Function NewServer(folder As String) As DeviceServer
        TestHost.NewDatabase()
        Dim db = GlobalData.WHPro.dbApp
        db.ExecuteNonQuery("INSERT INTO objects (ID, Code, Name) VALUES (2, '2', 'Shop Sofia'), (3, '3', 'Store Varna')")
        db.ExecuteNonQuery("INSERT INTO partners (ID, Code, Company, City, Bulstat, TaxNo, GroupID) VALUES (2, '2', 'Alfa', 'Sofia', '111', 'BG111', 1), (3, '3', 'Бета ЕООД', 'Varna', '222', 'BG222', 1)")
        For Each r In {"2,1,2,2,3,12,2,2026-12-05", "2,1,2,2,2,6,1,2026-12-05", "27,2,2,3,1,6,1,2026-12-08", "2,3,3,2,1,12,2,2026-12-06",
                       "2,4,2,1,4,6,1,2026-12-09", "2,5,2,2,1,12,2,2026-11-20"}
            Dim v = r.Split(","c)
            db.ExecuteNonQuery("INSERT INTO operations (OperType, Acct, ObjectID, PartnerID, Qtty, PriceOut, VATOut, Date, GoodID, Sign, Note) VALUES (?, ?, ?, ?, ?, ?, ?, ?, 1, -1, '')",
                               v(0), v(1), v(2), v(3), v(4), v(5), v(6), v(7))
        Next
        db.ExecuteNonQuery("INSERT INTO documents (Acct, OperType, InvoiceNumber, InvoiceDate, PaymentType) VALUES (1, 2, '101', '2026-12-05', 1), " &
                           "(2, 27, '102', '2026-12-08', 3), (3, 2, '103', '2026-12-06', 1), (5, 2, '100', '2026-11-20', 1)")
        db.ExecuteNonQuery("INSERT INTO payments (Acct, OperType, PartnerID, Qtty, Mode, Sign, Type) VALUES (4, 2, 1, 20, 1, 1, 3)")
        Dim s As DeviceServer = TestHost.Plugin("WarehouseProExportToRival.dll", "WarehousePro Export To Rival")
        Dim e As Text.Encoding = Text.Encoding.GetEncoding(1251)
        s.ServerEncoding = e.EncodingName & " (" & e.HeaderName & ", " & e.CodePage & ")"
        s.ServerName = "p002"
        s.StartDate = New Date(2026, 12, 1)
        s.EndDate = New Date(2026, 12, 15)
        s.ServerObject = "Shop"
        s.GlobalExchangeFolder = folder
        Return s
    End Function

    Private Shared Function Folder() As String
        Dim f = Path.Combine(Path.GetTempPath(), "p002" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(f)
        Return f
    End Function

    Private Shared Function Export(s As DeviceServer) As String
        Dim seen = TestHost.Answer(DialogResult.OK, Sub() s.StartWorking())
        Assert.Equal({"Информация"}, seen)
        Assert.False(s.Started)
        Return File.ReadAllText(Path.Combine(s.GlobalExchangeFolder, "ExportRival_" & Today.ToShortDateString() & ".txt"), Text.Encoding.Default)
    End Function

    <Fact>
    Public Sub ExportsTheRangesSalesAtTheObjectsWithMappedPaymentTypes()
        Dim s = NewServer(Folder())
        Assert.Equal("1^1^101^20261205^40^8^111^BG111^Alfa^Sofia^" & vbCrLf &
                     "3^2^102^20261208^-5^-1^222^BG222^Бета ЕООД^Varna^" & vbCrLf &
                     "4^1^4^20261209^20^4^^^Default^^" & vbCrLf, Export(s))
    End Sub

    <Fact>
    Public Sub AlternativeUnloadTakesThePaymentTypesFromTheData()
        Dim s = NewServer(Folder())
        s.AlternativeUnload = True
        Assert.Equal("1^1^101^20261205^40^8^111^BG111^Alfa^Sofia^" & vbCrLf &
                     "3^3^102^20261208^-5^-1^222^BG222^Бета ЕООД^Varna^" & vbCrLf &
                     "4^3^4^20261209^20^4^^^Default^^" & vbCrLf, Export(s))
    End Sub

    <Fact>
    Public Sub NetPricesGoOutAsStored()
        Dim s = NewServer(Folder())
        GlobalData.WHPro.config.VATPrice = False
        Assert.StartsWith("1^1^101^20261205^48^8^", Export(s))
    End Sub

    <Fact>
    Public Sub AMissingFolderIsLoggedAndStopsTheServer()
        Dim s = NewServer(Path.Combine(Path.GetTempPath(), "p002-missing", "x"))
        Dim seen = TestHost.Answer(DialogResult.OK, Sub() s.StartWorking())
        Assert.Empty(seen)
        Assert.False(s.Started)
        Assert.Equal(ServerActiveState.Stopped, s.ServerActiveState)
    End Sub
End Class
