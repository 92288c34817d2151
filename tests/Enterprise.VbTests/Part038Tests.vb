Option Strict Off
Imports System.IO
Imports System.Linq
Imports System.Windows.Forms
Imports Enterprise.Tests
Imports JalreTia
Imports Xunit

' Part 038, alcohol declarations: the plug-in opens Main, which prints the quarter's declaration (forms 11 and 12,
' four report pages each, through the report stand-in) and exports it as XML, and keeps the company's record and
' sub-units (Registration), its own licences and those of its suppliers.
Public Class Part038Tests

    Private Const Name As String = "WarehousePro Alcoholic Declaration"

    ' Company '999'; producer 2 (code PRD1), supplier 3 with a licence, brewery 4; goods: vodka 0.5 l (200), beer 0.5 l
    ' (500), flagged as alcohol in Catalog3; lots 1 and 2 from PRD1. 2015: 6 vodka before Q3; in Q3 20 vodka bought
    ' from supplier 3, 5 sold and 2 written off (11), 40 beer bought and 10 sold. Sub-unit: object 1; object 2
    ' "Shop 2" is not one.
    Private Shared Function Start(exportFolder As String) As Form
        TestHost.NewDatabase()
        Dim db = GlobalData.WHPro.dbApp
        db.ExecuteNonQuery("INSERT INTO registration (Code, Company, MOL, City, Address, Phone, eMail, TaxNo, Bulstat, Note1, Note2) VALUES ('999', 'Vino', 'Ivanov Ivan Ivanovich^Petrova Anna Sergeevna', 'Moscow', '643^101000^77^C^Moscow^Arbat^1^2^3^A', '1', 'v@x', '770101001', '7701234567', '', '')")
        db.ExecuteNonQuery("INSERT INTO partners (ID, Code, Company, Company2, Bulstat, TaxNo, BankVATName, GroupID) VALUES (2, 'PRD1', 'Distillery', 'Distillery', '501', '5011', '', 1), " &
                           "(3, 'SUP1', 'Supplier', 'Supplier', '502', '5021', 'AB@123456@01.01.2014@31.12.2016@Wholesale@FSRAR@0', 1), (4, 'SUP2', 'Brewery', 'Brewery', '503', '5031', '', 1)")
        db.ExecuteNonQuery("INSERT INTO goods (ID, Code, Name, Catalog3) VALUES (2, 'V', 'Vodka', ?), (3, 'B', 'Beer', ?)", Space(135) & "1".PadRight(15) & "5".PadRight(15) & "200", Space(135) & "1".PadRight(15) & "5".PadRight(15) & "500")
        db.ExecuteNonQuery("INSERT INTO lots (ID, Location) VALUES (1, ?), (2, ?)", "PRD1".PadRight(15) & "TTN-1".PadRight(15) & "GTD-1", "PRD1".PadRight(15) & "TTN-2".PadRight(15) & "GTD-2")
        db.ExecuteNonQuery("INSERT INTO objects (ID, Code, Name, Deleted) VALUES (2, '2', 'Shop 2', 0)")
        db.ExecuteNonQuery("INSERT INTO ObjectsAlko (ObjectID, Address, KPP) VALUES (1, '643^Moscow^101000^76^C^Moscow^Arbat^1^2^3^A', '770102001')")
        For Each r In {"1,2,3,6,1,2015-04-10,1", "1,2,3,20,1,2015-07-05,1", "2,2,1,5,-1,2015-08-10,1", "11,2,1,2,-1,2015-09-01,1", "1,3,4,40,1,2015-08-01,2", "2,3,1,10,-1,2015-09-20,2"}
            Dim v = r.Split(","c)
            db.ExecuteNonQuery("INSERT INTO operations (OperType, GoodID, PartnerID, Qtty, Sign, Date, LotID, ObjectID, Acct) VALUES (?, ?, ?, ?, ?, ?, ?, 1, 1)", v(0), v(1), v(2), v(3), v(4), v(5), v(6))
        Next
        Dim s As DeviceServer = TestHost.Plugin("WarehouseProAlcoholicDeclaration.dll", Name)
        s.GlobalExchangeFolder = exportFolder
        s.StartWorking()
        Return Shown()
    End Function

    Private Shared Function Shown() As Form
        Return Application.OpenForms.Cast(Of Form).Last(Function(f) f.GetType().FullName = "WarehouseProAlcoholicDeclarations.Main" AndAlso f.Visible)
    End Function

    Private Shared Function Ctl(f As Form, n As String) As Object
        Return f.Controls.Find(n, True)(0)
    End Function

    Private Shared Sub Clean()
        For Each f In Application.OpenForms.Cast(Of Form).ToList()
            f.Dispose()
        Next
    End Sub

    Private Shared Function Folder() As String
        Dim f = Path.Combine(Path.GetTempPath(), "p038" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(f, "Documents"))
        For Each p In {"11", "12"}
            For Each n In {"1", "11", "2", "3"}
                File.WriteAllText(Path.Combine(f, "Documents", "Declar" & p & "Page" & n & ".rpt"), "")
            Next
        Next
        Return f
    End Function

    ' The declaration of Q3 2015 (form 11 or 12), printed and exported from the folder f; gives the printed pages.
    Private Shared Function Declaration(f As String, form As Integer) As String()
        Dim m = Start(f)
        Dim cd = Environment.CurrentDirectory
        Environment.CurrentDirectory = f
        Try
            Ctl(m, "CbDeclarationType").SelectedIndex = form
            Ctl(m, "ComboPeriod").SelectedIndex = 2
            Ctl(m, "ComboYear").SelectedIndex = 3
            Ctl(m, "CheckPrint").Checked = True
            Ctl(m, "CheckXMlExport").Checked = True
            Assert.Equal(1, TestHost.Answer(DialogResult.OK, Sub() Ctl(m, "ButtOK").PerformClick()).Count)
        Finally
            Environment.CurrentDirectory = cd
            Clean()
        End Try
        Return Directory.GetFiles(Path.Combine(f, "Documents", "Printed")).OrderBy(Function(p) p).Select(Function(p) File.ReadAllText(p)).ToArray()
    End Function

    <Fact>
    Public Sub ManageNewAddsTheServerWithItsExchangeFolder()
        TestHost.Plugin("WarehouseProAlcoholicDeclaration.dll", Name)
        Using form As New MainForm()
            form.Show()
            Dim id = form.AddServer(Name, Name)
            Assert.Contains("GlobalExchangeFolder", TestHost.GridSettings(form.Controls.OfType(Of PropertyGrid)().Single()))
            form.DeleteServer(id)
        End Using
    End Sub

    <Fact>
    Public Sub PrintsAndExportsTheAlcoholDeclarationOfTheQuarter()
        Dim f = Folder()
        Dim pages = Declaration(f, 0)
        Assert.Equal(4, pages.Length)
        ' Page 2: opening balance 3 l, bought 10 l, sold 2.5 l, written off 1 l (no return) of vodka; page 3: the purchase,
        ' 10 l, with the supplier's licence.
        Assert.Contains("Distillery" & vbTab & "501" & vbTab & "5011" & vbTab & "3" & vbTab & "1" & vbTab & "Водка" & vbTab & "200", pages(2))
        Assert.Contains(vbTab & "10" & vbTab & "2.5" & vbTab & "1" & vbTab & "0" & vbTab & "0" & vbTab & "0" & vbTab, pages(2))
        Assert.Contains("AB,123456" & vbTab & "01.01.2014" & vbTab & "31.12.2016" & vbTab & "FSRAR" & vbTab & "05.07.2015" & vbTab & "TTN-1" & vbTab & "GTD-1" & vbTab & "10" & vbTab, pages(3))
        Dim xml = File.ReadAllText(Directory.GetFiles(f, "*.XML")(0), Text.Encoding.GetEncoding(1251))
        Assert.Contains("НомФорм=""11-о"" ПризПериодОтч=""9"" ПризФОтч=""3"" ГодПериодОтч=""2015""", xml)
        Assert.Contains("П000000000011=""AB,123456""", xml)
        Assert.Contains("П200000000016=""10.0000""", xml)
        Assert.Contains("П100000000006=""3.0000"" П100000000007=""0.0000"" П100000000008=""10.0000""", xml)
        Assert.Contains("П100000000019=""2.5000"" П100000000020=""7.5000""", xml)
    End Sub

    <Fact>
    Public Sub PrintsTheBeerDeclarationFromTheBeerAlone()
        Dim pages = Declaration(Folder(), 1)
        Assert.Contains("Пиво", pages(2))
        Assert.Contains(vbTab & "20" & vbTab & "5" & vbTab, pages(2))
        Assert.DoesNotContain("Водка", pages(2))
    End Sub

    <Fact>
    Public Sub KeepsTheCompanysOwnLicencesUpToTwo()
        Dim m = Start(Folder())
        Dim g As DataGridView = Ctl(m, "DataGridLicenses")
        Dim add = Sub(values As String)
                      Ctl(m, "ButtAddLicense").PerformClick()
                      Dim v = values.Split(","c)
                      For i = 0 To 5
                          g.Rows(g.Rows.Count - 1).Cells(i).Value = v(i)
                      Next
                  End Sub
        add("AA,111,01.01.2015,32.12.2019,Retail,FSRAR")
        Assert.Equal(1, TestHost.Answer(DialogResult.OK, Sub() Ctl(m, "ButtSave").PerformClick()).Count)
        g.Rows(0).Cells(3).Value = "31.12.2019"
        Ctl(m, "ButtSave").PerformClick()
        add("BB,222,01.06.2016,31.05.2021,Retail,FSRAR")
        Ctl(m, "ButtSave").PerformClick()
        Dim notes = Function() GlobalData.WHPro.dbApp.ExecuteDataset("SELECT note1 || '|' || note2 FROM registration WHERE code = '999'").Tables(0).Rows(0)(0)
        Assert.Equal("AA@111@01.01.2015@31.12.2019@Retail@FSRAR|BB@222@01.06.2016@31.05.2021@Retail@FSRAR", notes())
        Assert.False(Ctl(m, "ButtAddLicense").Enabled)
        For n = 1 To 2
            g.Rows(0).Selected = True
            TestHost.Answer(DialogResult.Yes, Sub() Ctl(m, "ButtDelLicense").PerformClick())
        Next
        Assert.Equal("|", notes())
        Clean()
    End Sub

    <Fact>
    Public Sub KeepsTheSuppliersLicences()
        Dim m = Start(Folder())
        Ctl(m, "ButtAddLicenseSupplier").PerformClick()
        Ctl(m, "ComboPartners").SelectedValue = 3
        Assert.Equal(1, TestHost.Answer(DialogResult.OK, Sub() Ctl(m, "ButtAddSupplierToTable").PerformClick()).Count)
        Ctl(m, "ComboPartners").SelectedValue = 4
        Ctl(m, "ButtAddSupplierToTable").PerformClick()
        Dim g As DataGridView = Ctl(m, "DataGridLicensesSuppliers")
        Dim v = "CC,333,01.03.2015,28.02.2020,Wholesale,FSRAR-3".Split(","c)
        For i = 0 To 5
            g.Rows(1).Cells(i).Value = v(i)
        Next
        Ctl(m, "ButtSaveSupplier").PerformClick()
        Assert.Equal("CC@333@01.03.2015@28.02.2020@Wholesale@FSRAR-3@0", GlobalData.WHPro.dbApp.ExecuteScalar("SELECT BankVATName FROM partners WHERE ID = 4"))
        Assert.Equal(2, g.Rows.Count)
        Clean()
    End Sub

    <Fact>
    Public Sub EditsTheCompanyAndItsSubUnitsThroughRegistration()
        Dim m = Start(Folder())
        Dim reg = Function() Application.OpenForms.Cast(Of Form).Last(Function(f) f.GetType().Name = "Registration")
        Ctl(m, "ButtChangeAddress").PerformClick()
        Dim r = reg()
        Ctl(r, "BoxMol").Text = "Sidorov Petr"
        Assert.Equal(1, TestHost.Answer(DialogResult.OK, Sub() Ctl(r, "ButSave").PerformClick()).Count)
        Ctl(r, "BoxMol").Text = "Sidorov Petr Petrovich"
        Ctl(r, "ButSave").PerformClick()
        Assert.Equal("Sidorov Petr Petrovich^Petrova Anna Sergeevna", GlobalData.WHPro.dbApp.ExecuteScalar("SELECT MOL FROM registration WHERE code = '999'"))
        ' A new sub-unit: object 1 is one already (the message, and Main is shown again), object 2 is added.
        Ctl(Shown(), "ButtAddObject").PerformClick()
        r = reg()
        Ctl(r, "ComboObjects").SelectedValue = 1
        Assert.Equal(1, TestHost.Answer(DialogResult.OK, Sub() Ctl(r, "ButSave").PerformClick()).Count)
        Ctl(Shown(), "ButtAddObject").PerformClick()
        r = reg()
        Ctl(r, "ComboObjects").SelectedValue = 2
        Ctl(r, "BoxGrad").Text = "Kazan"
        Ctl(r, "BBoxKPP").Text = "770103001"
        Ctl(r, "ButSave").PerformClick()
        Assert.Equal("Kazan|770103001", GlobalData.WHPro.dbApp.ExecuteScalar("SELECT substr(Address, 5, 5) || '|' || KPP FROM ObjectsAlko WHERE ObjectID = 2"))
        m = Shown()
        Dim g As DataGridView = Ctl(m, "DataGridObjects")
        g.Rows(1).Selected = True
        TestHost.Answer(DialogResult.Yes, Sub() Ctl(m, "ButtDeleteObject").PerformClick())
        Assert.Equal(1, GlobalData.WHPro.dbApp.ExecuteScalar("SELECT COUNT(*) FROM ObjectsAlko"))
        Clean()
    End Sub
End Class
