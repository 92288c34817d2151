Option Strict Off
Imports System.Data
Imports System.Threading
Imports Enterprise.Tests
Imports JalreTia
Imports Xunit

' Part 003, barcode generator: EAN-13 codes for goods whose Barcode1 is blank, numbered on from the largest 20… code.
Public Class Part003Tests

    Private Shared Function NewServer(startType As StartTypes) As DeviceServer
        Thread.CurrentThread.CurrentUICulture = New Globalization.CultureInfo("en-US")
        TestHost.NewDatabase()
        Dim s As DeviceServer = TestHost.Plugin("WarehouseProBarcodeGenerator.dll", "WarehousePro Barcode Generator")
        Dim e As Text.Encoding = Text.Encoding.GetEncoding(1251)
        s.ServerEncoding = e.EncodingName & " (" & e.HeaderName & ", " & e.CodePage & ")"
        s.StartTypeSendData = startType
        s.SendDataInterval = 1
        s.Initialize()
        Return s
    End Function

    Private Shared Function AddGood(name As String, barcode As String) As Integer
        Dim db = GlobalData.WHPro.dbApp
        db.ExecuteNonQuery("INSERT INTO goods (Code, Name, BarCode1, GroupID) VALUES (?, ?, ?, 1)", name, name, barcode)
        Return CInt(db.ExecuteScalar("SELECT MAX(ID) FROM goods"))
    End Function

    Private Shared Function Barcode(id As Integer) As String
        Return GlobalData.WHPro.dbApp.ExecuteScalar("SELECT BarCode1 FROM goods WHERE ID = ?", id).ToString()
    End Function

    Private Shared Sub WaitFor(check As Func(Of Boolean), seconds As Integer)
        Dim until As DateTime = DateTime.Now.AddSeconds(seconds)
        While Not check() AndAlso DateTime.Now < until
            Thread.Sleep(100)
        End While
    End Sub

    <Fact>
    Public Sub StartRunsOnceNumbersOnFromLargest20CodeAndStops()
        Dim s = NewServer(StartTypes.WithServerStart)
        Dim a = AddGood("A", " "), b = AddGood("B", " ")
        Dim kept = AddGood("C", "4800001")
        AddGood("D", "2000000000152")
        AddGood("E", "20ABC")           ' not a number: counts as 0
        GlobalData.WHPro.dbApp.ExecuteNonQuery("UPDATE goods SET BarCode1 = ' ' WHERE ID = 1")
        s.StartWorking()
        Assert.True(s.Started)
        WaitFor(Function() Not s.Started, 15)
        Assert.False(s.Started)
        Assert.Equal("2000000000169", Barcode(a))
        Assert.Equal("2000000000176", Barcode(b))
        Assert.Equal("4800001", Barcode(kept))
        Assert.Equal(" ", Barcode(1))   ' ID 1 is never given a code
        Assert.Contains(",2" & " barcode(s) generated", s.ServerMessage)
    End Sub

    <Fact>
    Public Sub WithoutA20CodeNumberingStartsAtTheBase()
        Dim s = NewServer(StartTypes.WithServerStart)
        Dim a = AddGood("A", " ")
        s.StartWorking()
        WaitFor(Function() Not s.Started, 15)
        Assert.Equal("2000000000022", Barcode(a))
    End Sub

    <Fact>
    Public Sub TimedModesRunAtTheSetTimeAndKeepRunning()
        For Each mode In {StartTypes.EveryDayAtExactTime, StartTypes.ExactDateTime}
            Dim s = NewServer(mode)
            Dim a = AddGood("A", " ")
            s.TimeToSendData = DateTime.Now.AddSeconds(3)
            s.StartWorking()
            Thread.Sleep(1500)
            Assert.Equal(" ", Barcode(a))
            WaitFor(Function() Barcode(a) <> " ", 10)
            Assert.Equal("2000000000022", Barcode(a))
            Assert.True(s.Started)
            s.StopWorking()
        Next
    End Sub

    <Fact>
    Public Sub CycleRepeatsEveryInterval()
        Dim s = NewServer(StartTypes.Cycle)
        s.StartWorking()
        Dim timer As Timers.Timer = CType(s.GetType().GetField("_myTimer", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(s), Timers.Timer)
        Assert.Equal(60000.0, timer.Interval)
        timer.Interval = 300
        Dim a = AddGood("A", " ")
        WaitFor(Function() Barcode(a) <> " ", 10)
        Dim b = AddGood("B", " ")
        WaitFor(Function() Barcode(b) <> " ", 10)
        ' stopped while a run writes 400 codes: the run ends and the timer stays stopped
        GlobalData.WHPro.dbApp.ExecuteNonQuery("WITH RECURSIVE n(i) AS (SELECT 1 UNION ALL SELECT i + 1 FROM n WHERE i < 400) INSERT INTO goods (Code, Name, BarCode1, GroupID) SELECT 'M' || i, 'M', ' ', 1 FROM n")
        Dim last = CInt(GlobalData.WHPro.dbApp.ExecuteScalar("SELECT MAX(ID) FROM goods"))
        WaitFor(Function() Barcode(last - 399) <> " ", 10)
        s.StopWorking()
        WaitFor(Function() Barcode(last) <> " ", 30)
        Thread.Sleep(500)
        Assert.False(timer.Enabled)
        Assert.Equal("2000000000022", Barcode(a))
        Assert.Equal("2000000000039", Barcode(b))
    End Sub

    <Theory>
    <InlineData("400638133393", 1)>
    <InlineData("590123412345", 7)>
    <InlineData("200000000001", 5)>
    <InlineData("200000000006", 0)>
    Public Sub CheckDigitIsEan13(body As String, digit As Integer)
        Dim s As Object = TestHost.Plugin("WarehouseProBarcodeGenerator.dll", "WarehousePro Barcode Generator")
        Assert.Equal(digit, s.ChecksumEAN13(body))
    End Sub
End Class
