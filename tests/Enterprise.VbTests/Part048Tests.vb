Option Strict Off
Imports System.IO
Imports System.Threading
Imports Enterprise.Tests
Imports JalreTia
Imports Xunit

' Part 048, light advertising: file0.txt..file7.txt in the exchange folder, each one line made from the template
' StringOption0..7 (or the "FooterN= " rows of ApplicationLog), <itemname>/<itemprice> taking the next good.
Public Class Part048Tests

    Private Shared Function NewServer(startType As StartTypes, folder As String) As DeviceServer
        TestHost.NewDatabase()
        Dim db = GlobalData.WHPro.dbApp
        db.ExecuteNonQuery("INSERT INTO goodsgroups (ID, Name, Code) VALUES (2, 'Drinks', '002')")
        db.ExecuteNonQuery("INSERT INTO goods (Code, Name, PriceOut2, GroupID) VALUES ('W', 'Water', 1.5, 2), ('J', 'Juice', 2.25, -2), ('B', 'Bread', 0.9, 1)")
        Dim s As DeviceServer = TestHost.Plugin("WarehouseProLightAdvertising.dll", "WarehousePro Light Advertising")
        Dim e As Text.Encoding = Text.Encoding.GetEncoding(1251)
        s.ServerEncoding = e.EncodingName & " (" & e.HeaderName & ", " & e.CodePage & ")"
        s.StartTypeGetData = startType
        s.GetDataInterval = 1
        s.GlobalExchangeFolder = folder
        s.GoodsIDField = GoodIDFields.Name
        s.GoodsGroup = "Drinks"
        s.StringOption0 = "<itemname> <itemprice>"
        s.StringOption1 = "Today <today>: <itemname> for <itemprice>"
        s.StringOption2 = "<itemname>!"
        s.StringOption3 = "Week <currentweek>, <nextmonth>"
        For i = 4 To 7
            CallByName(s, "StringOption" & i, CallType.Let, "Line " & i)
        Next
        Return s
    End Function

    Private Shared Function NewFolder() As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "p048" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    Private Shared Function Line(folder As String, n As Integer) As String
        Return File.ReadAllText(Path.Combine(folder, "file" & n & ".txt")).TrimEnd(ControlChars.Cr, ControlChars.Lf)
    End Function

    <Fact>
    Public Sub AtStartWritesTheEightFilesFromTheTemplatesAndStops()
        Dim dir = NewFolder()
        Dim s = NewServer(StartTypes.WithServerStart, dir)
        s.StartWorking()
        Assert.False(s.Started)
        Assert.Equal("Water 1.5", Line(dir, 0))
        Assert.Equal("Today " & Today.ToString("dd.MM.yyyy") & ": Juice for 2.25", Line(dir, 1))
        Assert.Equal("!", Line(dir, 2))       ' the group has no third good: the tags go
        Dim monday = Today.AddDays(1 - CInt(Today.DayOfWeek))
        Assert.Equal("Week " & monday.ToString("dd.MM.yyyy") & " - " & monday.AddDays(6).ToString("dd.MM.yyyy") & ", " &
                     Today.AddMonths(1).ToString("MMMM", Globalization.CultureInfo.InvariantCulture).ToLower(), Line(dir, 3))
        Assert.Equal("Line 7", Line(dir, 7))
    End Sub

    <Fact>
    Public Sub SettingsFromDatabaseTakeFootersAndGroupCodeFromTheLog()
        Dim dir = NewFolder()
        Dim s = NewServer(StartTypes.WithServerStart, dir)
        s.BoolOption0 = True
        s.GoodsGroup = "nothing"
        GlobalData.WHPro.dbApp.ExecuteNonQuery("INSERT INTO applicationlog (Message, MessageSource) VALUES " &
            "('Footer0= Now <itemname>', 'Light Advertising system'), ('Footer5= Only <itemprice>', 'Light Advertising system'), " &
            "('Footer1= not mine', 'Other'), ('GoodGroup: 001', 'Light Advertising system')")
        s.StartWorking()
        Assert.Equal("Now Default", Line(dir, 0))
        Assert.Equal("Only <itemprice>", Line(dir, 5))   ' the price tag alone is left as it is
        Assert.Equal("", Line(dir, 1))
    End Sub

    <Fact>
    Public Sub WithoutAFolderTheServerStopsWithAMessage()
        Dim s = NewServer(StartTypes.WithServerStart, "")
        s.StartWorking()
        Assert.False(s.Started)
        Assert.Equal("There is no set location for files!", s.ServerMessage)
    End Sub

    <Fact>
    Public Sub TimedModesRegenerateAtTheShownTime()
        For Each mode In {StartTypes.EveryDayAtExactTime, StartTypes.ExactDateTime}
            Dim dir = NewFolder()
            Dim s = NewServer(mode, dir)
            s.TimeToGetData = DateTime.Now.AddSeconds(2)
            s.TimeToSendData = DateTime.Now.AddHours(-3)
            s.StartWorking()
            Thread.Sleep(1000)
            Assert.False(File.Exists(Path.Combine(dir, "file0.txt")))
            Thread.Sleep(2500)
            Assert.Equal("Water 1.5", Line(dir, 0))
            Assert.True(s.Started)
            s.StopWorking()
        Next
    End Sub

    <Fact>
    Public Sub CycleRegeneratesOnEveryTick()
        Dim dir = NewFolder()
        Dim s = NewServer(StartTypes.Cycle, dir)
        s.StartWorking()
        Dim timer = CType(s.GetType().GetField("_myTimer", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(s), Timers.Timer)
        Assert.Equal(60000.0, timer.Interval)
        timer.Interval = 300
        Dim until = DateTime.Now.AddSeconds(10)
        While Not File.Exists(Path.Combine(dir, "file7.txt")) AndAlso DateTime.Now < until
            Thread.Sleep(100)
        End While
        Thread.Sleep(200)
        GlobalData.WHPro.dbApp.ExecuteNonQuery("UPDATE goods SET Name = 'Tea' WHERE Code = 'W'")
        until = DateTime.Now.AddSeconds(10)
        While Line(dir, 0) <> "Tea 1.5" AndAlso DateTime.Now < until
            Thread.Sleep(100)
        End While
        s.StopWorking()
        Assert.Equal("Tea 1.5", Line(dir, 0))
    End Sub
End Class
