Option Strict Off
Imports System.Data
Imports System.IO
Imports System.Windows.Forms
Imports Enterprise.Tests
Imports JalreTia
Imports Xunit

' Part 050, monthly bonuses: partners of the group in StringOption0 whose turnover (sales 2/16, StartDate..EndDate)
' lies strictly inside a tier of Bonuses.txt get that tier's value (sum) or that percent of it, as an advance
' payment (OperType 36) and a line of AddedBonuses_<date>.txt.
Public Class Part050Tests

    Private folder As String

    ' A new database with partners A (300), B (1000 + 200 on consignment), C (500) in group VIP and D (800) in Default;
    ' the plug-in made in a new current folder holding tiers (Nothing: the plug-in writes its default file).
    Private Function NewServer(startType As StartTypes, Optional tiers As String = Nothing) As DeviceServer
        TestHost.NewDatabase()
        Dim db = GlobalData.WHPro.dbApp
        db.ExecuteNonQuery("INSERT INTO partnersgroups (ID, Code, Name) VALUES (2, '002', 'VIP')")
        db.ExecuteNonQuery("INSERT INTO partners (ID, Code, Company, Phone, GroupID) VALUES (2, 'A', 'A', '111', 2), (3, 'B', 'B', '222', 2), (4, 'C', 'C', '333', 2), (5, 'D', 'D', '444', 1)")
        For Each r In {"2,2,2,150,''", "2,3,1,1000,''", "16,3,1,200,NULL", "2,3,1,5000,'77'", "2,4,1,500,''", "2,5,1,800,''"}
            db.ExecuteNonQuery("INSERT INTO operations (OperType, Acct, PartnerID, GoodID, ObjectID, Qtty, PriceOut, Note, Date) VALUES (" &
                               r.Split(","c)(0) & ", 1, " & r.Split(","c)(1) & ", 1, 1, " & r.Split(","c)(2) & ", " & r.Split(","c)(3) & ", " & r.Split(","c)(4) & ", '2026-11-10')")
        Next
        db.ExecuteNonQuery("INSERT INTO operations (OperType, Acct, PartnerID, GoodID, ObjectID, Qtty, PriceOut, Note, Date) VALUES (2, 9, 2, 1, 1, 1, 900, '', '2026-10-31')")
        folder = Path.Combine(Path.GetTempPath(), "p050" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        If tiers IsNot Nothing Then File.WriteAllText(Path.Combine(folder, "Bonuses.txt"), tiers)
        Dim old As String = Environment.CurrentDirectory
        Environment.CurrentDirectory = folder
        Dim s As DeviceServer
        Try
            s = TestHost.Plugin("WarehouseProPartnersAndMonthlyBonuses.dll", "WarehousePro Partners And Monthly Bonuses")
        Finally
            Environment.CurrentDirectory = old
        End Try
        Dim e As Text.Encoding = Text.Encoding.GetEncoding(1251)
        s.ServerEncoding = e.EncodingName & " (" & e.HeaderName & ", " & e.CodePage & ")"
        s.StartTypeSendData = startType
        s.SendDataInterval = 1
        s.GlobalExchangeFolder = folder
        s.StringOption0 = "VIP"
        s.OptionList = "Sum;"
        For i = 1 To 8                 ' the grid gives "" for a value not filled in, which the run refuses
            CallByName(s, "StringOption" & i, CallType.Let, CStr(i * 10))
        Next
        s.StartDate = New DateTime(2026, 11, 1)
        s.EndDate = New DateTime(2026, 11, 30)
        Return s
    End Function

    Private Shared Function Bonuses() As String
        Dim t = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT PartnerID, Qtty, Mode, Sign, Acct, TransactionNumber FROM payments WHERE OperType = 36 ORDER BY PartnerID").Tables(0)
        Return String.Join(";", t.Rows.Cast(Of DataRow)().Select(Function(r) String.Join(",", r.ItemArray)))
    End Function

    <Fact>
    Public Sub AtStartPaysTheTierSumsWritesTheReportAndStops()
        Dim s = NewServer(StartTypes.WithServerStart)
        s.StartWorking()
        Assert.False(s.Started)
        Assert.Equal("0.01-500,500.01-1000,1000.01-1500,1500.01-2000,2000.01-3000,3000.01-4000,4000.01-5000,5000.01-6000",
                     File.ReadAllText(Path.Combine(folder, "Bonuses.txt")).Trim())
        Assert.Equal("2,10,1,1,0,Месечни бонуси;3,30,1,1,0,Месечни бонуси", Bonuses())   ' C at exactly 500 and D get none
        Dim report = Directory.GetFiles(folder, "AddedBonuses_*.txt").Single()
        Assert.Equal({"Total,Company,Phone,Bonus", "300,A,111,10", "1200,B,222,30"}, File.ReadAllLines(report, Text.Encoding.GetEncoding(1251)))
        Assert.Equal("Successfully added bonuses for selected period", s.ServerMessage)
    End Sub

    ' Run under a decimal comma: the fractional bonus of C (12.5) is paid and reported all the same.
    <Fact>
    Public Sub PercentModePaysThatShareOfTheTurnoverFromAnExistingTierFile()
        Dim s = NewServer(StartTypes.WithServerStart, "0.01-400,400.01-2000")
        s.OptionList = "Percent from turnover;"
        s.StringOption1 = "5" : s.StringOption2 = "2,5"
        Assert.True(s._StringOption2)
        Assert.False(s._StringOption3)
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("bg-BG")
        Try
            s.StartWorking()
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        Assert.Equal("0.01-400,400.01-2000", File.ReadAllText(Path.Combine(folder, "Bonuses.txt")))
        Assert.Equal("2,15,1,1,0,Месечни бонуси;3,30,1,1,0,Месечни бонуси;4,12.5,1,1,0,Месечни бонуси", Bonuses())
        Assert.Contains("500,C,333,12.5", File.ReadAllLines(Directory.GetFiles(folder, "AddedBonuses_*.txt").Single()))
    End Sub

    ' A tier file of nine ranges: A's turnover lies in the ninth, which pays its own value.
    <Fact>
    Public Sub TheNinthTierPaysItsValue()
        Dim s = NewServer(StartTypes.WithServerStart, "0.01-1,1.01-2,2.01-3,3.01-4,4.01-5,5.01-6,6.01-7,7.01-8,8.01-400")
        s.StringOption9 = "90"
        s.StartWorking()
        Assert.Equal("2,90,1,1,0,Месечни бонуси", Bonuses())
    End Sub

    <Fact>
    Public Sub TheChargeTypeListOffersSumAndPercent()
        Dim s = NewServer(StartTypes.WithServerStart)
        s.Initialize()
        Assert.Equal({"Sum", "Percent from turnover"}, GlobalData.ListViewOption.Items.Cast(Of ListViewItem)().Select(Function(i) i.Text).ToArray())
    End Sub

    <Fact>
    Public Sub WithoutAChargeTypeNothingIsPaidAndTheServerStops()
        Dim s = NewServer(StartTypes.WithServerStart)
        s.OptionList = ""
        Dim seen = TestHost.Answer(DialogResult.OK, Sub() s.StartWorking())
        Assert.Single(seen)
        Assert.False(s.Started)
        Assert.Equal("", Bonuses())
    End Sub

    <Fact>
    Public Sub AnEmptyTierValueStopsTheRunWithAnError()
        Dim s = NewServer(StartTypes.WithServerStart)
        s.StringOption4 = ""
        s.StartWorking()
        Assert.False(s.Started)
        Assert.StartsWith("An error has occurred", s.ServerMessage)
        Assert.Equal("", Bonuses())
    End Sub

    <Fact>
    Public Sub CycleTakesTheShownInterval()
        Dim s = NewServer(StartTypes.Cycle)
        s.SendDataInterval = 3
        s.GetDataInterval = 7
        s.StartWorking()
        Dim timer = CType(s.GetType().GetField("_myTimer", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(s), Timers.Timer)
        Assert.Equal(180000.0, timer.Interval)
        timer.Interval = 300
        Dim until = DateTime.Now.AddSeconds(10)
        While s.Started AndAlso DateTime.Now < until
            Threading.Thread.Sleep(100)
        End While
        Assert.False(s.Started)
        Assert.Equal("2,10,1,1,0,Месечни бонуси;3,30,1,1,0,Месечни бонуси", Bonuses())
    End Sub
End Class
