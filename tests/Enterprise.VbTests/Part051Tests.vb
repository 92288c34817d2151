Option Strict Off
Imports System.IO
Imports System.Threading
Imports Enterprise.Tests
Imports JalreTia
Imports Xunit

' Part 051, SQL scheduler: the statements in StringOption0..9 run on schedule; one holding "select" (any case) is written
' to <current folder>\Query<N>_<date>.csv (code page 1251), any other is executed.
Public Class Part051Tests

    Private Shared Function NewServer(startType As StartTypes) As DeviceServer
        TestHost.NewDatabase()
        Dim s As DeviceServer = TestHost.Plugin("WarehouseProSQLScheduler.dll", "WarehousePro SQL Scheduler")
        Dim e As Text.Encoding = Text.Encoding.GetEncoding(1251)
        s.ServerEncoding = e.EncodingName & " (" & e.HeaderName & ", " & e.CodePage & ")"
        s.StartTypeSendData = startType
        s.SendDataInterval = 1
        Return s
    End Function

    ' Runs action with a new empty current folder; gives the folder.
    Private Shared Function InFolder(action As Action) As String
        Dim old As String = Environment.CurrentDirectory
        Dim dir As String = Path.Combine(Path.GetTempPath(), "p051" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Environment.CurrentDirectory = dir
        Try
            action()
        Finally
            Environment.CurrentDirectory = old
        End Try
        Return dir
    End Function

    Private Shared Function Count(sql As String) As Integer
        Return CInt(GlobalData.WHPro.dbApp.ExecuteScalar(sql))
    End Function

    <Fact>
    Public Sub AtStartRunsTheStatementsInOrderWritesSelectsToCsvAndStops()
        Dim s = NewServer(StartTypes.WithServerStart)
        s.StringOption0 = "insert into goodsgroups (Name, Code) values ('Drinks', '002')"
        s.StringOption1 = "SELECT ID, Name from goodsgroups order by ID"   ' in any case
        s.StringOption2 = "abc"                       ' three characters or fewer: skipped
        s.StringOption5 = "delete from nosuchtable"   ' fails; the rest still run
        s.StringOption9 = "update goodsgroups set Name = 'Тест' where Code = '002'"
        s.StringOption8 = "select Name, Code from goodsgroups where ID = 1 union all select 'Wine, ""red""' || char(13) || char(10) || 'dry', '003'"
        Dim dir = InFolder(Sub() s.StartWorking())
        Assert.False(s.Started)
        Dim csv = Path.Combine(dir, "Query2_" & Today.ToString("dd.MM.yyyy") & ".csv")
        Assert.True(File.Exists(csv), String.Join(",", Directory.GetFiles(dir)))
        Assert.Equal("ID,Name" & vbCrLf & "1,Default" & vbCrLf & "2,Drinks" & vbCrLf, File.ReadAllText(csv, Text.Encoding.GetEncoding(1251)))
        Assert.Equal("Name,Code" & vbCrLf & "Default,001" & vbCrLf & """Wine, """"red""""" & vbCrLf & "dry"",003" & vbCrLf,
                     File.ReadAllText(Path.Combine(dir, "Query9_" & Today.ToString("dd.MM.yyyy") & ".csv"), Text.Encoding.GetEncoding(1251)))
        Assert.Equal(2, Directory.GetFiles(dir).Length)
        Assert.Equal(1, Count("SELECT COUNT(*) FROM goodsgroups WHERE Name = 'Тест'"))
        Assert.StartsWith("Error: delete from nosuchtable, ", s.ServerMessage)
    End Sub

    <Fact>
    Public Sub CycleRunsAgainOnEveryTick()
        Dim s = NewServer(StartTypes.Cycle)
        s.StringOption0 = "insert into goodsgroups (Name, Code) values ('G', '009')"
        s.StringOption3 = "select Code from goodsgroups where Code = '009'"
        Dim dir = InFolder(
            Sub()
                s.StartWorking()
                Dim timer = CType(s.GetType().GetField("_myTimer", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(s), Timers.Timer)
                Assert.Equal(60000.0, timer.Interval)
                timer.Interval = 300
                Dim until = DateTime.Now.AddSeconds(10)
                While Count("SELECT COUNT(*) FROM goodsgroups WHERE Code = '009'") < 2 AndAlso DateTime.Now < until
                    Thread.Sleep(100)
                End While
                s.StopWorking()
            End Sub)
        Assert.True(Count("SELECT COUNT(*) FROM goodsgroups WHERE Code = '009'") >= 2)
        Dim csv = Path.Combine(dir, "Query4_" & Today.ToString("dd.MM.yyyy") & ".csv")
        Assert.StartsWith("Code" & vbCrLf & "009" & vbCrLf, File.ReadAllText(csv))
    End Sub

    <Fact>
    Public Sub TimedModesRunOnlyAtTheSetTime()
        For Each mode In {StartTypes.EveryDayAtExactTime, StartTypes.ExactDateTime}
            Dim s = NewServer(mode)
            s.StringOption0 = "insert into goodsgroups (Name, Code) values ('T', '007')"
            s.TimeToSendData = DateTime.Now.AddSeconds(2)
            s.StartWorking()
            Thread.Sleep(1000)
            Assert.Equal(0, Count("SELECT COUNT(*) FROM goodsgroups WHERE Code = '007'"))
            Thread.Sleep(2500)
            Assert.Equal(1, Count("SELECT COUNT(*) FROM goodsgroups WHERE Code = '007'"))   ' once, though two ticks fall in that second
            Assert.True(s.Started)
            s.StopWorking()
        Next
    End Sub

    <Fact>
    Public Sub TheGridShowsTheScheduleAndTheQueries()
        Dim s As Object = NewServer(StartTypes.WithServerStart)
        Assert.True(s._StartTypeSendData AndAlso s._SendDataInterval AndAlso s._TimeToSendData AndAlso s._StringOption0 AndAlso s._StringOption9)
        Assert.False(s._StartTypeGetData)
    End Sub
End Class
