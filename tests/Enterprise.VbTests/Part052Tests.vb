Option Strict Off
Imports System.IO
Imports System.Linq
Imports System.Reflection
Imports System.Windows.Forms
Imports Enterprise.Tests
Imports JalreTia
Imports Xunit

' Part 052, Transformations (its own program, out/WarehouseProTransformations.exe): Main lists the documents of one
' type and period; OK copies the lines of the ticked ones into an Operation form of the target type, which saves them
' as a new document.
Public Class Part052Tests

    Private Shared ReadOnly Exe As Assembly = Assembly.LoadFrom(Path.Combine(TestHost.Out, "WarehouseProTransformations.exe"))

    ' Partners 2 Alfa, 3 Beta; goods 2 Apples (VAT 20%), 3 Pears (VAT 9%). Today: sales 1 and 2 to Alfa, 3 to Beta,
    ' delivery 1 from Alfa; sale 4 to Alfa a month ago.
    Private Shared Sub Seed()
        TestHost.NewDatabase()
        Dim db = GlobalData.WHPro.dbApp
        db.ExecuteNonQuery("INSERT INTO partners (ID, Code, Company, GroupID, Deleted) VALUES (2, 'A', 'Alfa', 1, 0), (3, 'B', 'Beta', 1, 0)")
        db.ExecuteNonQuery("INSERT INTO goods (ID, Code, BarCode1, Catalog1, Name, Measure1, TaxGroup, GroupID, Deleted) VALUES (2, 'G2', '', '', 'Apples', 'kg', 1, 1, 0), (3, 'G3', '', '', 'Pears', 'kg', 2, 1, 0)")
        For Each r In {"2,1,2,2,3,2.5", "2,1,2,3,1,3", "2,2,2,3,5,3", "2,3,3,2,7,2.5", "1,1,2,2,10,2.5", "2,4,2,2,1,2.5,-40"}
            Dim v = r.Split(","c)
            db.ExecuteNonQuery("INSERT INTO operations (OperType, Acct, PartnerID, GoodID, Qtty, PriceIn, PriceOut, Discount, ObjectID, OperatorID, Sign, Date) VALUES (?, ?, ?, ?, ?, 1.5, ?, 0, 1, 1, -1, ?)",
                               v(0), v(1), v(2), v(3), v(4), v(5), Today.AddDays(If(v.Length > 6, CInt(v(6)), 0)))
        Next
    End Sub

    Private Shared Function Ctl(f As Form, name As String) As Object
        Return f.Controls.Find(name, True)(0)
    End Function

    Private Shared Function NewMain() As Form
        Dim f As Form = Activator.CreateInstance(Exe.GetType("WarehouseProTransformations.Main"))
        CObj(f).Language = "en"
        f.Show()
        Return f
    End Function

    Private Shared Function Docs(f As Form) As String
        Dim l As New List(Of String)
        For Each r As DataGridViewRow In Ctl(f, "DataGridView1").Rows
            l.Add(r.Cells(1).Value & " " & r.Cells(2).Value & " " & CDbl(r.Cells(6).Value))
        Next
        Return String.Join("; ", l)
    End Function

    Private Shared Sub Tick(f As Form, ParamArray accts() As Integer)
        For Each r As DataGridViewRow In Ctl(f, "DataGridView1").Rows
            If Array.IndexOf(accts, CInt(r.Cells(1).Value)) >= 0 Then r.Cells(0).Value = True
        Next
    End Sub

    ' Runs action, acting once on the Operation dialog when it is open and answering every other dialog with answer
    ' (a fresh timer each time: Mono does not tick a timer again while its handler runs); gives their captions.
    Private Shared Function Answer(reply As DialogResult, action As Action, Optional act As Action(Of Form) = Nothing) As List(Of String)
        Dim seen As New List(Of String)
        Dim opened As New List(Of Form)
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               For Each o As Form In New List(Of Form)(Application.OpenForms.Cast(Of Form))
                                   If o.GetType().Name = "Operation" Then
                                       If o.Visible AndAlso act IsNot Nothing Then
                                           Dim a = act
                                           act = Nothing
                                           a(o)
                                           ' Under the test runner the dialog outlives its Application.Exit; it is closed here.
                                           If o.Visible Then o.Close()
                                           opened.Add(o)
                                       End If
                                   ElseIf o.Modal AndAlso o.Visible Then
                                       seen.Add(o.Text)
                                       o.DialogResult = reply
                                   End If
                               Next
                           End Sub
        t.Start()
        Try
            action()
            Return seen
        Finally
            t.Dispose()
            For Each o In opened
                o.Dispose()
            Next
        End Try
    End Function

    Private Shared Function Transform(f As Form, target As Integer, reply As DialogResult, act As Action(Of Form)) As List(Of String)
        Ctl(f, "ComboToOperation").SelectedValue = target
        Try
            Return Answer(reply, Sub() Ctl(f, "ButtOK").PerformClick(), act)
        Finally
            f.Dispose()
        End Try
    End Function

    <Fact>
    Public Sub ListsTheDocumentsOfTheChosenTypeAndPeriodFromTheStart()
        Seed()
        Dim f = NewMain()
        ' At the start: purchases of today.
        Assert.Equal("1 Alfa 15", Docs(f))
        Ctl(f, "ComboFromOperation").SelectedValue = 2
        Assert.Equal("1 Alfa 10.5; 2 Alfa 15; 3 Beta 17.5", Docs(f))
        Ctl(f, "ComboPeriod").SelectedIndex = 0
        Assert.Equal("1 Alfa 10.5; 2 Alfa 15; 3 Beta 17.5; 4 Alfa 2.5", Docs(f))
        f.Dispose()
    End Sub

    <Fact>
    Public Sub SavesTheTickedDocumentsLinesAsANewDocumentOfTheTargetType()
        Seed()
        Dim f = NewMain()
        Ctl(f, "ComboFromOperation").SelectedValue = 2
        Tick(f, 1, 2)
        Dim lines As Integer
        Dim seen As List(Of String) = Nothing
        Transform(f, 19, DialogResult.OK, Sub(o)
                                              lines = Ctl(o, "DataGridView1").Rows.Count
                                              Ctl(o, "BoxNote").Text = "from 1 and 2"
                                              seen = Answer(DialogResult.OK, Sub() Ctl(o, "ButtSave").PerformClick())
                                          End Sub)
        Assert.Equal(3, lines)
        Assert.Equal(1, seen.Count)
        ' VAT per unit is the part of the price (VAT included) at the good's rate: 2.5 at 20% holds 0.4167.
        Dim rows = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT Acct, PartnerID, GoodID, Qtty, PriceOut, ROUND(VATIn, 4), ROUND(VATOut, 4), Note FROM operations WHERE OperType = 19 ORDER BY ID").Tables(0)
        Assert.Equal(3, rows.Rows.Count)
        Assert.Equal({1, 2, 2, 3.0, 2.5, 0.25, 0.4167, "from 1 and 2"}, rows.Rows(0).ItemArray)
        Assert.Equal({1, 2, 3, 5.0, 3.0, 0.1239, 0.2477, "from 1 and 2"}, rows.Rows(2).ItemArray)
    End Sub

    <Fact>
    Public Sub ADiscountedLineIsShownAtItsListPriceAndSavedAfterItsDiscount()
        Seed()
        ' sale 5: 2 Apples at 2.5 less 10 %, kept at its price after the discount
        GlobalData.WHPro.dbApp.ExecuteNonQuery("INSERT INTO operations (OperType, Acct, PartnerID, GoodID, Qtty, PriceIn, PriceOut, Discount, ObjectID, OperatorID, Sign, Date) VALUES (2, 5, 3, 2, 2, 1.5, 2.25, 10, 1, 1, -1, ?)", Today)
        Dim f = NewMain()
        Ctl(f, "ComboFromOperation").SelectedValue = 2
        Tick(f, 5)
        Dim price As Double
        Transform(f, 19, DialogResult.OK, Sub(o)
                                              price = Ctl(o, "DataGridView1").Rows(0).Cells(6).Value
                                              Answer(DialogResult.OK, Sub() Ctl(o, "ButtSave").PerformClick())
                                          End Sub)
        Assert.Equal(2.5, price)
        Dim row = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT PriceOut, Discount, ROUND(VATOut, 4) FROM operations WHERE OperType = 19").Tables(0).Rows(0)
        Assert.Equal({2.25, 10.0, 0.375}, row.ItemArray)
    End Sub

    <Fact>
    Public Sub RefusesAPaymentAboveTheDocumentsSumAndSavesTheSaleWithItsPayment()
        Seed()
        Dim f = NewMain()
        Ctl(f, "ComboFromOperation").SelectedValue = 2
        Tick(f, 2)
        Dim seen = Transform(f, 2, DialogResult.OK, Sub(o)
                                                        Ctl(o, "BoxPayedSum").Text = "16"
                                                        Answer(DialogResult.OK, Sub() Ctl(o, "ButtSave").PerformClick())
                                                        Assert.Equal(0, GlobalData.WHPro.dbApp.ExecuteScalar("SELECT COUNT(*) FROM operations WHERE OperType = 2 AND Acct = 5"))
                                                        Ctl(o, "BoxPayedSum").Text = "10"
                                                        Answer(DialogResult.OK, Sub() Ctl(o, "ButtSave").PerformClick())
                                                    End Sub)
        Dim pay = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT Qtty, Mode FROM payments WHERE OperType = 2 AND Acct = 5 ORDER BY Mode").Tables(0)
        Assert.Equal({15.0, -1}, pay.Rows(0).ItemArray)
        Assert.Equal({10.0, 1}, pay.Rows(1).ItemArray)
    End Sub

    <Fact>
    Public Sub NeedsTickedDocumentsAndAsksBeforeMixingPartners()
        Seed()
        Dim f = NewMain()
        Ctl(f, "ComboFromOperation").SelectedValue = 2
        Ctl(f, "ButtOK").PerformClick()
        Assert.Equal("No marked documents", Ctl(f, "ErrorBox").Text)
        Tick(f, 1, 3)
        Dim opened As Boolean = False
        Dim seen = Transform(f, 19, DialogResult.No, Sub(o) opened = True)
        Assert.Equal(1, seen.Count)
        Assert.False(opened)
    End Sub
End Class
