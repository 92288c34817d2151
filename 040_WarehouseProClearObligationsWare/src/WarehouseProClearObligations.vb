' Settles partners' outstanding payment balances in the warehouse database by inserting offsetting
' payment rows on a timer. The constructor marks which host settings apply, picks localized
' result-message fragments and initializes the shared warehouse data. StartWorking sets the timer
' interval and starts it, and the Elapsed handler uses the start type to decide whether
' ClearObligations runs on that tick. ClearObligations stops the timer for the length of a run,
' writes every insert in one transaction, and restarts the timer only while Started is still true,
' so StopWorking also stops a run in progress from being rescheduled.
Imports Telbebex.Database
Imports Telbebex.Common
Imports Telbebex.Common.Security
Imports Telbebex.Nomenclatures
Imports System.Threading
Imports System.Reflection
Imports Telbebex.Data
Imports JalreTia
Imports JalreTia.Managers

''' <summary>
''' Процедура сервера, що очищує взаєморозрахунки
''' </summary>
Public Class WarehouseProClearObligations
    Inherits JalreTia.DeviceServer
    ''' <summary>
    ''' Тип сервера заданий константою
    ''' </summary>
    Public Const SERVER_TYPE_NAME As String = "WarehousePro Clear Obligations"
    ''' <summary>
    ''' Shared across all instances, so the last server to start sets the encoding for all of them.
    ''' </summary>
    Shared defString As System.Text.Encoding
    Public ds As New DataSet
    ''' <summary>
    ''' Таймер обробки запитів до сервера
    ''' </summary>
    Private WithEvents myTimer As New Timers.Timer

    ''' <summary>
    ''' Both fragments stay empty unless the UI culture's parent is bg, en, ru or ro; the result
    ''' message then holds only the count and the sum.
    ''' </summary>
    Dim CustomServerMessagePayed As String = ""
    Dim CustomServerMessageFor As String = ""

    ''' <summary>
    ''' Констрктор класу WarehouseProClearObligations
    ''' Виставляються потрібні параметри
    ''' </summary>
    Public Sub New()
        MyBase.New()

        ' True marks a setting this server uses: in the code below, only the send-data start type,
        ' time and interval drive the timer, and their get-data counterparts are off.
        _AutoStart = True
        _Enabled = True
        _Interface = False
        _Prefix = True
        _ServerId = True
        _ServerName = True
        _ServerType = True
        _Started = True
        _PartnersGroupsList = True
        _StartTypeSendData = True
        _StartTypeGetData = False
        _TimeToGetData = False
        _TimeToSendData = True
        _SendDataInterval = True
        _GetDataInterval = False
        _GlobalExchangeFolder = False
        _HTTPAddress = True
        _GoodsGroupList = False
        _UserLogin = False
        _UserPassword = False
        _OnlyTimeToGetData = False
        _OnlyTimeToSendData = True
        _MIPrice = False
        _ServerObject = True
        _UsePricesWithVAT = False
        _ImageFolder = False
        _StartDate = False
        _EndDate = False
        _GlobalExchangeFolder = False
        _FileType = False
        _Option2 = False
        _Option3 = False

        Me.LicenseRequired = True
        ' A specific culture such as bg-BG has the neutral culture bg as its parent, so each
        ' language is matched whatever its region.
        If Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "bg" Then
            CustomServerMessagePayed = "Разплатени "
            CustomServerMessageFor = " документа за сума:"
        End If
        If Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "en" Then
            CustomServerMessagePayed = "Settled "
            CustomServerMessageFor = " documents for sum:"
        End If
        If Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ru" Then
            CustomServerMessagePayed = "Оплачены "
            CustomServerMessageFor = " док на сумму:"
        End If
        If Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ro" Then
            CustomServerMessagePayed = "Socoteală "
            CustomServerMessageFor = " documente pentru suma:"
        End If

        Me.SupportedInterfaces = New List(Of Interfaces) From {Interfaces.WarehousePro}

        SetCulture()
        GlobalData.WHProInit(True)

        Me.AssemblyVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().ToString()

        Me.FileTypes = New List(Of JalreTia.FileTypes) From {JalreTia.FileTypes.Dbf}

    End Sub


    ''' <summary>
    ''' The exact-time modes compare strings formatted to the second, which is why non-cycle modes
    ''' poll every 500 ms. Any exception is logged and shown as the server message, and the server
    ''' is stopped.
    ''' </summary>
    Private Sub myTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles myTimer.Elapsed

        Try
            Select Case StartTypeSendData
                ' Runs once, then stops the server.
                Case StartTypes.WithServerStart 'Work one time
                    ClearObligations()
                    Me.StopWorking()

                Case StartTypes.Cycle 'START_INTERVAL
                    ClearObligations()

                Case StartTypes.EveryDayAtExactTime 'HH:mm:ss
                    If DateTime.Now.ToString("HH:mm:ss") = TimeToSendData.ToString("HH:mm:ss") Then ClearObligations()

                Case StartTypes.ExactDateTime 'dd/MM/yyyy HH:mm:ss
                    If DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") = TimeToSendData.ToString("dd/MM/yyyy HH:mm:ss") Then ClearObligations()
            End Select
        Catch exp As Exception
            Logger.RegisterMessage(Me, exp.Message)
            ServerMessage = "Error:" & vbCrLf & exp.Message
            MyBase.StopWorking()
            ServerActiveState = ServerActiveState.Stopped
        End Try
    End Sub

    Private Sub ClearObligations()
        Dim mytables As New DataSet

        myTimer.Stop()
        Dim WHProNomenclature As Objects
        Dim partnerGroupIds As String
        Dim settledCount As Integer
        Dim settledTotal As Double = 0.0

        ' Drops the first and last characters and keeps only digits, commas and minus signs, so
        ' "[3,5]" becomes "3,5]" and then "3,5". An empty list makes Remove throw, and the Elapsed
        ' handler catches it.
        partnerGroupIds = Me.PartnersGroupsIDList.Remove(0, 1)
        If Len(partnerGroupIds) > 1 Then partnerGroupIds = partnerGroupIds.Remove(partnerGroupIds.Length - 1, 1)
        partnerGroupIds = New String(partnerGroupIds.Where(Function(ch) Char.IsDigit(ch) OrElse ch = ","c OrElse ch = "-"c).ToArray())

        ServerActiveState = ServerActiveState.Working

        settledTotal = 0.0
        settledCount = 0

        WHProNomenclature = New Objects(GlobalData.WHPro.dbApp, GlobalData.WHPro.dbApp, GlobalData.WHPro.config)

        ' If the configured object is not found, the lookup falls back to Find(1); the found
        ' object's ID then filters the payments.
        If GlobalData.WHPro.objects.Find(ServerObject) = INomenclature.SearchResultsType.NotFound Then
            GlobalData.WHPro.objects.Find(1)
        End If

        ' Per account, partner, operation type, object and end date, sums Qtty*Mode*Sign and keeps
        ' only groups below -0.005, which skips rounding residues. The sum is negated, so a
        ' balance of -120.50 yields 120.50. The constant columns put each row in the column order
        ' the insert writes.
        mytables = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT Payments.Acct,Payments.opertype,Payments.PartnerID,sum(Payments.Qtty*Payments.Mode*Payments.Sign)*-1,1,1,getdate(),1,Payments.objectid,GETDATE(),1,'Payed in MUC',Payments.EndDate FROM Payments join Partners on Payments.PartnerID=Partners.ID join PartnersGroups on Partners.GroupID=PartnersGroups.ID where PartnersGroups.id in (" & partnerGroupIds & ") and (Payments.OperType=2 or Payments.OperType=16) and payments.ObjectID=" & GlobalData.WHPro.objects.Object.ID.ToString() & " group by Payments.Acct,Payments.partnerid,Payments.opertype,Payments.objectid,Payments.EndDate,PartnersGroups.code having(sum(Qtty * Mode * Sign) < -0.005)")
        Dim rowsFirstTable As DataRow
        Dim dateq As String

        Try
            GlobalData.WHPro.dbApp.BeginTransaction()

            ' The amount is written with the invariant culture so its decimal separator is a point
            ' under any server culture. Columns 6 and 9 are replaced by getdate().
            For Each rowsFirstTable In mytables.Tables(0).Rows
                dateq = Format(CType(rowsFirstTable.Item(12), Date), "yyyy-MM-dd")
                GlobalData.WHPro.dbApp.ExecuteNonQuery("insert into payments values(" & rowsFirstTable(0).ToString & "," & rowsFirstTable(1).ToString & "," & rowsFirstTable(2).ToString & "," & Convert.ToString(rowsFirstTable(3), System.Globalization.CultureInfo.InvariantCulture) & "," & rowsFirstTable(4).ToString & "," & rowsFirstTable(5).ToString & ",getdate()," & rowsFirstTable(7).ToString & "," & rowsFirstTable(8).ToString & ",getdate()," & rowsFirstTable(10).ToString & ",'" & rowsFirstTable(11).ToString & "','" & dateq & "')")

                ' The cell is an Object, so this addition is late-bound into the Double total.
                settledTotal = settledTotal + rowsFirstTable(3)
                settledCount = settledCount + 1
            Next

            ' The commit follows all the rows. If any insert fails, all of them roll back, the
            ' server stops, and the timer stopped above is not restarted.
            GlobalData.WHPro.dbApp.CommitTransaction()
        Catch ex As Exception
            GlobalData.WHPro.dbApp.RollBackTransaction()
            Me.ServerMessage = "Error: " & vbCrLf & ex.Message
            Me.StopWorking()
            Exit Sub
        End Try

        ' For example, 3 rows totalling 120.5 under English give "Settled 3 documents for
        ' sum:120.5"; the "#.##" format writes 0.5 as ".5".
        If settledCount > 0 Then Me.ServerMessage = CustomServerMessagePayed & settledCount.ToString() & CustomServerMessageFor & Format(settledTotal, "#.##").ToString()
        ServerActiveState = ServerActiveState.Idle

        ' a server stopped while this run went on stays stopped
        If Me.Started Then myTimer.Start()
        System.GC.Collect()

    End Sub

    Public Overrides Sub StartWorking()

        MyBase.StartWorking()

        ' This lookup sits outside the Try, so an unknown encoding key reaches the caller instead
        ' of being logged here.
        defString = System.Text.Encoding.GetEncoding(GlobalData.EncodingDictionary(Me.ServerEncoding))

        Try

            ' The guard keeps a second start from reinitializing the data and restarting the
            ' timer.
            If Not Me.Started Then
                Me.Started = True

                GlobalData.WHProInit(True)

                ' Cycle converts minutes to milliseconds, so 5 gives 300000; every other mode
                ' polls every 500 ms.
                myTimer.Interval = If(Me.StartTypeSendData = StartTypes.Cycle, Me.SendDataInterval * 60000, 500)

                myTimer.Enabled = True

                myTimer.Start()

                Logger.RegisterMessage(Me, "Started")
                Me.ServerActiveState = ServerActiveState.Idle
            End If
        Catch exp As Exception
            Logger.RegisterMessage(Me, exp)
            StopWorking()
        End Try
        System.GC.Collect()
    End Sub

    Public Overrides Sub StopWorking()
        Try
            ' Clearing Started first means a ClearObligations run already under way will not
            ' restart the timer when it ends.
            If Me.Started Then
                Me.Started = False
                System.GC.Collect()
                MyBase.StopWorking()
                myTimer.Stop()
                Logger.RegisterMessage(Me, "Stopped")
                Me.ServerActiveState = ServerActiveState.Stopped
            End If
        Catch exp As Exception
            Logger.RegisterMessage(Me, exp)
        End Try
        System.GC.Collect()
    End Sub

    ''' <summary>
    ''' Returns the fixed server type name.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return WarehouseProClearObligations.SERVER_TYPE_NAME
    End Function


End Class
