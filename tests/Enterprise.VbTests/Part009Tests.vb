Option Strict Off
Imports System.Data
Imports System.Linq
Imports System.Threading
Imports Enterprise.Tests
Imports JalreTia
Imports Xunit

' Part 009, goods optimizer: flags goods by stock, deletes goods without operations, flags recipes, one option per run.
Public Class Part009Tests
    Private Const ByStock As String = "Marking of goods as frequently used;"
    Private Const Deleted As String = "Mark items as deleted;"

    Private Shared ReadOnly Property Db As Telbebex.Data.Database
        Get
            Return GlobalData.WHPro.dbApp
        End Get
    End Property

    Private Shared Function AddGood(name As String, groupId As Integer, recipe As Integer) As Integer
        Db.ExecuteNonQuery("INSERT INTO goods (Code, Name, GroupID, IsRecipe, IsVeryUsed, Deleted) VALUES (?, ?, ?, ?, 7, 7)", name, name, groupId, recipe)
        Return CInt(Db.ExecuteScalar("SELECT MAX(ID) FROM goods"))
    End Function

    ' Groups G1 (2) and G2 (3), object Shop2 (2). Stocked: 5 at object 1, 0 at Shop2; Empty: 0; Other: 3 at Shop2;
    ' Lonely: no stock, no operations; Cake: a recipe with operations and no stock.
    Private Shared Sub NewDatabase()
        TestHost.NewDatabase()
        Db.ExecuteNonQuery("INSERT INTO goodsgroups (Name, Code) VALUES ('G1', '002'), ('G2', '003')")
        Db.ExecuteNonQuery("INSERT INTO objects (Code, Name, GroupID, Deleted) VALUES ('2', 'Shop2', 1, 0)")
        AddGood("Stocked", 2, 0) : AddGood("Empty", 2, 0) : AddGood("Other", 3, 0) : AddGood("Lonely", 3, 0) : AddGood("Cake", 2, -1)
        Db.ExecuteNonQuery("INSERT INTO store (ObjectID, GoodID, Qtty) VALUES (1, 2, 5), (2, 2, 0), (1, 3, 0), (2, 4, 3)")
        Db.ExecuteNonQuery("INSERT INTO operations (OperType, Acct, GoodID, Qtty) VALUES (1, 1, 2, 5), (1, 1, 3, 1), (1, 1, 4, 3), (21, 1, 6, 1)")
    End Sub

    Private Shared Function NewServer(options As String, startType As StartTypes) As DeviceServer
        Thread.CurrentThread.CurrentUICulture = New Globalization.CultureInfo("en-US")
        Dim s As DeviceServer = TestHost.Plugin("WarehouseProGoodsOptimizer.dll", "WarehousePro Goods Optimizer")
        Dim e As Text.Encoding = Text.Encoding.GetEncoding(1251)
        s.ServerEncoding = e.EncodingName & " (" & e.HeaderName & ", " & e.CodePage & ")"
        s.OptionList = options
        s.StartTypeSendData = startType
        s.Initialize()
        Return s
    End Function

    Private Shared Function Run(options As String, Optional serverObject As String = "", Optional groups As String = "") As DeviceServer
        Dim s = NewServer(options, StartTypes.WithServerStart)
        s.ServerObject = serverObject
        s.GoodsGroupList = groups
        s.StartWorking()
        Assert.False(s.Started)
        Return s
    End Function

    ' Column values of goods 2..6 (Stocked, Empty, Other, Lonely, Cake).
    Private Shared Function Flags(column As String) As Integer()
        Return Db.ExecuteDataset("SELECT " & column & " FROM goods WHERE ID > 1 ORDER BY ID").Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CInt(r(0))).ToArray()
    End Function

    <Fact>
    Public Sub MarksGoodsFrequentlyUsedByStock()
        NewDatabase()
        Dim s = Run(ByStock)
        Assert.Equal({-1, 0, -1, 7, 7}, Flags("IsVeryUsed"))
        Assert.Equal("Marked 2 items as frequently used " & vbNewLine & "Marked 1 items as used ", s.ServerMessage)
    End Sub

    <Fact>
    Public Sub MarksByTheStockOfTheServerObjectOnly()
        NewDatabase()
        Run(ByStock, "Shop2")
        Assert.Equal({0, 7, -1, 7, 7}, Flags("IsVeryUsed"))
    End Sub

    <Fact>
    Public Sub MarksGoodsDeletedByStock()
        NewDatabase()
        Run(Deleted)
        Assert.Equal({0, -1, 0, 7, 7}, Flags("Deleted"))
    End Sub

    <Fact>
    Public Sub DeletesGoodsWithoutOperations()
        NewDatabase()
        Dim s = Run("Delete goods without operations;")
        Assert.Equal({7, 7, 7, -1, 7}, Flags("Deleted"))
        Assert.Equal(-1, CInt(Db.ExecuteScalar("SELECT Deleted FROM goods WHERE ID = 1")))   ' the default good has none either
        Assert.Equal("2 items deleted ", s.ServerMessage)
    End Sub

    <Fact>
    Public Sub MarksRecipesFrequentlyUsed()
        NewDatabase()
        Dim s = Run("Mark all recipes as frequently used;")
        Assert.Equal({7, 7, 7, 7, -1}, Flags("IsVeryUsed"))
        Assert.Equal("Marked 1 items as frequently used ", s.ServerMessage)
    End Sub

    <Fact>
    Public Sub GoodsGroupListLimitsTheGoodsChanged()
        NewDatabase()
        Run(Deleted, "", "G1;")
        Assert.Equal({0, -1, 7, 7, 7}, Flags("Deleted"))
    End Sub

    <Fact>
    Public Sub RefusesWhenAGroupNameRepeatsOrTwoOptionsAreChosen()
        NewDatabase()
        Db.ExecuteNonQuery("INSERT INTO goodsgroups (Name, Code) VALUES ('G1', '004')")
        Dim s = Run(Deleted)
        Assert.StartsWith("In the database exists duplicated names", s.ServerMessage)
        Db.ExecuteNonQuery("DELETE FROM goodsgroups WHERE Code = '004'")
        Run(ByStock & Deleted)
        Assert.Equal({7, 7, 7, 7, 7}, Flags("Deleted"))
        Assert.Equal({7, 7, 7, 7, 7}, Flags("IsVeryUsed"))
    End Sub

    <Fact>
    Public Sub TimedModeRunsAtTheSetTime()
        NewDatabase()
        Dim s = NewServer(Deleted, StartTypes.EveryDayAtExactTime)
        s.TimeToSendData = DateTime.Now.AddSeconds(2)
        s.StartWorking()
        Dim until = DateTime.Now.AddSeconds(8)
        While Flags("Deleted")(1) <> -1 AndAlso DateTime.Now < until
            Thread.Sleep(200)
        End While
        Assert.True(s.Started)
        s.StopWorking()
        Assert.Equal({0, -1, 0, 7, 7}, Flags("Deleted"))
    End Sub

    <Fact>
    Public Sub AnErrorInATimedRunStopsTheServerAndItsTimer()
        NewDatabase()
        Db.ExecuteNonQuery("DROP TABLE goodsgroups")
        Dim s = NewServer(Deleted, StartTypes.EveryDayAtExactTime)
        s.TimeToSendData = DateTime.Now.AddSeconds(2)
        s.StartWorking()
        Dim until = DateTime.Now.AddSeconds(8)
        While Not If(s.ServerMessage, "").StartsWith("Error:") AndAlso DateTime.Now < until
            Thread.Sleep(200)
        End While
        Dim timer = CType(s.GetType().GetField("_myTimer", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(s), Timers.Timer)
        Assert.StartsWith("Error:", s.ServerMessage)
        Assert.False(timer.Enabled)
        Assert.Equal(ServerActiveState.Stopped, s.ServerActiveState)
    End Sub
End Class
