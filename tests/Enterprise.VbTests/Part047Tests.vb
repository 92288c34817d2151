Option Strict Off
Imports System.Data
Imports System.Threading
Imports Enterprise.Tests
Imports JalreTia
Imports Telbebex.Common.CommonModule
Imports Xunit

' Part 047, global production: per object, one production document (OperType 23) for the recipe goods of the
' chosen groups whose stock is negative, unless a component of the recipe is short too; then the purchase prices.
Public Class Part047Tests

    ' Groups Kitchen (2) and Bar (3); recipes: 2 Soup = 1 Stock + 0.5 Salt, 1 Stock = 2 Salt; Cocktail (Bar) has none.
    ' Store of object 1: Soup -4, Stock stockQtty, Salt 10, Cocktail -1; object 2 "Shop": Soup -1, Stock 1.
    Private Shared Function NewServer(startType As StartTypes, stockQtty As Double) As DeviceServer
        TestHost.NewDatabase()
        Dim db = GlobalData.WHPro.dbApp
        db.ExecuteNonQuery("INSERT INTO objects (ID, Code, Name) VALUES (2, '2', 'Shop')")
        db.ExecuteNonQuery("INSERT INTO goodsgroups (ID, Name, Code) VALUES (2, 'Kitchen', '002'), (3, 'Bar', '003')")
        db.ExecuteNonQuery("INSERT INTO goods (ID, Code, Name, PriceIn, PriceOut2, IsRecipe, GroupID) VALUES " &
                           "(2, 'SO', 'Soup', 0, 6, -1, 2), (3, 'ST', 'Stock', 1.5, 3, -1, -2), (4, 'SA', 'Salt', 0.2, 1, 0, 2), (5, 'CO', 'Cocktail', 0, 9, -1, 3)")
        For Each r In {"21,1,2,2", "20,1,3,1", "20,1,4,0.5", "21,2,3,1", "20,2,4,2"}
            db.ExecuteNonQuery("INSERT INTO operations (OperType, Acct, GoodID, Qtty, ObjectID, Sign, PriceIn, Lot, Date) VALUES (" & r & ", 1, 0, 0, ' ', '2026-01-01')")
        Next
        db.ExecuteNonQuery("INSERT INTO store (ObjectID, GoodID, Qtty, Price, Lot) VALUES (1, 2, -4, 2, ' '), (1, 3, ?, 1.5, ' '), (1, 4, 10, 0.2, ' '), (1, 5, -1, 4, ' '), (2, 2, -1, 2, ' '), (2, 3, 1, 1.5, ' ')", stockQtty)
        Dim s As DeviceServer = TestHost.Plugin("WarehouseProGlobalProduction.dll", "WarehousePro Global Production")
        Dim e As Text.Encoding = Text.Encoding.GetEncoding(1251)
        s.ServerEncoding = e.EncodingName & " (" & e.HeaderName & ", " & e.CodePage & ")"
        s.StartTypeSendData = startType
        s.SendDataInterval = 1
        s.GoodsGroupList = "Kitchen;"
        s.AlternativeUnload = True
        Return s
    End Function

    ' The production rows (the products, or with 22 the ingredients taken): Acct, ObjectID, GoodID, Qtty, PriceIn, PriceOut.
    Private Shared Function Produced(Optional operType As Integer = TOperType.ProductionOutput) As String
        Dim t = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT Acct, ObjectID, GoodID, Qtty, PriceIn, PriceOut FROM operations WHERE OperType = ? ORDER BY Acct, GoodID",
                                                      operType).Tables(0)
        Return String.Join(";", t.Rows.Cast(Of DataRow)().Select(Function(r) String.Join(",", r.ItemArray)))
    End Function

    Private Shared Function Stock(objectId As Integer, goodId As Integer) As Double
        Return CDbl(GlobalData.WHPro.dbApp.ExecuteScalar("SELECT Qtty FROM store WHERE ObjectID = ? AND GoodID = ?", objectId, goodId))
    End Function

    <Fact>
    Public Sub AtStartProducesTheShortRecipesOfTheGroupsOneDocumentPerObjectAndStops()
        Dim s = NewServer(StartTypes.WithServerStart, 5)
        s.StartWorking()
        Assert.False(s.Started)
        ' Soup's cost from its recipe: (1 x 1.5 + 0.5 x 0.2) / 2 = 0.8; Cocktail is in another group
        Assert.Equal("1,1,2,4,0.8,6;2,2,2,1,0.8,6", Produced())
        Assert.Equal(0.0, Stock(1, 2))
        Assert.Equal(0.0, Stock(2, 2))
        ' The ingredients leave the store as OperType 22 rows of the document: 4 Soup take 2 Stock and 1 Salt.
        Assert.Equal("1,1,3,2,1.5,3;1,1,4,1,0.2,1;2,2,3,0.5,1.5,3;2,2,4,0.25,0.2,1", Produced(22))
        Assert.Equal(3.0, Stock(1, 3))
        Assert.Equal(9.0, Stock(1, 4))
        Assert.Equal(-1.0, Stock(1, 5))
        Assert.Equal("Global production was carried out successfully." & vbCrLf & "2 document(s)", s.ServerMessage)
    End Sub

    <Fact>
    Public Sub ARecipeWithAShortComponentWaitsForTheNestedPass()
        Dim s = NewServer(StartTypes.WithServerStart, -3)
        s.GoodsGroupList = ""          ' no list: every group, Cocktail too
        s.StartWorking()
        Assert.Equal("1,1,3,3,0.4,3;1,1,5,1,4,9;2,2,2,1,0.8,6", Produced())
        Assert.Equal(-4.0, Stock(1, 2))

        ' Nested: Stock first, then Soup, whose 4 take 2 Stock, then those 2 Stock.
        s = NewServer(StartTypes.WithServerStart, -3)
        s.BoolOption0 = True
        s.StartWorking()
        Assert.Equal("1,1,3,3,0.4,3;2,2,2,1,0.8,6;3,1,2,4,0.8,6;4,1,3,2,0.4,3", Produced())
        Assert.Equal(0.0, Stock(1, 2))
        Assert.Equal(0.0, Stock(1, 3))
    End Sub

    <Fact>
    Public Sub AnObjectWhoseRecipesAllWaitGetsNoDocumentAndTheRunGoesOn()
        Dim s = NewServer(StartTypes.WithServerStart, 5)
        ' Salt short in the Shop: its Soup waits, the Shop's document stays empty
        GlobalData.WHPro.dbApp.ExecuteNonQuery("INSERT INTO store (ObjectID, GoodID, Qtty, Price, Lot) VALUES (2, 4, -1, 0.2, ' ')")
        Assert.Empty(TestHost.Answer(Windows.Forms.DialogResult.OK, Sub() s.StartWorking()))
        ' the run goes on to the price recalculation and the summary of the one document saved
        Assert.EndsWith(vbCrLf & "1 document(s)", s.ServerMessage)
    End Sub

    <Fact>
    Public Sub DuplicateGroupNamesStopTheRunWithoutDocuments()
        Dim s = NewServer(StartTypes.WithServerStart, 5)
        GlobalData.WHPro.dbApp.ExecuteNonQuery("INSERT INTO goodsgroups (Name, Code) VALUES ('Bar', '004')")
        s.StartWorking()
        Assert.False(s.Started)
        Assert.StartsWith("In the database exists duplicated names of groups", s.ServerMessage)
        Assert.Equal("", Produced())
    End Sub

    <Fact>
    Public Sub CycleProducesOnEachTick()
        Dim s = NewServer(StartTypes.Cycle, 5)
        s.StartWorking()
        Dim timer = CType(s.GetType().GetField("_myTimer", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(s), Timers.Timer)
        Assert.Equal(60000.0, timer.Interval)
        timer.Interval = 300
        Dim until = DateTime.Now.AddSeconds(10)
        ' the stock is changed once the tick is over (its thread uses the same database connection)
        While (Produced() = "" OrElse s.ServerActiveState <> ServerActiveState.Idle) AndAlso DateTime.Now < until
            Thread.Sleep(100)
        End While
        GlobalData.WHPro.dbApp.ExecuteNonQuery("UPDATE store SET Qtty = -2 WHERE ObjectID = 1 AND GoodID = 2")
        until = DateTime.Now.AddSeconds(10)
        While Not Produced().Contains("3,1,2,2") AndAlso DateTime.Now < until
            Thread.Sleep(100)
        End While
        Assert.True(s.Started)
        s.StopWorking()
        Assert.EndsWith(";3,1,2,2,0.8,6", Produced())
    End Sub
End Class
