Imports System.Collections.Generic
Imports System.Data
Imports System.IO
Imports System.Linq
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports Enterprise.Tests
Imports JalreTia
Imports Xunit

' Closes the message boxes a part shows while it is in use and keeps their texts (parts 006, 014, 039, 049).
' Under the test runner a message box may not wait for an answer: the texts are also read when asked for.
Friend Class MsgBoxes
    Implements IDisposable
    Private ReadOnly shown As New List(Of String)
    Private running As Boolean = True

    Public Sub New()
        Scan(False)
        Dim t As New Thread(Sub()
                                While running
                                    Thread.Sleep(100)
                                    Scan(True)
                                End While
                            End Sub)
        t.IsBackground = True
        t.Start()
        ' A quit message left on this thread (the host's start leaves one) would end the part's first message box at once.
        MsgBox("")
        SyncLock shown
            shown.Clear()
        End SyncLock
    End Sub

    Public ReadOnly Property Texts As List(Of String)
        Get
            Scan(True)
            SyncLock shown
                Return New List(Of String)(shown)
            End SyncLock
        End Get
    End Property

    Private Sub Scan(keep As Boolean)
        SyncLock shown
            Try
                For Each f As Form In Application.OpenForms
                    If f.GetType().Name = "MessageBoxForm" AndAlso f.Tag Is Nothing Then
                        f.Tag = "seen"
                        If Not keep Then Continue For
                        shown.Add(CStr(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)))
                        f.BeginInvoke(New MethodInvoker(AddressOf f.Close))
                    End If
                Next
            Catch ex As InvalidOperationException
            End Try
        End SyncLock
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        running = False
    End Sub
End Class

' Set-up the host gives a plug-in: a database of the given type and the settings RefreshServerData copies.
Friend Module HostSetup
    Public Function NewDatabase(type As String, Optional server As String = Nothing) As String
        Dim db As String = TestHost.NewDatabase()
        If type <> "SQLServer" OrElse server IsNot Nothing Then
            MakeDatabase.WarehouseDatabase.WriteAppConfig(Path.GetDirectoryName(db), "warehouse", type)
            Dim config As String = Path.Combine(Path.GetDirectoryName(db), "App.config")
            If server IsNot Nothing Then File.WriteAllText(config, File.ReadAllText(config).Replace("(local)", server))
            GetType(GlobalData).GetField("_whproInitComplete", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, False)
            GlobalData.WHProInit(False)
        End If
        Return db
    End Function

    Public Function Plugin(dll As String, name As String) As DeviceServer
        Dim s As DeviceServer = TestHost.Plugin(dll, name)
        Dim e As Text.Encoding = Text.Encoding.GetEncoding(1251)
        s.ServerEncoding = e.EncodingName & " (" & e.HeaderName & ", " & e.CodePage & ")"
        Return s
    End Function

    Public Function Scalar(sql As String) As Object
        Return GlobalData.WHPro.dbApp.ExecuteScalar(sql)
    End Function

    ' Runs the test in a new working folder, as the host runs in its own.
    Public Function InFolder() As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "p" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Environment.CurrentDirectory = dir
        Return dir
    End Function
End Module

Public Class Part006Tests
    Private Const Dll As String = "WarehouseProDeletedDocumentsTrace.dll"
    Private Const Name As String = "WarehousePro Deleted Documents Trace"

    <Fact>
    Public Sub OptionListOffersTheFifteenDocumentTypes()
        HostSetup.NewDatabase("SQLServer")
        Dim s As DeviceServer = HostSetup.Plugin(Dll, Name)
        s.Initialize()
        Dim lv As ListView = GlobalData.ListViewOption
        Assert.True(lv.CheckBoxes)
        Assert.Equal(15, lv.Items.Count)
        Assert.Equal("Purchase", lv.Items(0).Text)
        Assert.Equal("Refund", lv.Items(14).Text)
    End Sub

    <Fact>
    Public Sub CaptionsOfEveryLanguageGiveTheTypeNumbers()
        HostSetup.NewDatabase("SQLServer")
        Dim s As Object = HostSetup.Plugin(Dll, Name)
        s.OptionList = "Продажба;Waste;Возврат покупателю;Comandă"
        s.GetType().GetMethod("CheckForOpertypesFromList", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(s, Nothing)
        Assert.Equal("2,3,34,12", s.GetType().GetField("OperTypes", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(s))
    End Sub

    ' The trigger is T-SQL that only SQL Server runs: on the stand-in its error is shown and the install stops there. A
    ' trigger of that name already in place (its replacement declined) lets the type names go in, once.
    ' (The report template goes only into the warehouse program's folder under C:\Program Files, on Windows.)
    <Fact>
    Public Sub InstallAddsTheNamesOfDeletedTypesOnce()
        HostSetup.NewDatabase("SQLServer")
        Dim s As DeviceServer = HostSetup.Plugin(Dll, Name)
        s.OptionList = "Sale;Waste"
        Using d As New MsgBoxes()
            s.StartWorking()
            Assert.StartsWith("Error:", d.Texts.Single())
        End Using
        Assert.StartsWith("Error:", s.ServerMessage)
        Assert.Equal(0, HostSetup.Scalar("SELECT COUNT(*) FROM OperationType WHERE ID > 200"))
        Assert.False(s.Started)
        GlobalData.WHPro.dbApp.ExecuteNonQuery("CREATE TRIGGER DeletedDocuments AFTER DELETE ON operations BEGIN SELECT 1; END")
        For i = 1 To 2
            Using d As New MsgBoxes()
                s.StartWorking()
                Assert.Single(d.Texts)
            End Using
            Assert.Equal("Sale - deleted", HostSetup.Scalar("SELECT EN FROM OperationType WHERE ID = 202"))
            Assert.Equal(39, HostSetup.Scalar("SELECT COUNT(*) FROM OperationType WHERE ID > 200"))
            Assert.False(s.Started)
        Next
    End Sub

    <Fact>
    Public Sub RefusesADatabaseOtherThanSqlServer()
        HostSetup.NewDatabase("Access")
        Dim s As DeviceServer = HostSetup.Plugin(Dll, Name)
        s.OptionList = "Sale"
        Using d As New MsgBoxes()
            s.StartWorking()
            Assert.Equal("Monitoring of deleted documents is only available for SQL Server", d.Texts.Single())
        End Using
        Assert.Equal(0, HostSetup.Scalar("SELECT COUNT(*) FROM OperationType WHERE ID > 200"))
        Assert.False(s.Started)
    End Sub
End Class
