Imports System.IO
Imports System.Linq
Imports JalreTia
Imports Xunit

Public Class Part039Tests
    Implements IDisposable
    Private ReadOnly folder As String = Environment.CurrentDirectory

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.CurrentDirectory = folder
    End Sub

    Private Const Dll As String = "WarehouseProAutomaticTransfers.dll"
    Private Const Name As String = "WarehousePro Automatic Transfers"

    Friend Shared Sub Exec(sql As String, ParamArray args() As Object)
        GlobalData.WHPro.dbApp.ExecuteNonQuery(sql, args)
    End Sub

    Friend Shared Sub Row(type As Integer, acct As Integer, obj As Integer, good As Integer, qtty As Double, sign As Integer)
        Exec("INSERT INTO operations (OperType, Acct, GoodID, PartnerID, ObjectID, OperatorID, Qtty, Sign, PriceIn, PriceOut, VATIn, VATOut, Discount, CurrencyID, CurrencyRate, Date, Lot, LotID, Note, SrcDocID, UserID, UserRealTime) " &
             "VALUES (?, ?, ?, 1, ?, 1, ?, ?, 1, 2, 0, 0, 0, 1, 1, ?, ' ', 1, '', 0, 1, ?)", type, acct, good, obj, qtty, sign, Date.Today, Date.Now)
    End Sub

    ' Central (2) holds 10 cola (2) and 5 beer (3); order 1 of Shop A (3): 4 cola, 2 beer; order 2 of Shop B (4): 3 cola, 20 beer.
    Private Shared Function Start(stockCheck As Boolean, Optional type As String = "SQLServer", Optional centralOrder As Boolean = False) As DeviceServer
        HostSetup.NewDatabase(type)
        HostSetup.InFolder()
        If type = "SQLServer" Then
            For Each o As String In {"Central", "Shop A", "Shop B"}
                Exec("INSERT INTO objects (Code, Name, Name2, PriceGroup, IsVeryUsed, GroupID, Deleted) VALUES (?, ?, ?, 2, 0, 1, 0)", o, o, o)
            Next
            For Each g As String In {"Cola", "Beer"}
                Exec("INSERT INTO goods (Code, Name, Name2, Measure1, Ratio, PriceIn, PriceOut2, TaxGroup, GroupID, Type, Deleted, BarCode1) VALUES (?, ?, ?, 'pcs', 1, 1, 2, 1, 1, 0, 0, '')", g, g, g)
            Next
            Exec("INSERT INTO Configuration ([Key], [Value], [UserID]) VALUES ('ConfigKey20', '1', 0)")
            Row(1, 1, 2, 2, 10, 1) : Row(1, 1, 2, 3, 5, 1)
            Row(19, 1, 3, 2, 4, 0) : Row(19, 1, 3, 3, 2, 0)
            Row(19, 2, 4, 2, 3, 0) : Row(19, 2, 4, 3, 20, 0)
            If centralOrder Then Row(19, 3, 2, 2, 1, 0)
        End If
        Dim s As DeviceServer = HostSetup.Plugin(Dll, Name)
        s.ServerObject = "Central"
        s.DocumentType = MIOperation.Order
        s.StartTypeSendData = StartTypes.WithServerStart
        s.AlternativeUnload = stockCheck
        Using d As New MsgBoxes()
            s.StartWorking()
            LastTexts = d.Texts
        End Using
        Return s
    End Function

    Private Shared LastTexts As List(Of String)

    Private Shared Function Moved(obj As Integer, good As Integer) As Object
        Return HostSetup.Scalar("SELECT SUM(Qtty) FROM operations WHERE OperType = 8 AND ObjectID = " & obj & " AND GoodID = " & good)
    End Function

    <Fact>
    Public Sub EachOrderBecomesATransferFromTheCentralObjectAndIsMarked()
        Dim s As DeviceServer = Start(False)
        Assert.Equal(4.0, Moved(3, 2)) : Assert.Equal(2.0, Moved(3, 3))
        Assert.Equal(3.0, Moved(4, 2)) : Assert.Equal(20.0, Moved(4, 3))
        Assert.Equal(4, HostSetup.Scalar("SELECT COUNT(*) FROM operations WHERE OperType = 7 AND ObjectID = 2"))
        Assert.Equal(4, HostSetup.Scalar("SELECT COUNT(*) FROM operations WHERE OperType = 19 AND Note LIKE 'Marked%'"))
        Assert.Equal("Released a new transfer 2 to object: Shop B", s.ServerMessage)
        Assert.False(s.Started)
        ' marked orders are not transferred again
        Using d As New MsgBoxes()
            s.StartWorking()
        End Using
        Assert.Equal(4, HostSetup.Scalar("SELECT COUNT(*) FROM operations WHERE OperType = 8"))
    End Sub

    <Fact>
    Public Sub WithAutomaticPrintOnlyLinesInStockMoveAndTheNoteIsPrinted()
        Dim s As DeviceServer = Start(True)
        Assert.Equal(4.0, Moved(3, 2)) : Assert.Equal(2.0, Moved(3, 3))
        Assert.Equal(3.0, Moved(4, 2)) : Assert.Equal(DBNull.Value, Moved(4, 3))
        Assert.True(File.Exists(Path.Combine("Documents", "PrintDocBG.rpt")))
        Dim printed() As String = Directory.GetFiles(Path.Combine("Documents", "Printed")).OrderBy(Function(f) f).ToArray()
        Assert.Equal(2, printed.Length)
        Dim note As String = File.ReadAllText(printed(1))
        Assert.Contains("PrintDocEN.rpt", note)
        Assert.Contains("Shop B", note)
        Assert.Contains(vbTab & "Cola" & vbTab, note)
        Assert.DoesNotContain("Beer", note)
        ' An order of which no line is in stock: nothing is saved or printed, and it stays unmarked.
        Row(19, 4, 3, 3, 50, 0)
        Using d As New MsgBoxes()
            s.StartWorking()
        End Using
        Assert.Equal(2, Directory.GetFiles(Path.Combine("Documents", "Printed")).Length)
        Assert.Equal(0, HostSetup.Scalar("SELECT COUNT(*) FROM operations WHERE OperType = 19 AND Acct = 4 AND Note LIKE 'Marked%'"))
    End Sub

    <Fact>
    Public Sub AnOrderOfTheCentralObjectItselfIsSkippedAndTheOthersGoOn()
        Start(False, centralOrder:=True)
        Assert.Equal(4.0, Moved(3, 2))
        Assert.Equal(3.0, Moved(4, 2))
        Assert.Equal(0, HostSetup.Scalar("SELECT COUNT(*) FROM operations WHERE OperType = 19 AND Acct = 3 AND Note LIKE 'Marked%'"))
    End Sub

    <Fact>
    Public Sub RefusesADatabaseThatIsNotSqlServerOrMySql()
        Dim s As DeviceServer = Start(False, "Access")
        Assert.Equal("This function work only with database type MSDE,MS SQL Server and MySql Server", LastTexts.Single())
        Assert.Equal(0, HostSetup.Scalar("SELECT COUNT(*) FROM operations WHERE OperType = 7"))
        Assert.False(s.Started)
    End Sub
End Class
