Imports System.IO
Imports System.Linq
Imports System.Windows.Forms
Imports JalreTia
Imports Xunit

Public Class Part049Tests
    Implements IDisposable
    Private ReadOnly folder As String = Environment.CurrentDirectory

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.CurrentDirectory = folder
    End Sub

    Private Const Dll As String = "WarehouseProOrdersReceived.dll"
    Private Const Name As String = "WarehousePro Orders Received"

    ' Requests (OperType 12) 1 of object 1 and 2 of object 2 (two lines each); printed on P1 and P2.
    Private Shared Function Start(Optional type As String = "SQLServer") As DeviceServer
        HostSetup.NewDatabase(type)
        HostSetup.InFolder()
        If type = "SQLServer" Then
            Part039Tests.Exec("INSERT INTO objects (Code, Name, Name2, PriceGroup, IsVeryUsed, GroupID, Deleted) VALUES ('2', 'Shop B', 'Shop B', 2, 0, 1, 0)")
            Part039Tests.Exec("INSERT INTO Configuration ([Key], [Value], [UserID]) VALUES ('ConfigKey20', '1', 0)")
            Part039Tests.Row(12, 1, 1, 1, 4, 0) : Part039Tests.Row(12, 1, 1, 1, 2, 0)
            Part039Tests.Row(12, 2, 2, 1, 3, 0) : Part039Tests.Row(12, 2, 2, 1, 5, 0)
        End If
        Dim s As DeviceServer = HostSetup.Plugin(Dll, Name)
        s.ServerObject = " "
        s.ServerPartner = " "
        s.PartnersGroupsList = ""
        s.DocumentType = MIOperation.Request
        s.StartTypeSendData = StartTypes.WithServerStart
        s.BoolOption1 = True
        s.BoolOption2 = True
        s.OptionList = "P1;P2;"
        Return s
    End Function

    Private Shared Function Printed() As String()
        Dim dir As String = Path.Combine("Documents", "Printed")
        Return If(Directory.Exists(dir), Directory.GetFiles(dir).OrderBy(Function(f) f).ToArray(), New String() {})
    End Function

    <Fact>
    Public Sub PrinterListIsACheckListOfTheInstalledPrinters()
        HostSetup.NewDatabase("SQLServer")
        Dim s As DeviceServer = HostSetup.Plugin(Dll, Name)
        GlobalData.ListViewOption = New ListView()
        s.Initialize()
        Assert.True(GlobalData.ListViewOption.CheckBoxes)
        Assert.True(GlobalData.ListViewOption.MultiSelect)
    End Sub

    <Fact>
    Public Sub ThePrintTemplateIsInstalledOnceInTheWorkingFolder()
        Start()
        Dim template As String = Path.Combine("Documents", "PrintDoc.rpt")
        Assert.True(File.Exists(template))
        File.WriteAllText(template, "edited")
        HostSetup.Plugin(Dll, Name)
        Assert.Equal("edited", File.ReadAllText(template))
        ' Under a language the part has no report of (the host's threads take it), the English one is installed.
        Dim ui = Globalization.CultureInfo.DefaultThreadCurrentUICulture, own = Threading.Thread.CurrentThread.CurrentUICulture
        Globalization.CultureInfo.DefaultThreadCurrentUICulture = New Globalization.CultureInfo("de-DE")
        Try
            HostSetup.InFolder()
            HostSetup.Plugin(Dll, Name)
        Finally
            Globalization.CultureInfo.DefaultThreadCurrentUICulture = ui
            Threading.Thread.CurrentThread.CurrentUICulture = own
        End Try
        Assert.True(File.Exists(template))
    End Sub

    <Fact>
    Public Sub NewDocumentsAreAnnouncedPrintedOnEachPrinterAndMarkedHandled()
        Dim s As DeviceServer = Start()
        Using d As New MsgBoxes()
            s.StartWorking()
        End Using
        Assert.Equal("Received request №2 from Shop B", s.ServerMessage)
        Dim jobs() As String = Printed()
        Assert.Equal(4, jobs.Length)
        Assert.Equal(2, jobs.Count(Function(f) f.Contains("_P1_")))
        Assert.Contains("Printer: P2", File.ReadAllText(jobs(3)))
        Assert.Equal(2, File.ReadAllText(jobs(3)).Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries).Length - 4)
        Assert.Equal(4, HostSetup.Scalar("SELECT COUNT(*) FROM operations WHERE OperType = 12 AND SrcDocID = 1"))
        s.ServerMessage = ""
        Using d As New MsgBoxes()
            s.StartWorking()
        End Using
        Assert.Equal(4, Printed().Length)
        Assert.Equal("", s.ServerMessage)
    End Sub

    ' Every day at a set time: the timer polls each second, so that second is met.
    <Fact>
    Public Sub AtTheSetTimeTheNewDocumentsAreAnnounced()
        Dim s As DeviceServer = Start()
        s.StartTypeSendData = StartTypes.EveryDayAtExactTime
        s.TimeToSendData = DateTime.Now.AddSeconds(2)
        Using d As New MsgBoxes()
            s.StartWorking()
            Dim until As DateTime = DateTime.Now.AddSeconds(6)
            While HostSetup.Scalar("SELECT COUNT(*) FROM operations WHERE OperType = 12 AND SrcDocID = 1") < 4 AndAlso DateTime.Now < until
                Threading.Thread.Sleep(100)
            End While
        End Using
        s.StopWorking()
        Assert.Equal("Received request №2 from Shop B", s.ServerMessage)
    End Sub

    ' Transfer 3 of partner 1 into Shop B, with no object and another partner set: announced once, and marked.
    <Fact>
    Public Sub ATransferIsAnnouncedOnceWhateverItsObjectAndPartner()
        Dim s As DeviceServer = Start()
        Part039Tests.Row(7, 3, 1, 1, 2, -1) : Part039Tests.Row(8, 3, 2, 1, 2, 1)
        s.DocumentType = MIOperation.Transfer
        s.ServerPartner = "Other"
        For Each message As String In {"Received transfer №3 from Shop B", ""}
            s.ServerMessage = ""
            Using d As New MsgBoxes()
                s.StartWorking()
            End Using
            Assert.Equal(message, s.ServerMessage)
        Next
        Assert.Equal(1, HostSetup.Scalar("SELECT COUNT(*) FROM operations WHERE OperType = 7 AND SrcDocID = 1"))
    End Sub

    <Fact>
    Public Sub RefusesADatabaseThatIsNotSqlServerOrMySql()
        Dim s As DeviceServer = Start("Access")
        Using d As New MsgBoxes()
            s.StartWorking()
            Assert.Equal("This function work only with database type MSDE,MS SQL Server and MySql Server", d.Texts.Single())
        End Using
        Assert.False(s.Started)
    End Sub
End Class
