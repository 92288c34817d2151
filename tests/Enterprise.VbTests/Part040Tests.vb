Option Strict Off
Imports System.Data
Imports System.Threading
Imports Enterprise.Tests
Imports JalreTia
Imports Xunit

' Part 040, clear obligations: for the partners of the chosen groups, each sale (OperType 2/16) at the server's
' object whose payments leave a debt gets one payment row that settles it, all in one transaction.
Public Class Part040Tests

    ' Debts at object 2 "Shop": A (group VIP) 100 due - 40 paid on doc 1; B (VIP) 50 on doc 2; D (Default) 20 on doc 3;
    ' A 10 - 10 on doc 4 (settled); A 30 on doc 5 at object 1; a delivery (OperType 1) to B of 70.
    Private Shared Function NewServer(startType As StartTypes) As DeviceServer
        TestHost.NewDatabase()
        Dim db = GlobalData.WHPro.dbApp
        db.ExecuteNonQuery("INSERT INTO objects (ID, Code, Name) VALUES (2, '2', 'Shop')")
        db.ExecuteNonQuery("INSERT INTO partnersgroups (ID, Code, Name) VALUES (2, '002', 'VIP')")
        db.ExecuteNonQuery("INSERT INTO partners (ID, Code, Company, GroupID) VALUES (2, 'A', 'A', 2), (3, 'B', 'B', 2), (4, 'D', 'D', 1)")
        For Each r In {"1,2,2,100,-1,2", "1,2,2,40,1,2", "2,16,3,50,-1,2", "3,2,4,20,-1,2", "4,2,2,10,-1,2", "4,2,2,10,1,2", "5,2,2,30,-1,1", "6,1,3,70,-1,2"}
            Dim v = r.Split(","c)
            db.ExecuteNonQuery("INSERT INTO payments (Acct, OperType, PartnerID, Qtty, Mode, Sign, Date, UserID, ObjectID, Type, EndDate) " &
                               "VALUES (?, ?, ?, ?, ?, 1, '2026-11-02', 1, ?, 1, '2026-11-20')", v(0), v(1), v(2), v(3), v(4), v(5))
        Next
        Dim s As DeviceServer = TestHost.Plugin("WarehouseProClearObligations.dll", "WarehousePro Clear Obligations")
        Dim e As Text.Encoding = Text.Encoding.GetEncoding(1251)
        s.ServerEncoding = e.EncodingName & " (" & e.HeaderName & ", " & e.CodePage & ")"
        s.StartTypeSendData = startType
        s.SendDataInterval = 1
        s.PartnersGroupsList = "VIP"
        s.ServerObject = "Shop"
        Return s
    End Function

    ' The rows the part wrote: Acct, OperType, PartnerID, Qtty, ObjectID, EndDate.
    Private Shared Function Settled() As String
        Dim t = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT Acct, OperType, PartnerID, Qtty, Mode, Sign, ObjectID, Type, EndDate FROM payments " &
                                                      "WHERE TransactionNumber = 'Payed in MUC' ORDER BY Acct").Tables(0)
        Return String.Join(";", t.Rows.Cast(Of DataRow)().Select(Function(r) String.Join(",", r(0), r(1), r(2), r(3), r(4), r(5), r(6), r(7), CDate(r(8)).ToString("yyyy-MM-dd"))))
    End Function

    Private Shared Sub WaitUntilStopped(s As DeviceServer)
        Dim until = DateTime.Now.AddSeconds(10)
        While s.Started AndAlso DateTime.Now < until
            Thread.Sleep(100)
        End While
    End Sub

    <Fact>
    Public Sub AtStartSettlesTheGroupsDebtsAtTheObjectOnceAndStops()
        Dim s = NewServer(StartTypes.WithServerStart)
        s.StartWorking()
        WaitUntilStopped(s)
        Assert.False(s.Started)
        Assert.Equal("1,2,2,60,1,1,2,1,2026-11-20;2,16,3,50,1,1,2,1,2026-11-20", Settled())
        Assert.Equal("Settled 2 documents for sum:110", s.ServerMessage)
        Dim left = GlobalData.WHPro.dbApp.ExecuteScalar("SELECT SUM(Qtty * Mode * Sign) FROM payments WHERE Acct IN (1, 2) AND ObjectID = 2")
        Assert.Equal(0.0, CDbl(left))
    End Sub

    <Fact>
    Public Sub AnUnknownObjectFallsBackToObjectOneAndNoGroupMeansAll()
        Dim s = NewServer(StartTypes.WithServerStart)
        s.ServerObject = "Nowhere"
        s.PartnersGroupsList = ""
        s.StartWorking()
        WaitUntilStopped(s)
        Assert.Equal("5,2,2,30,1,1,1,1,2026-11-20", Settled())
    End Sub

    <Fact>
    Public Sub AFailingRowRollsBackTheWholeRunAndStops()
        Dim s = NewServer(StartTypes.WithServerStart)
        GlobalData.WHPro.dbApp.ExecuteNonQuery("UPDATE payments SET EndDate = NULL WHERE Acct = 2")
        s.StartWorking()
        WaitUntilStopped(s)
        Assert.False(s.Started)
        Assert.Equal("", Settled())
        Assert.StartsWith("Error: ", s.ServerMessage)
    End Sub

    <Fact>
    Public Sub CycleSettlesNewDebtsOnEachTick()
        Dim s = NewServer(StartTypes.Cycle)
        s.StartWorking()
        Dim timer = CType(s.GetType().GetField("_myTimer", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(s), Timers.Timer)
        Assert.Equal(60000.0, timer.Interval)
        timer.Interval = 300
        Dim until = DateTime.Now.AddSeconds(10)
        While Settled() = "" AndAlso DateTime.Now < until
            Thread.Sleep(100)
        End While
        GlobalData.WHPro.dbApp.ExecuteNonQuery("INSERT INTO payments (Acct, OperType, PartnerID, Qtty, Mode, Sign, Date, UserID, ObjectID, Type, EndDate) " &
                                               "VALUES (7, 2, 3, 5.5, -1, 1, '2026-11-03', 1, 2, 1, '2026-11-21')")
        until = DateTime.Now.AddSeconds(10)
        While Not Settled().Contains("7,2,3,5.5") AndAlso DateTime.Now < until
            Thread.Sleep(100)
        End While
        Assert.True(s.Started)
        s.StopWorking()
        Assert.EndsWith(";7,2,3,5.5,1,1,2,1,2026-11-21", Settled())
        ' a tick's run that ends after the stop does not start the timer again
        s.GetType().GetMethod("ClearObligations", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(s, Nothing)
        Assert.False(timer.Enabled)
    End Sub

    <Fact>
    Public Sub TimedModesSettleAtTheSetTime()
        For Each mode In {StartTypes.EveryDayAtExactTime, StartTypes.ExactDateTime}
            Dim s = NewServer(mode)
            s.TimeToSendData = DateTime.Now.AddSeconds(2)
            s.StartWorking()
            Thread.Sleep(1000)
            Assert.Equal("", Settled())
            Thread.Sleep(2500)
            Assert.StartsWith("1,2,2,60", Settled())
            Assert.True(s.Started)
            s.StopWorking()
        Next
    End Sub
End Class
