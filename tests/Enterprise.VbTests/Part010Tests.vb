Option Strict Off
Imports System.Data
Imports System.Linq
Imports System.Threading
Imports Enterprise.Tests
Imports JalreTia
Imports Xunit

' Part 010, merge operations: a day's paid, uninvoiced sales, production and raw materials merged into grouped rows,
' the cash book netted, the window logged in ApplicationLog and, in automatic mode, chosen from it.
Public Class Part010Tests
    Private Shared ReadOnly Day As Date = Date.Today.AddMonths(-6)

    Private Shared ReadOnly Property Db As Telbebex.Data.Database
        Get
            Return GlobalData.WHPro.dbApp
        End Get
    End Property

    Private Shared Sub Row(operType As Integer, acct As Integer, goodId As Integer, qtty As Double, Optional sign As Integer = -1, Optional partner As Integer = 1)
        Db.ExecuteNonQuery("INSERT INTO operations (OperType, Acct, GoodID, PartnerID, ObjectID, OperatorID, Qtty, Sign, PriceIn, PriceOut, VATIn, VATOut, Discount, CurrencyID, CurrencyRate, [Date], Lot, LotID, Note, SrcDocID, UserID, UserRealTime) " &
                           "VALUES (?, ?, ?, ?, 1, 1, ?, ?, 1, 2, 0.2, 0.4, 0, 1, 1, ?, ' ', 1, ' ', 0, 1, ?)", operType, acct, goodId, partner, qtty, sign, Day, Day)
    End Sub

    Private Shared Sub Payment(acct As Integer, mode As Integer, qtty As Double)
        Db.ExecuteNonQuery("INSERT INTO payments (Acct, OperType, PartnerID, Qtty, [Mode], Sign, [Date], UserID, ObjectID, [Type], TransactionNumber, EndDate, UserRealTime) " &
                           "VALUES (?, 2, 1, ?, ?, 1, ?, 1, 1, 1, '', ?, ?)", acct, qtty, mode, Day, Day, Day)
    End Sub

    ' Sales 10 and 11 paid, 12 part paid, 13 invoiced; production 20 and 21 (good 4 from good 5); cash book of objects 1 and 2.
    Private Shared Sub NewDatabase()
        TestHost.NewDatabase()
        Db.ExecuteNonQuery("INSERT INTO goods (Code, Name) VALUES ('A', 'A'), ('B', 'B'), ('P', 'P'), ('M', 'M')")
        Row(2, 10, 2, 2) : Row(2, 10, 3, 1) : Payment(10, -1, 6) : Payment(10, 1, 6)
        Row(2, 11, 2, 3) : Payment(11, -1, 6) : Payment(11, 1, 6)
        Row(2, 12, 2, 1) : Payment(12, -1, 2) : Payment(12, 1, 1)
        Row(2, 13, 2, 1) : Payment(13, -1, 2) : Payment(13, 1, 2)
        Db.ExecuteNonQuery("INSERT INTO documents (Acct, OperType, InvoiceNumber) VALUES (13, 2, '0000000001')")
        Db.ExecuteNonQuery("INSERT INTO ecrreceipts (OperType, Acct, ReceiptID, ReceiptType, UserID) VALUES (2, 10, 1, 0, 1)")
        Row(6, 20, 4, 1, 1) : Row(5, 20, 5, 0.5) : Row(6, 21, 4, 2, 1) : Row(5, 21, 5, 1)
        For Each c In {"1 7 1 100", "1 5 -1 30", "2 7 1 10", "2 5 -1 40"}
            Dim v = c.Split(" "c)
            Db.ExecuteNonQuery("INSERT INTO cashbook ([Date], [Desc], OperType, Sign, Profit, UserID, ObjectID) VALUES (?, 'x', ?, ?, ?, 1, ?)", Day, CInt(v(1)), CInt(v(2)), CDbl(v(3)), CInt(v(0)))
        Next
    End Sub

    Private Shared Function NewServer(options As String, Optional automatic As Boolean = False) As DeviceServer
        Thread.CurrentThread.CurrentUICulture = New Globalization.CultureInfo("en-US")
        Dim s As DeviceServer = TestHost.Plugin("WarehouseProMergeOperations.dll", "WarehousePro Merge Operations")
        Dim e As Text.Encoding = Text.Encoding.GetEncoding(1251)
        s.ServerEncoding = e.EncodingName & " (" & e.HeaderName & ", " & e.CodePage & ")"
        s.StartTypeSendData = StartTypes.WithServerStart
        s.StartDate = Day : s.EndDate = Day
        s.AlternativeUnload = automatic
        s.OptionList = options
        s.Initialize()
        Return s
    End Function

    Private Shared Function Run(options As String, Optional automatic As Boolean = False) As DeviceServer
        Dim s = NewServer(options, automatic)
        s.StartWorking()
        Assert.False(s.Started)
        Return s
    End Function

    Private Shared Function Rows(sql As String, ParamArray values() As Object) As String()
        Return Db.ExecuteDataset(sql, values).Tables(0).Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray)).ToArray()
    End Function

    Private Shared Function Log() As String()
        Return Rows("SELECT Message FROM applicationlog WHERE MessageSource = 'Utility Center Merge Operations' ORDER BY ID")
    End Function

    <Fact>
    Public Sub MergesPaidUninvoicedSalesWithTheirPayments()
        NewDatabase()
        Run("Sale;")
        Assert.Equal({"11 2 5 -1", "11 3 1 -1", "12 2 1 -1", "13 2 1 -1"}, Rows("SELECT Acct, GoodID, Qtty, Sign FROM operations WHERE OperType = 2 AND [Date] = ? ORDER BY Acct, GoodID", Day))
        Assert.Equal({"11 -1 12 2", "11 1 12 2", "12 -1 2 2", "12 1 1 2", "13 -1 2 2", "13 1 2 2"},
                     Rows("SELECT Acct, [Mode], Qtty, OperType FROM payments WHERE [Date] = ? ORDER BY Acct, [Mode]", Day))
        Assert.Equal(1, Rows("SELECT ID FROM ecrreceipts WHERE Acct = 11").Length)
        Assert.Equal(4, Rows("SELECT ID FROM cashbook").Length)
        Assert.Equal({"Merge operations," & Day.ToString("dd.MM.yyyy") & ">" & Day.ToString("dd.MM.yyyy")}, Log())
    End Sub

    <Fact>
    Public Sub MergesProductionAndRawMaterials()
        NewDatabase()
        Run("Production;")
        Assert.Equal({"5 21 5 1.5 -1", "6 21 4 3 1"}, Rows("SELECT OperType, Acct, GoodID, Qtty, Sign FROM operations WHERE OperType IN (5, 6) AND [Date] = ? ORDER BY OperType", Day))
        Assert.Equal(5, Rows("SELECT ID FROM operations WHERE OperType = 2").Length)
    End Sub

    <Fact>
    Public Sub NetsTheCashBookPerObjectOnlyWithSales()
        NewDatabase()
        Run("Cashbook;")
        Assert.Equal(4, Rows("SELECT ID FROM cashbook").Length)
        Run("Sale;Cashbook;")
        Assert.Equal({"1 7 1 70", "2 5 -1 30"}, Rows("SELECT ObjectID, OperType, Sign, Profit FROM cashbook WHERE [Date] = ? ORDER BY ObjectID", Day))
        ' a fractional total on a thread of a decimal-comma culture
        Db.ExecuteNonQuery("INSERT INTO cashbook ([Date], [Desc], OperType, Sign, Profit, UserID, ObjectID) VALUES (?, 'x', 7, 1, 0.5, 1, 1)", Day)
        Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("bg-BG")
        Try
            Run("Sale;Cashbook;")
        Finally
            Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
        End Try
        Assert.Equal({"1 7 1 70.5", "2 5 -1 30"}, Rows("SELECT ObjectID, OperType, Sign, Profit FROM cashbook WHERE [Date] = ? ORDER BY ObjectID", Day))
    End Sub

    <Fact>
    Public Sub UncheckedTypesNoLongerRunOnTheSameServer()
        NewDatabase()
        Dim s = NewServer("Production;")
        s.StartWorking()
        Row(6, 22, 4, 1, 1) : Row(6, 23, 4, 1, 1)
        s.OptionList = "Sale;"
        s.StartWorking()
        Assert.Equal({"21 3", "22 1", "23 1"}, Rows("SELECT Acct, Qtty FROM operations WHERE OperType = 6 ORDER BY Acct"))
    End Sub

    <Fact>
    Public Sub AutomaticModeTakesTheWindowAfterTheLoggedOne()
        NewDatabase()
        Db.ExecuteNonQuery("INSERT INTO applicationlog (Message, UserID, MessageSource) VALUES (?, 1, 'Utility Center Merge Operations')",
                           "Merge operations," & Day.AddDays(-7).ToString("dd.MM.yyyy") & ">" & Day.ToString("dd.MM.yyyy"))
        Dim s = NewServer("Sale;", True)
        Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")   ' as on the timer's threads
        s.StartWorking()
        Assert.Equal(Day, s.StartDate)
        Assert.Equal(Day.AddDays(7), s.EndDate)
        Assert.Equal("Merge operations," & Day.ToString("dd.MM.yyyy") & ">" & Day.AddDays(7).ToString("dd.MM.yyyy"), Log().Last())
        Assert.Equal(4, Rows("SELECT ID FROM operations WHERE OperType = 2").Length)
    End Sub

    <Fact>
    Public Sub AutomaticModeStartsAtTheFirstDayAndSkipsRecentWindows()
        NewDatabase()
        Dim s = NewServer("Sale;", True)
        s.OptionList1 = "12 months;"
        s.StartWorking()
        Assert.Equal(Day, s.StartDate)
        Assert.Empty(Log())
        Assert.Equal(5, Rows("SELECT ID FROM operations WHERE OperType = 2").Length)
        Run("Sale;", True)
        Assert.Equal(1, Log().Length)
        Assert.Equal(4, Rows("SELECT ID FROM operations WHERE OperType = 2").Length)
    End Sub

    <Fact>
    Public Sub AutomaticModeWithoutOperationsStopsWithAMessage()
        TestHost.NewDatabase()
        Dim s = Run("Sale;", True)
        Assert.Equal("Няма операции за избраните типове данни...", s.ServerMessage)
        Assert.Empty(Log())
    End Sub

    <Fact>
    Public Sub TimedModeRunsAtTheSetTime()
        NewDatabase()
        Dim s = NewServer("Production;")
        s.StartTypeSendData = StartTypes.EveryDayAtExactTime
        s.TimeToSendData = DateTime.Now.AddSeconds(2)
        s.StartWorking()
        Dim until = DateTime.Now.AddSeconds(8)
        While Log().Length = 0 AndAlso DateTime.Now < until
            Thread.Sleep(200)
        End While
        s.StopWorking()
        Assert.Equal({"6 21 4 3 1"}, Rows("SELECT OperType, Acct, GoodID, Qtty, Sign FROM operations WHERE OperType = 6"))
    End Sub
End Class
