Option Strict Off
Imports System.IO
Imports System.Linq
Imports System.Reflection
Imports System.Windows.Forms
Imports Enterprise.Tests
Imports JalreTia
Imports Xunit

' Part 041, electronic points: the point scripts of EpointsScripts.xml (credit an amount to the partners of a group,
' take it back, settle their sales), run by the plug-in on their day; the script list of the settings grid; the script
' editor. Form1 and the group choice read SQL Server through SqlClient and are not run here.
Public Class Part041Tests

    Private Const Name As String = "WarehousePro Electronic Points"

    ' Groups 2 "002" Club (Alice 2, Bob 3) and 3 "002001" Club Gold (Carol 4); sales owed: Alice 50, Bob 20, Carol 30.
    Private Shared Sub Seed()
        TestHost.NewDatabase()
        Dim db = GlobalData.WHPro.dbApp
        db.ExecuteNonQuery("INSERT INTO partnersgroups (ID, Code, Name) VALUES (2, '002', 'Club'), (3, '002001', 'Club Gold')")
        db.ExecuteNonQuery("INSERT INTO partners (ID, Code, Company, GroupID, Deleted) VALUES (2, 'A', 'Alice', 2, 0), (3, 'B', 'Bob', 2, 0), (4, 'C', 'Carol', 3, 0)")
        For Each r In {"10,2,50", "11,3,20", "12,4,30"}
            Dim v = r.Split(","c)
            db.ExecuteNonQuery("INSERT INTO payments (Acct, OperType, PartnerID, Qtty, Mode, Sign, Date, UserID, ObjectID, Type, TransactionNumber, EndDate) VALUES (?, 2, ?, ?, -1, 1, '2026-12-01', 1, 1, 1, '', '2026-12-01')",
                               v(0), v(1), v(2))
        Next
    End Sub

    ' EpointsScripts.xml as the editor writes it: one row per step (ID, name, group code, sum, event code, action code).
    Private Shared Function ScriptTable() As DataTable
        Dim t As New DataTable("Scripts")
        For Each c In {"ID:Int16", "ScriptName:String", "Priority:Int16", "StepName:String", "HiddenPartnersGroups:String", "PartnersGroups:String", "Suma:Double", "Action:Int16", "Opertype:Int16"}
            t.Columns.Add(c.Split(":"c)(0), Type.GetType("System." & c.Split(":"c)(1)))
        Next
        Return t
    End Function

    Private Shared Function ScriptFile(ParamArray steps() As String) As String
        Dim t = ScriptTable()
        For Each s In steps
            Dim v = s.Split(","c)
            t.Rows.Add(v(0), v(1), 1, "step", v(2), "group", v(3), v(4), v(5))
        Next
        Dim f = Path.Combine(Path.GetTempPath(), "p041" & Guid.NewGuid().ToString("N") & ".xml")
        t.WriteXml(f)
        Return f
    End Function

    Private Shared Function Server(file As String, scripts As String) As Object
        Dim s As Object = TestHost.Plugin("WarehouseProElectronicPoints.dll", Name)
        s.filename = file
        s.Initialize()
        Dim e As Text.Encoding = Text.Encoding.GetEncoding(1251)
        s.ServerEncoding = e.EncodingName & " (" & e.HeaderName & ", " & e.CodePage & ")"
        s.BoolOption9 = True
        s.OptionList = scripts
        s.StartTypeGetData = StartTypes.WithServerStart
        Return s
    End Function

    Private Shared Function Balances() As String
        Dim l As New List(Of String)
        For Each r As DataRow In GlobalData.WHPro.dbApp.ExecuteDataset("SELECT OperType, PartnerID, SUM(Qtty * Mode * Sign) FROM payments GROUP BY OperType, PartnerID ORDER BY OperType, PartnerID").Tables(0).Rows
            l.Add(r(0) & "/" & r(1) & ":" & r(2))
        Next
        Return String.Join(" ", l)
    End Function

    Private Shared ReadOnly Steps As String() = {"1,Bonus,002,25,1,1", "2,Settle,002,0,1,3", "3,Reset,002,0,1,2", "4,Monthly,002,100,9,1", "5,Other,002001,7,1,1"}

    <Fact>
    Public Sub RunsTheCheckedScriptsOfTheDayOnTheirGroup()
        Seed()
        Dim s = Server(ScriptFile(Steps), "Bonus;Settle;Monthly")
        s.StartWorking()
        Assert.False(s.Started)
        ' Bonus credits 25 (and Monthly 100 on the first of the month) to the group's own partners, not Carol of
        ' 002001; Settle pays their open sales.
        Dim bonus = If(Today.Day = 1, 125, 25)
        Assert.Equal("2/2:0 2/3:0 2/4:-30 36/2:" & bonus & " 36/3:" & bonus, Balances())
        s = Server(ScriptFile(Steps), "Reset")
        s.StartWorking()
        Assert.Equal("2/2:0 2/3:0 2/4:-30 36/2:0 36/3:0", Balances())
    End Sub

    <Fact>
    Public Sub ListsEachScriptOnceForTheSettingsGrid()
        TestHost.NewDatabase()
        Server(ScriptFile(Steps(0), "1,Bonus,002001,5,1,1", Steps(1)), "")
        Assert.Equal({"Bonus", "Settle"}, GlobalData.ListViewOption.Items.Cast(Of ListViewItem).Select(Function(i) i.Text).ToArray())
        Server(Path.Combine(Path.GetTempPath(), "p041none.xml"), "")
        Assert.Equal("No scripts", GlobalData.ListViewOption.Items(0).Text)
    End Sub

    <Fact>
    Public Sub RunsNothingWithoutACheckedScriptOrOnAnotherDatabaseThanSqlServer()
        Seed()
        Dim s = Server(ScriptFile(Steps), "")
        Assert.Equal(1, TestHost.Answer(DialogResult.OK, Sub() s.StartWorking()).Count)
        Assert.False(s.Started)
        Dim folder = Path.GetDirectoryName(TestHost.NewDatabase())
        MakeDatabase.WarehouseDatabase.WriteAppConfig(folder, "warehouse", "Access")
        GetType(GlobalData).GetField("_whproInitComplete", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, False)
        GlobalData.WHProInit(False)
        s = Server(ScriptFile(Steps), "Bonus")
        Assert.Equal(1, TestHost.Answer(DialogResult.OK, Sub() s.StartWorking()).Count)
        Assert.Equal(0, GlobalData.WHPro.dbApp.ExecuteScalar("SELECT COUNT(*) FROM payments"))
    End Sub

    ' The editor: a new script's steps are written with the codes of the chosen event and action; a step without a
    ' partners group is refused. The group tree is read from SQL Server and stays empty here (its message is answered).
    <Fact>
    Public Sub SavesANewScriptWithTheCodesOfItsEventAndAction()
        TestHost.NewDatabase()
        Dim file = Path.Combine(Path.GetTempPath(), "p041" & Guid.NewGuid().ToString("N") & ".xml")
        Dim asm = Assembly.LoadFrom(Path.Combine(TestHost.Out, "DeviceDrivers", "WarehouseProElectronicPoints.dll"))
        Dim f As Object = Activator.CreateInstance(asm.GetType("WarehouseProElectronicPoints.Scripts"))
        f.filename = file
        f.Server = "np:none" ' a named pipe: SqlClient refuses it at once (there is no SQL Server here)
        f.Language = "en"
        TestHost.Answer(DialogResult.OK, Sub() f.Show())
        Dim find = Function(n As String) CObj(CType(f, Form).Controls.Find(n, True)(0))
        find("ButtNew").PerformClick()
        find("BoxName").Text = "Tuesday reset"
        Dim dgv As DataGridView = find("DGV")
        Dim r = dgv.Rows(dgv.Rows.Add())
        r.Cells(2).Value = "first"
        r.Cells(5).Value = 0.0
        r.Cells(6).Value = "Tuesday"
        r.Cells(7).Value = "Reset the amounts"
        Assert.Equal(1, TestHost.Answer(DialogResult.OK, Sub() find("buttSave").PerformClick()).Count)
        Assert.False(IO.File.Exists(file))
        r.Cells(3).Value = "002"
        r.Cells(4).Value = "Club"
        find("buttSave").PerformClick()
        Dim t = ScriptTable()
        t.ReadXml(file)
        Dim row = t.Rows(0)
        Assert.Equal({"Tuesday reset", "002", "3", "2"}, {row("ScriptName"), row("HiddenPartnersGroups"), row("Action").ToString, row("Opertype").ToString})
        ' Saved again unchanged after Edit, the script keeps its codes; Delete takes it out of the file.
        find("ButtEdit").PerformClick()
        Assert.Empty(TestHost.Answer(DialogResult.OK, Sub() find("buttSave").PerformClick()))
        t = ScriptTable()
        t.ReadXml(file)
        Assert.Equal({"3", "2"}, {t.Rows.Cast(Of DataRow).Single()("Action").ToString, t.Rows(0)("Opertype").ToString})
        Assert.Single(TestHost.Answer(DialogResult.Yes, Sub() find("ButtDelete").PerformClick()))
        t = ScriptTable()
        t.ReadXml(file)
        Assert.Equal(0, t.Rows.Count)
        CType(f, Form).Dispose()
    End Sub
End Class
