Imports System.Linq
Imports System.Reflection
Imports System.Windows.Forms
Imports JalreTia
Imports Xunit

' The optimization itself (create the database on filegroups, copy the data, shrink the log) is T-SQL for a real
' SQL Server (system procedures, sysdatabases, filegroups): here the form opens and reports what it can't reach.
Public Class Part014Tests
    Private Const Dll As String = "WarehouseProOptimizationMSSQLDB.dll"
    Private Const Name As String = "WarehousePro Database Optimization - Multiple files DB..."

    Private Shared Function SettingsForm() As Form
        Return Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.GetType().Name = "DBsettings")
    End Function

    <Fact>
    Public Sub StartOpensTheSettingsFormWhichReportsTheServerItCannotReach()
        HostSetup.NewDatabase("SQLServer", "127.0.0.1,40140")
        Dim s As DeviceServer = HostSetup.Plugin(Dll, Name)
        Dim failure As Exception = Nothing
        Dim handler As New Threading.ThreadExceptionEventHandler(Sub(o, e) failure = e.Exception)
        AddHandler Application.ThreadException, handler
        Try
            s.StartWorking()
        Finally
            RemoveHandler Application.ThreadException, handler
        End Try
        Assert.Equal("SqlException", failure.GetType().Name)
        Dim f As Form = SettingsForm()
        Assert.NotNull(f)
        f.Close()
        Assert.False(s.Started)
    End Sub

    <Fact>
    Public Sub LoadRefusesADatabaseThatIsNotSqlServerBeforeConnecting()
        HostSetup.NewDatabase("Access")
        Dim s As DeviceServer = HostSetup.Plugin(Dll, Name)
        Using d As New MsgBoxes()
            s.StartWorking()
            Assert.Equal("The optimization works only with servers from version Microsoft SQL Server 2005 upwards!!!", d.Texts.Single())
        End Using
    End Sub

    <Fact>
    Public Sub OptimizeNeedsAnOldDatabaseAndAnotherNewName()
        Dim f As Object = Activator.CreateInstance(Assembly.LoadFrom(IO.Path.Combine(Enterprise.Tests.TestHost.Out, "DeviceDrivers", Dll)).GetType("WarehouseProOptimizationMSSQLDB.DBsettings"))
        f.Language = "en"
        Dim click As MethodInfo = f.GetType().GetMethod("OptimizeButton_Click", BindingFlags.NonPublic Or BindingFlags.Instance)
        Using d As New MsgBoxes()
            click.Invoke(f, New Object() {Nothing, EventArgs.Empty})
            Dim box As ComboBox = f.GetType().GetProperty("ComboBox1", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)
            box.Items.Add("warehouse")
            box.SelectedIndex = 0
            click.Invoke(f, New Object() {Nothing, EventArgs.Empty})
            f.TextBox1.Text = "warehouse"
            click.Invoke(f, New Object() {Nothing, EventArgs.Empty})
            Assert.Equal({"You must choose an old database to continue with the optimization!!!!",
                          "You should write the name of the new database to continue with the optimization!!!!",
                          "Choose different name for each database!!!!!"}, d.Texts)
            ' An old database that can't be read is reported, not thrown out of the click.
            f.Server = "127.0.0.1,40140"
            f.TextBox1.Text = "optimized"
            click.Invoke(f, New Object() {Nothing, EventArgs.Empty})
            Assert.Equal(4, d.Texts.Count)
        End Using
        f.Dispose()
    End Sub
End Class
