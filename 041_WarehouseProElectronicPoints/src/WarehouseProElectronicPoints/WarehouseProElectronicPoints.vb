' Runs scheduled scripts that change partners' balances in the Payments table through the WHPro
' database connection, as a device server hosted by the JalreTia framework. The constructor sets
' the server's settings, their translations and the language of its messages, and then Initialize
' loads the script rows from an XML file and publishes their names as a checkable list.
' StartWorking reads the start type and arms a System.Timers.Timer. Its Elapsed handler decides
' whether a run is due and calls WorkWithPoints, which stops the timer, runs RunScripts and starts
' the timer again. RunScripts matches the checked names against the loaded rows and, by each row's
' schedule and command, calls AddMoneyToGroup, MinusMoneyToGroup or CheckOut, each of which writes
' inside its own database transaction.
Imports DeviceServer.DeviceServer
Imports JalreTia
Imports System.Threading
Imports System.Xml
Imports System.Data
Imports System.IO
Imports System.Data.SqlClient
Imports System.Timers

Namespace WarehouseProElectronicPoints
''' <summary>
''' Keeps its schedule state in lastTick and myTimer and its script definitions in dtScripts. The
''' message texts below are filled once, by the constructor.
''' </summary>
Public Class WarehouseProElectronicPoints
    Inherits JalreTia.DeviceServer
    ''' <summary>
    ''' ToString returns this text, and the constructor uses ToString as the key into the
    ''' translation manager, so changing it moves the translations to a different key.
    ''' </summary>
    Public Const SERVER_TYPE_NAME As String = "WarehousePro Electronic Points"
    Private Shared defString As System.Text.Encoding
    Private OrderNumString As String = ""
    Private FromString As String = ""
    Private WithEvents myTimer As New Timers.Timer
    ''' <summary>
    ''' Time of the previous tick in the two exact-time modes. StartWorking sets it to the start
    ''' time, and the Elapsed handler checks whether the target time falls between lastTick and now.
    ''' </summary>
    Private lastTick As DateTime
    Private ds As New DataSet
    Private ds1 As New DataSet
    ''' <summary>
    ''' These texts are set by the constructor from the UI culture. Under a language other than the
    ''' four it handles, they keep their initial empty value.
    ''' </summary>
    Dim Culture As String = ""
    Dim NoSupportServerMsg As String = ""
    Dim NoSupportMethod As String = ""
    Dim Errormsg As String = ""
    Dim StrOpertype As String = ""
    Dim strNoScript As String = ""
    Dim strAttention As String = ""
    ''' <summary>
    ''' Written into the TransactionNumber of the rows that AddMoneyToGroup and MinusMoneyToGroup
    ''' insert, so the text stored depends on the UI language at construction.
    ''' </summary>
    Dim StrOfficialCharge As String = ""
    ''' <summary>
    ''' Script definitions file read by Initialize. The file name is appended directly to
    ''' AppWorkingFolder.
    ''' </summary>
    Public filename As String = JalreTia.GlobalData.AppWorkingFolder + "EpointsScripts.xml"
    ''' <summary>
    ''' RunScripts reads these columns by position (1 ScriptName, 4 HiddenPartnersGroups, 6 Suma, 7
    ''' Action, 8 Opertype), so the column order built in Initialize must not change.
    ''' </summary>
    Dim dtScripts As DataTable
    Public Sub New()
        MyBase.New()

        ' These flags are inherited members. Among those set True, StartTypeGetData,
        ' GetDataInterval, TimeToGetData, OptionList and BoolOption9 are read later to decide when
        ' scripts run and which ones.
        _FileType = False
        _AutoStart = True
        _BaudRate = False
        _Clients = True
        _DataBits = False
        _Enabled = True
        _Interface = False
        _Parity = False
        _Permission = True
        _PortNumber = False
        _RequestInterval = False
        _ServerId = True
        _ServerName = True
        _ServerType = True
        _Started = True
        _StopBit = False
        _SupportedInterfaces = False

        _ECRSerialNumber = False
        _Liter = True
        _Partner = True
        _Object = True
        _RecordId = False
        _DecimalPlaces = False
        _ServerEncoding = False
        _ServerObject = False
        _ServerPartner = False

        _IPAddress = False
        _IPPort = False
        _Company = False
        _DatabasePath = False
        _DocumentType = False
        _StartDate = False
        _EndDate = False
        _GoodsGroup = False
        _GoodsGroupList = False
        _GlobalExchangeFolder = False
        _StringOption9 = False
        _SendDataInterval = False
        _GetDataInterval = True

        _StartTypeGetData = True
        _StartTypeSendData = False
        _AlternativeUnload = False
        _StartTime = True
        _TimeToGetData = True
        _TimeToSendData = False
        _OnlyTimeToGetData = True
        _OnlyTimeToSendData = False


        _OptionList = True
        _BoolOption9 = True
        Me.LicenseRequired = True

        '----------------Custom Option ----------------------------------------------
        JalreTia.GlobalData.GlobalTranslateManager(ToString()).en.Remove("BoolOption9")
        ' Each language's entry is removed before it is added, so constructing the server again
        ' replaces the text rather than adding the key a second time.
        GlobalData.GlobalTranslateManager(ToString()).en.Add("BoolOption9", "Execute scripts")

        JalreTia.GlobalData.GlobalTranslateManager(ToString()).ru.Remove("BoolOption9")
        GlobalData.GlobalTranslateManager(ToString()).ru.Add("BoolOption9", "Исполнение скриптa")

        JalreTia.GlobalData.GlobalTranslateManager(ToString()).bg.Remove("BoolOption9")
        GlobalData.GlobalTranslateManager(ToString()).bg.Add("BoolOption9", "Изпълнение на скриптовете")

        JalreTia.GlobalData.GlobalTranslateManager(ToString()).ro.Remove("BoolOption9")
        GlobalData.GlobalTranslateManager(ToString()).ro.Add("BoolOption9", "Executa script-uri")

        '----------------List box ---------------------------------------------------
        JalreTia.GlobalData.GlobalTranslateManager(ToString()).en.Remove("OptionList")
        GlobalData.GlobalTranslateManager(ToString()).en.Add("OptionList", "Scripts")

        JalreTia.GlobalData.GlobalTranslateManager(ToString()).ru.Remove("OptionList")
        GlobalData.GlobalTranslateManager(ToString()).ru.Add("OptionList", "Скрипты")

        JalreTia.GlobalData.GlobalTranslateManager(ToString()).bg.Remove("OptionList")
        GlobalData.GlobalTranslateManager(ToString()).bg.Add("OptionList", "Скриптове")

        JalreTia.GlobalData.GlobalTranslateManager(ToString()).ro.Remove("OptionList")
        GlobalData.GlobalTranslateManager(ToString()).ro.Add("OptionList", "Script-uli")


        ' Initialize runs before the culture checks below, so it uses none of the texts they set.
        ' Its one message is the raw exception text.
        Initialize()
        ' Parent turns a specific culture such as en-US into en. A UI culture that is already
        ' neutral has the invariant culture as its parent, so it matches none of the four checks
        ' and the texts stay empty.
        If System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString() = "bg" Then
            Culture = "BG"

            NoSupportServerMsg = "Тази функция работи само с бази данни тип MS SQL Server"
            Errormsg = "Възникнала е грешка, описание на грешката:"
            StrOfficialCharge = "служебно начисляване"
            strAttention = "Внимание!"
            strNoScript = "Няма налични скриптове или няма маркирани скриптове за изпълнение"
        End If
        If System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString() = "en" Then
            Culture = "EN"

            NoSupportServerMsg = "This function work only with database type MS SQL Server"
            Errormsg = "An error has occurred, a description of the error:"
            StrOfficialCharge = "official charge"
            strAttention = "Attention!"
            strNoScript = "No available scripts or no marked scripts to perform"
        End If
        If System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString() = "ru" Then
            Culture = "RU"
            NoSupportServerMsg = "Эта функция работает только с базами данных MS SQL Server"
            Errormsg = "Произошла ошибка, описание ошибки:"
            StrOfficialCharge = "добавлень аванс"
            strAttention = "Внимание!"
            strNoScript = "В наличии нет скриптов или нет отмеченных скриптов для выполнения"

        End If
        ' The Romanian set reuses the English texts for StrOfficialCharge and strNoScript.
        If System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString() = "ro" Then
            Culture = "RO"
            NoSupportServerMsg = "Această caracteristică funcționează numai cu baze de date MS SQL Server"
            Errormsg = "A apărut o eroare, descriere eroare:"
            StrOfficialCharge = "official charge"
            strAttention = "Atenție!"
            strNoScript = "No available scripts or no marked scripts to perform"
        End If
        Me.DocumentTypes = New List(Of JalreTia.MIOperation)(New MIOperation() {MIOperation.AdvancePayment, MIOperation.Order})
        Me.SupportedInterfaces = New List(Of JalreTia.Interfaces)(New Interfaces() {Interfaces.Network})
        SetCulture()
        JalreTia.GlobalData.WHProInit(True)
        ' GetName().ToString() gives the full assembly display name, with version, culture and key
        ' token, not just the version number.
        AssemblyVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().ToString()
        Me.FileTypes = New List(Of FileTypes)(New FileTypes() {JalreTia.FileTypes.CSV})
    End Sub
    ''' <summary>
    ''' Builds the script table and the checkable list that is placed in GlobalData.ListViewOption.
    ''' RunScripts later matches OptionList entries against the ScriptName values listed here.
    ''' </summary>
    Public Overrides Sub Initialize()
        dtScripts = New DataTable
        dtScripts.TableName = "Scripts"
        dtScripts.Columns.Add("ID", System.Type.GetType("System.Int16"))
        dtScripts.Columns.Add("ScriptName", System.Type.GetType("System.String"))
        dtScripts.Columns.Add("Priority", System.Type.GetType("System.Int16"))
        dtScripts.Columns.Add("StepName", System.Type.GetType("System.String"))
        dtScripts.Columns.Add("HiddenPartnersGroups", System.Type.GetType("System.String"))
        dtScripts.Columns.Add("PartnersGroups", System.Type.GetType("System.String"))
        dtScripts.Columns.Add("Suma", System.Type.GetType("System.Double"))
        dtScripts.Columns.Add("Action", System.Type.GetType("System.Int16"))
        dtScripts.Columns.Add("Opertype", System.Type.GetType("System.Int16"))

        If File.Exists(filename) Then
            Try
                ' A read error is shown in a message box and loading goes on with the table as it
                ' stands, so the list below may be partial or empty.
                dtScripts.ReadXml(filename)
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
            ' Several rows may share one ID. A list entry is added only when a row's ID differs
            ' from the previous row's, so the rows of one script must be consecutive. Because last
            ' starts at 0, a leading row with ID 0 adds no entry.
            Dim last As Int32 = 0
            Dim ListView1 As New System.Windows.Forms.ListView
            Dim NewItem As Boolean = False
            For i As Int32 = 0 To dtScripts.Rows.Count - 1
                If last <> dtScripts.Rows(i).Item(0) Then
                    ListView1.Items.Add(dtScripts.Rows(i).Item(1))
                    NewItem = True
                    last = dtScripts.Rows(i).Item(0)
                End If
            Next i
            ' The list is published before its properties are set. It is the same object, so the
            ' settings below still reach whatever shows it.
            JalreTia.GlobalData.ListViewOption = ListView1
            ListView1.CheckBoxes = True
            ListView1.MultiSelect = True
            ListView1.Scrollable = True
            ListView1.Height = 200
            ListView1.View = View.List
        Else
            Dim ListView1 As New System.Windows.Forms.ListView
            ListView1.CheckBoxes = True
            ListView1.MultiSelect = True
            ListView1.Scrollable = True
            ListView1.Height = 200
            ListView1.View = View.List
            ' No file was found, so a single placeholder entry is shown. dtScripts stays empty
            ' here, so RunScripts finds no rows whatever OptionList holds.
            ListView1.Items.Add("No scripts")


            JalreTia.GlobalData.ListViewOption = ListView1

        End If
    End Sub
    ''' <summary>
    ''' Runs on a pool thread for each Elapsed event. Any exception stops the timer and the server
    ''' and leaves the state at ServerError.
    ''' </summary>
    Private Sub myTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles myTimer.Elapsed
        Try
            ' In Cycle mode every tick is a run. WorkWithPoints stops the timer during the run and
            ' starts it again afterward, so the next interval counts from the end of the run.
            Select Case StartTypeGetData
                Case StartTypes.Cycle
                    WorkWithPoints()
                Case StartTypes.EveryDayAtExactTime
                    ' In this mode the timer ticks every second, and the run fires when the clock
                    ' passes the configured time to the second between two ticks, so once a day.
                    Dim nowTick As DateTime = DateTime.Now
                    ' Example with TimeToGetData at 09:00:00. At a tick where lastTick is
                    ' 08:59:59.6, the target is 09:00:00 today, and a now of 09:00:00.6 has passed
                    ' it, so the run fires. At the next tick lastTick is 09:00:00.6, the target is
                    ' not after it, so the target moves to tomorrow.
                    Dim target As DateTime = lastTick.Date.Add(New TimeSpan(TimeToGetData.Hour, TimeToGetData.Minute, TimeToGetData.Second))
                    If target <= lastTick Then target = target.AddDays(1)
                    ' lastTick is updated before the run, so a run that lasts longer than a tick
                    ' cannot make the same target fire twice.
                    lastTick = nowTick
                    If nowTick >= target Then
                        WorkWithPoints()
                    End If
                Case StartTypes.ExactDateTime
                    ' This is the same check on the configured date and time, so the run fires at
                    ' most once.
                    Dim nowTick As DateTime = DateTime.Now
                    ' If TimeToGetData has already passed when StartWorking sets lastTick, the
                    ' first condition is never true and no run happens.
                    Dim passed As Boolean = lastTick < TimeToGetData AndAlso nowTick >= TimeToGetData
                    lastTick = nowTick
                    If passed Then
                        WorkWithPoints()
                    End If
            End Select
            GC.Collect()
        Catch ex As Exception
            JalreTia.Managers.Logger.RegisterMessage(Me, ex.Message)
            ServerMessage = "Error:" + vbNewLine + ex.Message
            myTimer.Stop()
            MyBase.StopWorking()
            ServerActiveState = ServerActiveState.ServerError
        End Try
        GC.Collect()
    End Sub
    ''' <summary>
    ''' Every OptionList entry is compared with every row's ScriptName. As a result, each row of a
    ''' checked script is handled, and a name listed twice runs twice. A row whose Opertype matches
    ''' none of the three commands keeps TypeScript from the previous matched row. Before any row
    ''' has matched, TypeScript is 0 and no call is made.
    ''' </summary>
    Private Sub RunScripts()
        Dim arr() As String = OptionList.Split(";")
        Dim TypeScript As Int16 = 0
        ' DayOfWeek numbers Sunday as 0 through Saturday as 6, which the weekday cases below
        ' compare against.
        Dim NowDayWeek As Int16 = Date.Now.DayOfWeek
        Dim NowDay As Int16 = Date.Now.Day
        Dim Find As Boolean = False

        For i As Int32 = 0 To arr.Length - 1
            For k As Int32 = 0 To dtScripts.Rows.Count - 1
                If arr.GetValue(i).ToString() = dtScripts.Rows(k).Item(1).ToString() Then
                    ' Column 8 (Opertype) selects the command: 1 adds Suma to each partner, 2
                    ' cancels the group's OperType 36 balances, and 3 settles OperType 2 and 16
                    ' payments.
                    Select Case dtScripts.Rows(k).Item(8)
                        Case ScriptCommand.Add : TypeScript = 1
                        Case ScriptCommand.Minus : TypeScript = 2
                        Case ScriptCommand.SettlementPayment : TypeScript = 3

                    End Select
                    ' Column 7 (Action) selects the schedule. The checks use only the date of the
                    ' run, so in Cycle mode a weekday or month-day script runs on every cycle of
                    ' its day.
                    Select Case dtScripts.Rows(k).Item(7)
                        ' ByDay has no date check, so the script runs on every run.
                        Case Schedule.ByDay
                            If TypeScript = 1 Then
                                AddMoneyToGroup(dtScripts.Rows(k).Item(4), dtScripts.Rows(k).Item(6))
                            ElseIf TypeScript = 2 Then
                                MinusMoneyToGroup(dtScripts.Rows(k).Item(4), dtScripts.Rows(k).Item(6))
                            ElseIf TypeScript = 3 Then
                                CheckOut(dtScripts.Rows(k).Item(4), dtScripts.Rows(k).Item(6))
                            End If
                        ' ByWeek runs only on Mondays (DayOfWeek 1). The following six cases each
                        ' run on one weekday: Tuesday (2) through Saturday (6), then Sunday (0).
                        Case Schedule.ByWeek
                            If NowDayWeek = 1 Then
                                If TypeScript = 1 Then
                                    AddMoneyToGroup(dtScripts.Rows(k).Item(4), dtScripts.Rows(k).Item(6))
                                ElseIf TypeScript = 2 Then
                                    MinusMoneyToGroup(dtScripts.Rows(k).Item(4), dtScripts.Rows(k).Item(6))
                                ElseIf TypeScript = 3 Then
                                    CheckOut(dtScripts.Rows(k).Item(4), dtScripts.Rows(k).Item(6))
                                End If
                            End If
                        Case Schedule.ByRIAD
                            If NowDayWeek = 2 Then
                                If TypeScript = 1 Then
                                    AddMoneyToGroup(dtScripts.Rows(k).Item(4), dtScripts.Rows(k).Item(6))
                                ElseIf TypeScript = 2 Then
                                    MinusMoneyToGroup(dtScripts.Rows(k).Item(4), dtScripts.Rows(k).Item(6))
                                ElseIf TypeScript = 3 Then
                                    CheckOut(dtScripts.Rows(k).Item(4), dtScripts.Rows(k).Item(6))
                                End If
                            End If
                        Case Schedule.BySRDA
                            If NowDayWeek = 3 Then
                                If TypeScript = 1 Then
                                    AddMoneyToGroup(dtScripts.Rows(k).Item(4), dtScripts.Rows(k).Item(6))
                                ElseIf TypeScript = 2 Then
                                    MinusMoneyToGroup(dtScripts.Rows(k).Item(4), dtScripts.Rows(k).Item(6))
                                ElseIf TypeScript = 3 Then
                                    CheckOut(dtScripts.Rows(k).Item(4), dtScripts.Rows(k).Item(6))
                                End If
                            End If
                        Case Schedule.ByCHETV
                            If NowDayWeek = 4 Then
                                If TypeScript = 1 Then
                                    AddMoneyToGroup(dtScripts.Rows(k).Item(4), dtScripts.Rows(k).Item(6))
                                ElseIf TypeScript = 2 Then
                                    MinusMoneyToGroup(dtScripts.Rows(k).Item(4), dtScripts.Rows(k).Item(6))
                                ElseIf TypeScript = 3 Then
                                    CheckOut(dtScripts.Rows(k).Item(4), dtScripts.Rows(k).Item(6))
                                End If
                            End If
                        Case Schedule.ByPETAK
                            If NowDayWeek = 5 Then
                                If TypeScript = 1 Then
                                    AddMoneyToGroup(dtScripts.Rows(k).Item(4), dtScripts.Rows(k).Item(6))
                                ElseIf TypeScript = 2 Then
                                    MinusMoneyToGroup(dtScripts.Rows(k).Item(4), dtScripts.Rows(k).Item(6))
                                ElseIf TypeScript = 3 Then
                                    CheckOut(dtScripts.Rows(k).Item(4), dtScripts.Rows(k).Item(6))
                                End If
                            End If
                        Case Schedule.BySUBOTA
                            If NowDayWeek = 6 Then
                                If TypeScript = 1 Then
                                    AddMoneyToGroup(dtScripts.Rows(k).Item(4), dtScripts.Rows(k).Item(6))
                                ElseIf TypeScript = 2 Then
                                    MinusMoneyToGroup(dtScripts.Rows(k).Item(4), dtScripts.Rows(k).Item(6))
                                ElseIf TypeScript = 3 Then
                                    CheckOut(dtScripts.Rows(k).Item(4), dtScripts.Rows(k).Item(6))
                                End If
                            End If
                        Case Schedule.ByNEDELUA
                            If NowDayWeek = 0 Then
                                If TypeScript = 1 Then
                                    AddMoneyToGroup(dtScripts.Rows(k).Item(4), dtScripts.Rows(k).Item(6))
                                ElseIf TypeScript = 2 Then
                                    MinusMoneyToGroup(dtScripts.Rows(k).Item(4), dtScripts.Rows(k).Item(6))
                                ElseIf TypeScript = 3 Then
                                    CheckOut(dtScripts.Rows(k).Item(4), dtScripts.Rows(k).Item(6))
                                End If
                            End If
                        Case Schedule.ByManth
                            ' ByManth runs only on the first day of the month.
                            If Date.Now.Day = 1 Then
                                If TypeScript = 1 Then
                                    AddMoneyToGroup(dtScripts.Rows(k).Item(4), dtScripts.Rows(k).Item(6))
                                ElseIf TypeScript = 2 Then
                                    MinusMoneyToGroup(dtScripts.Rows(k).Item(4), dtScripts.Rows(k).Item(6))
                                ElseIf TypeScript = 3 Then
                                    CheckOut(dtScripts.Rows(k).Item(4), dtScripts.Rows(k).Item(6))
                                End If
                            End If
                        Case Schedule.ByENDOFMOUNTH
                            ' DaysInMonth gives the last day of the month, for example 30 for a
                            ' 30-day month, so this case runs only on that day.
                            If Date.Now.Day = Date.DaysInMonth(Date.Now.Year, Date.Now.Month) Then
                                If TypeScript = 1 Then
                                    AddMoneyToGroup(dtScripts.Rows(k).Item(4), dtScripts.Rows(k).Item(6))
                                ElseIf TypeScript = 2 Then
                                    MinusMoneyToGroup(dtScripts.Rows(k).Item(4), dtScripts.Rows(k).Item(6))
                                ElseIf TypeScript = 3 Then
                                    CheckOut(dtScripts.Rows(k).Item(4), dtScripts.Rows(k).Item(6))
                                End If
                            End If
                    End Select

                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' Gives every partner in the groups whose code matches PartnersGroups one OperType 36 payment
    ''' of Sum. A Sum of zero or less adds nothing.
    ''' </summary>
    Private Sub AddMoneyToGroup(ByVal PartnersGroups As String, ByVal Sum As Double)
        If Sum <= 0 Then Exit Sub
        Dim ds As New DataSet
        ' PartnersGroups is used as a LIKE pattern with single quotes doubled, so % and _ in it
        ' still act as wildcards. Groups are matched on the absolute value of GroupID. The WHERE
        ' on pg.code drops partners without a matching group, despite the left join.
        ds = WHPro.dbApp.ExecuteDataset("select p.id from partners p left join partnersgroups pg on abs(p.groupid)=pg.id where pg.code like '" + Replace(PartnersGroups, "'", "''") + "' ")
        If ds.Tables(0).Rows.Count > 0 Then

            ' All the inserts share one transaction. If any of them fails, the rollback also
            ' undoes the inserts made before it.
            WHPro.dbApp.BeginTransaction()
            Try
                For Each row In ds.Tables(0).Rows
                    ' Sum is formatted with the invariant culture, so 12.5 is written as 12.5
                    ' rather than 12,5 in the SQL. Mode 1 and Sign 1 make the row count as +Sum in
                    ' the qtty*sign*mode total that MinusMoneyToGroup reads.
                    WHPro.dbApp.ExecuteNonQuery("INSERT INTO [Payments] ([Acct],[OperType],[PartnerID],[Qtty],[Mode],[Sign],[Date],[UserID],[ObjectID],[UserRealTime],[Type],[TransactionNumber],[EndDate]) VALUES (0,36," + row(0).ToString() + "," + Sum.ToString(Globalization.CultureInfo.InvariantCulture) + ",1,1,getdate(),1,1,getdate(),1,'" + StrOfficialCharge + "',getdate())")

                Next

                WHPro.dbApp.CommitTransaction()
            Catch ex As Exception
                JalreTia.Managers.Logger.RegisterMessage(Me, ex)
                ServerMessage = String.Concat(Errormsg, vbNewLine, ex.Message)
                WHPro.dbApp.RollBackTransaction()
            End Try


        End If
    End Sub
    ''' <summary>
    ''' Sum is not used here. For each partner of the matching groups that has OperType 36 rows, a
    ''' row is added that cancels that partner's OperType 36 balance.
    ''' </summary>
    Private Sub MinusMoneyToGroup(ByVal PartnersGroups As String, ByVal Sum As Double)
        Dim ds As New DataSet
        ' The balance is the sum of qtty*sign*mode, rounded to two places. Partners with no
        ' OperType 36 rows are not returned and get no row.
        ds = WHPro.dbApp.ExecuteDataset("select p.id,round(SUM(pp.qtty*pp.sign*pp.mode),2) from Payments pp left join partners p on pp.partnerid=P.id left join partnersgroups pg on abs(p.groupid)=pg.id where pp.opertype=36 and pg.code like '" + Replace(PartnersGroups, "'", "''") + "' group by p.id")
        If ds.Tables(0).Rows.Count > 0 Then


            WHPro.dbApp.BeginTransaction()
            Try
                For Each row In ds.Tables(0).Rows
                    ' The balance goes in as Qtty with Mode -1, so the new row adds the balance's
                    ' negation. Example: a balance of 25.00 adds 25 with Mode -1, leaving 0, and a
                    ' balance of -10 adds -10 with Mode -1, also leaving 0. A balance of 0 still
                    ' adds a zero row.
                    WHPro.dbApp.ExecuteNonQuery("INSERT INTO [Payments] ([Acct],[OperType],[PartnerID],[Qtty],[Mode],[Sign],[Date],[UserID],[ObjectID],[UserRealTime],[Type],[TransactionNumber],[EndDate]) VALUES (0,36," + row(0).ToString() + "," + Convert.ToString(row(1), Globalization.CultureInfo.InvariantCulture) + ",-1,1,getdate(),1,1,getdate(),1,'" + StrOfficialCharge + "',getdate())")


                Next

                WHPro.dbApp.CommitTransaction()
            Catch ex As Exception
                JalreTia.Managers.Logger.RegisterMessage(Me, ex)
                ServerMessage = String.Concat(Errormsg, vbNewLine, ex.Message)
                WHPro.dbApp.RollBackTransaction()
            End Try

        End If
    End Sub
    Private Sub CheckOut(ByVal PartnersGroups As String, ByVal Sum As Double)
        ' The temporary table, both inserts and the final drop run as one batch inside this
        ' transaction, so a failure rolls back the inserted payments.
        WHPro.dbApp.BeginTransaction()
        Try
            ' Sum is not used here. For OperType 2 and 16, each group of rows with the same Acct,
            ' partner, OperType, object and EndDate whose signed total is below -0.005 gets one
            ' new row carrying the negated total, so that group nets to zero. Totals within half a
            ' hundredth of zero are left alone. Example: a total of -37.40 adds a row of 37.40
            ' with Mode 1 and Sign 1. #temppayments is a local temporary table that only this
            ' connection sees; it is dropped first if it exists and dropped again at
            ' the end. Unlike the other two scripts, the join here uses GroupID as stored rather
            ' than its absolute value.
            WHPro.dbApp.ExecuteNonQuery("IF object_id('tempdb..#temppayments') IS NOT NULL BEGIN DROP TABLE #temppayments END create table #temppayments(acct int,opertype int,PartnerID int,qtty float,mode int,sign int,date smalldatetime,userid int,objectid int,Userrealtime datetime,type int,Transactionnumber nvarchar(255),Enddate smalldatetime) insert into #temppayments(Acct,opertype,Partnerid,qtty,mode,sign,date,userid,objectid,Userrealtime,type,Transactionnumber,Enddate)  SELECT Payments.Acct,Payments.opertype,Payments.PartnerID,sum(Payments.Qtty*Payments.Mode*Payments.Sign)*-1 as qtty,1,1,GETDATE(),1,Payments.objectid,GETDATE(),1,'Служебно Разплащане',Payments.EndDate FROM Payments left join Partners on Payments.PartnerID=Partners.ID left join PartnersGroups on Partners.GroupID=PartnersGroups.ID where PartnersGroups.code like '" + Replace(PartnersGroups.ToString(), "'", "''") + "' and (Payments.OperType=2 or Payments.OperType=16) group by Payments.Acct,Payments.partnerid,Payments.opertype,Payments.objectid,Payments.EndDate,PartnersGroups.code having sum(Qtty*Mode*Sign)<-0.005 insert into payments(Acct,opertype,Partnerid,qtty,mode,sign,date,userid,objectid,Userrealtime,type,Transactionnumber,Enddate) select Acct,opertype,Partnerid,qtty,mode,sign,date,userid,objectid,Userrealtime,type,Transactionnumber,Enddate from #temppayments  drop table #temppayments")

            WHPro.dbApp.CommitTransaction()
        Catch ex As Exception
            JalreTia.Managers.Logger.RegisterMessage(Me, ex)
            ServerMessage = String.Concat(Errormsg, vbNewLine, ex.Message)
            WHPro.dbApp.RollBackTransaction()
        End Try
    End Sub

    ''' <summary>
    ''' Performs one run of the scripts, called from the timer or from StartWorking. The timer is
    ''' stopped on entry and started again only after a run that completes without stopping the
    ''' server.
    ''' </summary>
    Private Sub WorkWithPoints()
        Try
            myTimer.Stop()
            ServerActiveState = ServerActiveState.Working
            Dim DatabaseType = JalreTia.GlobalData.WHPro.dbApp.DatabaseType
            ' Only DatabaseType 1 is accepted. Any other value stops the server before any script
            ' runs and shows NoSupportServerMsg, which blocks this thread until the box is closed.
            If DatabaseType <> 1 Then
                MyBase.StopWorking()
                Me.StopWorking()
                myTimer.Stop()
                MsgBox(NoSupportServerMsg, MsgBoxStyle.Information)
                System.GC.Collect()
                Exit Sub
            End If
            ' With BoolOption9 off, no scripts run. The management window opens with the current
            ' connection settings and the server stops, so the timer is not restarted. The window
            ' is shown on the host's window thread (its first open form), also when this run comes
            ' from the timer's pool thread, which has no message loop.
            If BoolOption9 Then
                RunScripts()
            Else
                Dim lang As String = Thread.CurrentThread.CurrentUICulture.Parent.ToString
                System.Windows.Forms.Application.OpenForms(0).BeginInvoke(New System.Windows.Forms.MethodInvoker(Sub()
                                        Dim frm As New Form1
                                        frm.Login = JalreTia.GlobalData.WHPro.config.UserName
                                        frm.Password = JalreTia.GlobalData.WHPro.config.UserPassword
                                        frm.Database = JalreTia.GlobalData.WHPro.config.DatabaseName
                                        frm.Server = JalreTia.GlobalData.WHPro.config.ServerName
                                        frm.Language = lang
                                        frm.Show()
                                    End Sub))
                StopWorking()
                Exit Sub
            End If
            ' Database errors inside each script's transaction are caught in the script method, so
            ' later scripts still run. Errors outside those blocks reach the Catch below and stop
            ' the server.
            myTimer.Start()

            ServerActiveState = ServerActiveState.Idle
            GC.Collect()
        Catch ex As Exception
            JalreTia.Managers.Logger.RegisterMessage(Me, ex)
            ServerMessage = String.Concat(Errormsg, vbNewLine, ex.Message)
            MyBase.StopWorking()
            Me.StopWorking()
            myTimer.Stop()
            GC.Collect()
        End Try
    End Sub
    ''' <summary>
    ''' Does its setup only while the server is not Started. A second call while Started does
    ''' nothing beyond MyBase.StartWorking and the encoding lookup.
    ''' </summary>
    Public Overrides Sub StartWorking()
        Try
            MyBase.StartWorking()
            ' The encoding is looked up by ServerEncoding in the global dictionary. A failure here
            ' is only logged, by the outermost Catch, and the server is not marked Started.
            defString = System.Text.Encoding.GetEncoding(GlobalData.EncodingDictionary(Me.ServerEncoding))
            Try
                If Not Started Then
                    Started = True
                    JalreTia.GlobalData.WHProInit(True)
                    If BoolOption9 Then
                        ' Splitting an empty OptionList yields one empty entry, so a blank first
                        ' entry means no script is checked. A list that starts with a semicolon is
                        ' refused the same way.
                        Dim arr() As String = OptionList.Split(";")
                        If arr.GetValue(0).ToString() = "" Then
                            MsgBox(strNoScript, MsgBoxStyle.Critical, strAttention)
                            StopWorking()
                            Exit Sub
                        End If
                    End If


                    Try
                        Select Case StartTypeGetData
                            ' WithServerStart runs the scripts once and then stops the server.
                            ' This also undoes the timer restart in WorkWithPoints, and the state
                            ' is left at ServerError.
                            Case StartTypes.WithServerStart
                                WorkWithPoints()
                                myTimer.Stop()
                                MyBase.StopWorking()
                                Me.StopWorking()
                                ServerActiveState = ServerActiveState.ServerError
                                Exit Sub
                            Case StartTypes.Cycle
                                ' GetDataInterval is in minutes, so 15 gives 900000 ms. Inside
                                ' this case the If always takes its first branch.
                                myTimer.Interval = If((StartTypeGetData = StartTypes.Cycle), (GetDataInterval * 60000), 60000)
                                myTimer.Enabled = True
                                myTimer.Start()
                            Case StartTypes.EveryDayAtExactTime
                                ' One-second ticks let the Elapsed handler see the target time
                                ' pass between two ticks.
                                lastTick = DateTime.Now
                                myTimer.Interval = 1000
                                myTimer.Enabled = True
                                myTimer.Start()
                            Case StartTypes.ExactDateTime
                                ' Uses the same one-second polling as the daily mode, so the
                                ' handler fires once, when TimeToGetData falls between two ticks.
                                lastTick = DateTime.Now
                                myTimer.Interval = 1000
                                myTimer.Enabled = True
                                myTimer.Start()
                        End Select
                        ' Any other start type arms no timer, so the server only goes Idle and
                        ' runs nothing.
                        Managers.Logger.RegisterMessage(Me, "Started")
                        GC.Collect()
                    Catch ex As Exception
                        Managers.Logger.RegisterMessage(Me, ex)

                        ServerMessage = "Error:" + vbNewLine + ex.Message
                        myTimer.Stop()
                        MyBase.StopWorking()
                        ServerActiveState = ServerActiveState.ServerError
                        ' Started is reset so that a later StartWorking can try again.
                        Started = False
                        Exit Sub
                    End Try

                    ServerActiveState = ServerActiveState.Idle
                End If
            Catch ex As Exception
                Managers.Logger.RegisterMessage(Me, ex)
                ServerActiveState = ServerActiveState.ServerError
                Me.StopWorking()
                Started = False
            End Try
        Catch ex As Exception
            Managers.Logger.RegisterMessage(Me, ex)
        End Try
    End Sub


    ''' <summary>
    ''' Acts only while Started, so calling it again after a stop does nothing. The state it leaves
    ''' behind is ServerError.
    ''' </summary>
    Public Overrides Sub StopWorking()
        Try
            If Started Then
                Started = False
                myTimer.Stop()
                GC.Collect()
                MyBase.StopWorking()
                Managers.Logger.RegisterMessage(Me, "Stopped")
                ServerActiveState = ServerActiveState.ServerError
            End If

        Catch ex As Exception
            Managers.Logger.RegisterMessage(Me, ex)
        End Try
        GC.Collect()
    End Sub


    Public Overrides Function ToString() As String
        Return SERVER_TYPE_NAME
    End Function
End Class
End Namespace
