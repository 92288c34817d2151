' Runs a WarehousePro database optimization tool as a JalreTia device server. Once started, its
' only work is to open the DBsettings window, filled in with the current language and the
' WarehousePro connection details. The constructor declares which server settings apply, the SQL
' database interface and the DB file type, and loads WarehousePro data through WHProInit.
' StartWorking calls WHProInit again, shows the window through startprocedure and then calls
' StopWorking, so each start is a single pass.
Imports TelbebexWHProDB
Imports JalreTia.Interfaces
Imports JalreTia.GlobalData
Imports JalreTia.Managers
Imports System.Timers
Imports System.Text
Imports JalreTia

Namespace WarehouseProOptimzationMSSQLDB
Public Class WarehouseProOptimzationMSSQLDB
    Inherits JalreTia.DeviceServer
    Public Const SERVER_TYPE_NAME As String = "WarehousePro Database Optimization - Multiple files DB..."
    Public NewDBName As String = ""
    Public OldDBName As String = ""
    Shared defString As System.Text.Encoding
    Public Rebuildtype As String = ""
    ''' <summary>
    ''' WithEvents lets myTimer_Tick handle Elapsed, which a System.Timers.Timer raises on a
    ''' thread-pool thread.
    ''' </summary>
    Private WithEvents myTimer As New System.Timers.Timer 'Declare new System.timers.timer

    ''' <summary>
    ''' Each underscore flag tells the base server whether that setting applies; _UserLogin and
    ''' _UserPassword are set twice, and the later False is the value that holds.
    ''' </summary>
    Public Sub New()
        _AutoStart = False
        _Enabled = True
        _Interface = False
        _Prefix = False
        _ServerId = True
        _ServerName = True
        _ServerType = True
        _Started = True
        _StartTypeSendData = False
        _StartTypeGetData = False
        _TimeToGetData = False
        _TimeToSendData = False
        _SendDataInterval = False
        _GetDataInterval = False
        _GlobalExchangeFolder = False
        _HTTPAddress = True
        _GoodsGroupList = False
        _UserLogin = True
        _UserPassword = True
        _OnlyTimeToGetData = False
        _OnlyTimeToSendData = False
        _MIPrice = False
        _ServerObject = False
        _UsePricesWithVAT = False
        _ImageFolder = False
        _StartDate = False
        _EndDate = False
        _GlobalExchangeFolder = False
        _FileType = False
        _AlternativeUnload = False
        _StringOption0 = False
        _UserLogin = False
        _UserPassword = False
        SupportedInterfaces = New List(Of Interfaces) From {JalreTia.Interfaces.SQLInterfaceDB}
        SetCulture()
        ' Loads the WarehousePro data whose dbApp values startprocedure later copies into the
        ' window.
        WHProInit(True)
        AssemblyVersion = Reflection.Assembly.GetExecutingAssembly.GetName.ToString
        FileTypes = New List(Of FileTypes) From {JalreTia.FileTypes.DB}
    End Sub
    Private Sub myTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles myTimer.Elapsed
        Try
            ' WithServerStart marks the server as failed and stops both the timer and the server.
            Select Case StartTypeSendData
                Case StartTypes.WithServerStart
                    ServerActiveState = JalreTia.ServerActiveState.ServerError

                    myTimer.Stop()
                    StopWorking()
                Case StartTypes.EveryDayAtExactTime
                    ' Times are compared as text to the second, so this matches only when an
                    ' Elapsed event falls inside that exact second.
                    If (Date.Now.ToString("HH:mm:ss") = TimeToSendData.ToString("HH:mm:ss")) Then

                    End If
                Case StartTypes.ExactDateTime
                    If (Date.Now.ToString("dd/MM/yyyy HH:mm:ss") = TimeToSendData.ToString("dd/MM/yyyy HH:mm:ss")) Then

                    End If
            End Select
        Catch ex As Exception
            ' Any error is logged, the server is stopped and ServerMessage holds the exception
            ' text.
            JalreTia.Managers.Logger.RegisterMessage(Me, ex.Message)
            StopWorking()
            Me.Started = False
            myTimer.Stop()
            ServerMessage = "Error while Optimazing Database. Description: " & vbNewLine & ex.Message
            ServerActiveState = JalreTia.ServerActiveState.ServerError
        End Try
    End Sub

    Public Overrides Sub StartWorking()
        MyBase.StartWorking()
        Application.DoEvents()

        Try
            ' Started is set before the work so that a second call, including one re-entered
            ' through Application.DoEvents, skips it.
            If Me.Started = False Then
                Me.Started = True
                WHProInit(True)
                startprocedure()
                Application.DoEvents()
                JalreTia.Managers.Logger.RegisterMessage(Me, "Started")
                ServerActiveState = JalreTia.ServerActiveState.Working
                ' This stops the server within the same call, and StopWorking then replaces the
                ' Working state with ServerError.
                StopWorking()
            End If

        Catch ex As Exception
            JalreTia.Managers.Logger.RegisterMessage(Me, ex)
            StopWorking()
        End Try
        GC.Collect()
    End Sub

    Public Overrides Sub StopWorking()
        Try
            ' Because of this guard, only the first stop after a start logs Stopped and calls the
            ' base StopWorking.
            If Me.Started = True Then
                Me.Started = False
                GC.Collect()

                MyBase.StopWorking()
                JalreTia.Managers.Logger.RegisterMessage(Me, "Stopped")
                Me.ServerActiveState = JalreTia.ServerActiveState.ServerError
            End If
        Catch ex As Exception
            JalreTia.Managers.Logger.RegisterMessage(Me, ex)
        End Try
        GC.Collect()

    End Sub
    Public Overrides Function ToString() As String
        Return SERVER_TYPE_NAME
    End Function
    Public Sub startprocedure()
        Dim startprocedure As New DBsettings

        ' The parent of the UI culture is its neutral language, so bg-BG gives bg. Any language
        ' other than these four leaves Language unset here.
        If Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "bg" Then startprocedure.Language = "bg"
        If Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "en" Then startprocedure.Language = "en"
        If Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ru" Then startprocedure.Language = "ru"
        If Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ro" Then startprocedure.Language = "ro"
        ' Copies the WarehousePro connection values loaded by WHProInit into the window.
        startprocedure.DatabaseType = WHPro.dbApp.DatabaseType
        startprocedure.Server = WHPro.dbApp.ServerName
        startprocedure.Login = WHPro.dbApp.UserName
        startprocedure.Password = WHPro.dbApp.UserPassword
        startprocedure.Show()
    End Sub

End Class
End Namespace
