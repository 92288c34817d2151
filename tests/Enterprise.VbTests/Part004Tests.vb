Option Strict Off
Imports System.Data
Imports System.IO
Imports System.Linq
Imports Enterprise.Tests
Imports JalreTia
Imports Telbebex.Common.CommonModule
Imports Xunit

' Part 004, import/export of recipes (operation types 21 = header, 20 = component) as XML through the exchange folder.
Public Class Part004Tests

    Private Shared ReadOnly Property Db As Telbebex.Data.Database
        Get
            Return GlobalData.WHPro.dbApp
        End Get
    End Property

    Private Shared Function NewServer(folder As String) As DeviceServer
        Threading.Thread.CurrentThread.CurrentUICulture = New Globalization.CultureInfo("en-US")
        Dim s As DeviceServer = TestHost.Plugin("WarehouseProImportExportRecipes.dll", "WarehousePro Import Export Recipes")
        Dim e As Text.Encoding = Text.Encoding.GetEncoding(1251)
        s.ServerEncoding = e.EncodingName & " (" & e.HeaderName & ", " & e.CodePage & ")"
        s.GlobalExchangeFolder = folder
        s.Initialize()
        Return s
    End Function

    Private Shared Function Start(folder As String) As DeviceServer
        Dim s = NewServer(folder)
        s.StartWorking()
        Return s
    End Function

    Private Shared Function AddGood(code As String, name As String, recipe As Boolean) As Integer
        Dim g As New TGood
        g.Code = code : g.Name = name : g.Measure1 = "kg" : g.PriceIn = 1.5 : g.IsRecipe = recipe : g.GroupID = 1
        GlobalData.WHPro.goods.Good = g
        GlobalData.WHPro.goods.Add()
        Return GlobalData.WHPro.goods.Good.ID
    End Function

    Private Shared Sub AddRow(operType As Integer, acct As Integer, goodId As Integer, qtty As Double)
        Db.ExecuteNonQuery("INSERT INTO operations (OperType, Acct, GoodID, PartnerID, ObjectID, OperatorID, Qtty, Sign, PriceIn, PriceOut, VATIn, VATOut, Discount, Lot, LotID, Note) " &
                           "VALUES (?, ?, ?, 1, 1, 1, ?, 0, 1.25, 2.5, 0, 0, 0, ' ', 1, ' ')", operType, acct, goodId, qtty)
    End Sub

    Private Shared Function Rows(sql As String, ParamArray values() As Object) As DataRowCollection
        Return Db.ExecuteDataset(sql, values).Tables(0).Rows
    End Function

    ' Two recipes: cake (acct 5) from flour and sugar, bread (acct 6) from flour.
    Private Shared Sub AddRecipes()
        Dim cake = AddGood("R1", "Cake", True), bread = AddGood("R2", "Bread", True)
        Dim flour = AddGood("M1", "Flour", False), sugar = AddGood("M2", "Sugar", False)
        AddRow(21, 5, cake, 1) : AddRow(20, 5, flour, 0.5) : AddRow(20, 5, sugar, 0.25)
        AddRow(21, 6, bread, 1) : AddRow(20, 6, flour, 0.75)
    End Sub

    Private Shared Function NewFolder() As String
        Return Path.Combine(Path.GetTempPath(), "p004" & Guid.NewGuid().ToString("N"))
    End Function

    Private Shared Function Export(folder As String) As String
        Start(folder)
        Return folder & "\OUT\ExportRecipes_warehouse_" & Now.Year & Now.Month & Now.Day & ".xml"
    End Function

    <Fact>
    Public Sub ExportWritesRecipesAndTheirGoodsToOut()
        TestHost.NewDatabase()
        AddRecipes()
        Dim file = Export(NewFolder())
        Assert.True(IO.File.Exists(file))
        Dim ds As New DataSet
        ds.ReadXml(file)
        Assert.Equal("ExportRecipes", ds.DataSetName)
        Assert.Equal(5, ds.Tables("Operations").Rows.Count)
        Assert.Equal("21", ds.Tables("Operations").Rows(0)("OperType"))
        Assert.Equal("20", ds.Tables("Operations").Rows(1)("OperType"))
        Assert.Equal(4, ds.Tables("Goods").Rows.Count)
    End Sub

    <Fact>
    Public Sub ImportAddsGoodsAndRecipesUnderNewNumbersAndArchivesTheFile()
        TestHost.NewDatabase()
        AddRecipes()
        Dim file = Export(NewFolder())
        TestHost.NewDatabase()
        Dim flour = AddGood("M1", "Flour", False)
        Dim cake = AddGood("R1", "Cake", True)
        AddRow(21, 1, cake, 1) : AddRow(20, 1, flour, 0.5)           ' cake is here already
        AddGood("M2", "Sugar", False)                                ' and sugar, in no recipe
        Dim folder = NewFolder()
        Directory.CreateDirectory(folder & "\IN\")
        IO.File.Copy(file, folder & "\IN\" & Path.GetFileName(file))
        Dim s = Start(folder)
        Assert.False(s.Started)
        Assert.False(IO.File.Exists(folder & "\IN\" & Path.GetFileName(file)))
        Assert.True(IO.File.Exists(folder & "\ARCHIVE\IN\" & Path.GetFileName(file)))
        Assert.Empty(Directory.GetFiles(folder & "\OUT\"))             ' no export after an import
        Dim groupId = CInt(Db.ExecuteScalar("SELECT ID FROM goodsgroups WHERE Name = 'New Recipes'"))
        Dim added = Rows("SELECT ID, Name, IsRecipe, GroupID, TaxGroup FROM goods WHERE GroupID = ? ORDER BY ID", groupId)
        Assert.Equal(1, added.Count)                                 ' bread; flour, cake and sugar matched
        Dim bread = added.Cast(Of DataRow).Single(Function(r) r("Name").ToString() = "Bread")
        Assert.Equal(-1, bread("IsRecipe"))
        Dim recipe = Rows("SELECT OperType, GoodID, Qtty, PriceIn FROM operations WHERE Acct = 2 ORDER BY OperType DESC")
        Assert.Equal(2, recipe.Count)
        Assert.Equal(bread("ID"), recipe(0)("GoodID"))
        Assert.Equal(flour, recipe(1)("GoodID"))
        Assert.Equal(0.75, recipe(1)("Qtty"))
        Assert.Equal(1.25, recipe(1)("PriceIn"))
        Assert.Equal(1, Rows("SELECT ID FROM operations WHERE OperType = 21 AND GoodID = ?", cake).Count)
        Assert.Equal(1, Rows("SELECT ID FROM nextacct WHERE NextAcct = 'RCI2'").Count)
        Assert.Contains("1 new goods added", s.ServerMessage)
        Assert.Contains("1 new recipes", s.ServerMessage)
    End Sub

    <Fact>
    Public Sub DuplicateRecipeHeadersAreDeletedAndCounted()
        TestHost.NewDatabase()
        AddRecipes()
        Dim cake = CInt(Db.ExecuteScalar("SELECT ID FROM goods WHERE Code = 'R1'"))
        Dim bread = CInt(Db.ExecuteScalar("SELECT ID FROM goods WHERE Code = 'R2'"))
        AddRow(21, 7, cake, 1) : AddRow(21, 8, cake, 1) : AddRow(21, 9, bread, 1) : AddRow(20, 7, bread, 2)
        Dim messages As New List(Of String)
        Dim s = NewServer(NewFolder())
        AddHandler s.ServerMessageChanged, Sub(sender, e) messages.Add(s.ServerMessage)
        s.StartWorking()
        Dim headers = Rows("SELECT Acct FROM operations WHERE OperType = 21 ORDER BY Acct")
        Assert.Equal(2, headers.Count)
        Assert.Equal(5, headers(0)("Acct"))
        Assert.Equal(6, headers(1)("Acct"))
        Assert.Equal(3, Rows("SELECT ID FROM operations WHERE OperType = 20").Count)   ' acct 7's component went with it
        Assert.Contains("3 deleted duplicate recipes", messages)
    End Sub
End Class
