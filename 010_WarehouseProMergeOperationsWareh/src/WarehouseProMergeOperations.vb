' Compresses a WarehousePro database by collapsing many operation rows of one day into fewer rows.
' A timer, or a single run at start, calls CheckForOpertypesFromList, CheckDates and
' MergeOperations in that order. The first turns the checked option captions into the Opertype
' flags and Months. The second picks the StartDate to EndDate window and the Merge flag, and the
' third walks that window day by day. For each day, paid and uninvoiced sales (OperType 2), raw
' materials (5) and production (6) that share date, location, partner, prices, discount and,
' optionally, lot are replaced by one row per good, and sales payments and cash-book entries are
' rebuilt to match. Each finished window is logged to ApplicationLog, and CheckDates reads that
' log to choose the next window.
Imports DeviceServer
Imports Telbebex.Data
Imports System.Text
Imports JalreTia
Imports WarehouseProMergeOperations
Imports System.ComponentModel
Imports Telbebex.Setup

''' <summary>
''' Runs as a device server. The base class supplies the settings read here (StartTypeSendData,
''' SendDataInterval, TimeToSendData, StartDate, EndDate, OptionList, OptionList1,
''' AlternativeUnload) and the Started, ServerMessage and ServerActiveState members this class
''' updates while it works.
''' </summary>
Public Class WarehouseProMergeOperations

    Inherits JalreTia.DeviceServer

    ''' <summary>
    ''' Returned by ToString, so it is also the key under which the constructor stores this server's
    ''' captions in GlobalTranslateManager.
    ''' </summary>
    Public Const SERVER_TYPE_NAME As String = "WarehousePro Merge Operations"
    Private Shared defString As Encoding
    Private DS As New DataSet()
    ''' <summary>
    ''' Declared WithEvents so that myTimer_Tick can handle its Elapsed event.
    ''' </summary>
    Private WithEvents myTimer As New Timers.Timer
    ''' <summary>
    ''' Filled from the four language variants by Initialize and StartWorking. It prefixes the
    ''' ApplicationLog message that CheckDates later splits on commas, taking the second piece as
    ''' the dates. A comma inside this text would move the dates out of that piece, and none of the
    ''' four variants holds one.
    ''' </summary>
    Private MsgString As String = ""
    Private MsgStringBG As String = "Обединяване на операции"
    Private MsgStringEN As String = "Merge operations"
    Private MsgStringRO As String = "Operațiuni de concentrare"
    Private MsgStringRU As String = "Слиянии операций"
    Private MsgDocsString As String = ""
    Private MsgDocsStringBG As String = " документ(а)"
    Private MsgDocsStringEN As String = " document(s)"
    Private MsgDocsStringRO As String = " document(e)"
    Private MsgDocsStringRU As String = " документ(ы)"
    Private MsgSaleString As String = ""
    Private MsgSaleStringEN As String = "Sales: "
    Private MsgSaleStringRO As String = "Vânzări: "
    Private MsgSaleStringRU As String = "Продажи: "
    Private MsgSaleStringBG As String = "Продажби: "
    Private MsgProdString As String = ""
    Private MsgProdStringEN As String = "Production: "
    Private MsgProdStringRO As String = "Producere: "
    Private MsgProdStringRU As String = "Производство: "
    Private MsgProdStringBG As String = "Производство: "
    ''' <summary>
    ''' MsgDescription and MsgCashbookString are set only by Initialize, not by StartWorking.
    ''' MsgDescription becomes the Desc of every cash-book row that CheckCashBook writes.
    ''' </summary>
    Private MsgDescription As String = ""
    Private MsgDescriptionEN As String = "Grouping period"
    Private MsgDescriptionRO As String = "Gruparea perioada"
    Private MsgDescriptionRU As String = "Группировка период"
    Private MsgDescriptionBG As String = "Групиране на период"
    Private MsgCashbookString As String = ""
    Private MsgCashbookStringEN As String = "Cashbook: "
    Private MsgCashbookStringRO As String = "Registru de casa: "
    Private MsgCashbookStringRU As String = "Кассовьй журнал: "
    Private MsgCashbookStringBG As String = "Касова книга: "
    ''' <summary>
    ''' Opertype, Opertype1 and Opertype2 are 0/1 flags for sales, production and cash book, rebuilt
    ''' from OptionList before every run. The cash book is acted on only when sales is also set,
    ''' because MergeOperations nests it inside the sales step.
    ''' </summary>
    Private Opertype As Byte = 0
    Private Opertype1 As Byte = 0
    Private Opertype2 As Byte = 0
    Private bw As New System.ComponentModel.BackgroundWorker
    ''' <summary>
    ''' The gate that MergeOperations reads. Only CheckDates changes it, so with AlternativeUnload
    ''' off it keeps its last value, which is True at start.
    ''' </summary>
    Private Merge As Boolean = True
    ''' <summary>
    ''' How many months back a window must end before it is merged. It is set from OptionList1 and
    ''' is 3 when no single period matches.
    ''' </summary>
    Private Months As Int16 = 3

    ''' <summary>
    ''' Declares which base settings apply, replaces the captions of three settings in all four
    ''' languages, and limits the server to the WarehousePro interface and the HTTP file type.
    ''' </summary>
    Public Sub New()

        MyBase.new()
        ' The flags set True below include those named after the settings this class reads back
        ' later: StartTypeSendData, TimeToSendData, SendDataInterval, StartDate, EndDate,
        ' AlternativeUnload, OptionList and OptionList1.
        _AutoStart = True
        _Enabled = True
        _Interface = False
        _Prefix = True
        _ServerId = True
        _ServerName = True
        _ServerType = True
        _Started = True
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
        _ServerObject = False
        _UsePricesWithVAT = False
        _ImageFolder = False
        _StartDate = True
        _EndDate = True
        _FileType = False
        _AlternativeUnload = True
        _StringOption0 = False
        _PortNumber = False
        _OptionList = True
        _OptionList1 = True

        MyBase.LicenseRequired = True

        ' Initialize picks its captions and message texts from the thread's UI culture as it
        ' stands at this point, before SetCulture runs further down.
        Initialize()
        'bg
        GlobalData.GlobalTranslateManager(ToString).bg.Remove("OptionList")
        ' OptionList is captioned as the operations choice and OptionList1 as the period. The key
        ' comes from ToString, which returns the constant server name, so every caption below is
        ' filed under this server.
        GlobalData.GlobalTranslateManager(ToString).bg.Add("OptionList", "Операции")
        'en
        GlobalData.GlobalTranslateManager(ToString).en.Remove("OptionList")
        GlobalData.GlobalTranslateManager(ToString).en.Add("OptionList", "Operations")
        'ro
        GlobalData.GlobalTranslateManager(ToString).ro.Remove("OptionList")
        GlobalData.GlobalTranslateManager(ToString).ro.Add("OptionList", "Operațiuni")
        'ru
        GlobalData.GlobalTranslateManager(ToString).ru.Remove("OptionList")
        GlobalData.GlobalTranslateManager(ToString).ru.Add("OptionList", "Операции")

        'bg
        GlobalData.GlobalTranslateManager(ToString).bg.Remove("OptionList1")
        GlobalData.GlobalTranslateManager(ToString).bg.Add("OptionList1", "Период")
        'en
        GlobalData.GlobalTranslateManager(ToString).en.Remove("OptionList1")
        GlobalData.GlobalTranslateManager(ToString).en.Add("OptionList1", "Period")
        'ro
        GlobalData.GlobalTranslateManager(ToString).ro.Remove("OptionList1")
        GlobalData.GlobalTranslateManager(ToString).ro.Add("OptionList1", "Perioadă")
        'ru
        GlobalData.GlobalTranslateManager(ToString).ru.Remove("OptionList1")
        GlobalData.GlobalTranslateManager(ToString).ru.Add("OptionList1", "Период")

        'bg
        GlobalData.GlobalTranslateManager(ToString).bg.Remove("AlternativeUnload")
        ' AlternativeUnload is captioned as automatic mode. When it is on, CheckDates works out
        ' StartDate and EndDate from the merge log or from the oldest operation instead of using
        ' the configured dates.
        GlobalData.GlobalTranslateManager(ToString).bg.Add("AlternativeUnload", "Автоматичен режим")
        'en
        GlobalData.GlobalTranslateManager(ToString).en.Remove("AlternativeUnload")
        GlobalData.GlobalTranslateManager(ToString).en.Add("AlternativeUnload", "Automatic mode")
        'ro
        GlobalData.GlobalTranslateManager(ToString).ro.Remove("AlternativeUnload")
        GlobalData.GlobalTranslateManager(ToString).ro.Add("AlternativeUnload", "Modul automat")
        'ru
        GlobalData.GlobalTranslateManager(ToString).ru.Remove("AlternativeUnload")
        GlobalData.GlobalTranslateManager(ToString).ru.Add("AlternativeUnload", "Автоматический режим")

        ' Only WarehousePro is listed; every merge step works through GlobalData.WHPro.
        SupportedInterfaces = New List(Of JalreTia.Interfaces) From {JalreTia.Interfaces.WarehousePro}
        SetCulture()
        GlobalData.WHProInit(True)
        AssemblyVersion = System.Reflection.Assembly.GetExecutingAssembly.GetName().ToString()

        FileTypes = New List(Of FileTypes) From {JalreTia.FileTypes.HTTP}
    End Sub

    ''' <summary>
    ''' Builds the two checkable option lists and the message texts in the UI language whose parent
    ''' culture is bg, en, ru or ro. For any other culture both lists and the messages stay empty.
    ''' The captions are the exact strings that CheckForOpertypesFromList matches later, so a
    ''' caption changed here must also change there.
    ''' </summary>
    Public Overrides Sub Initialize()
        Dim opertypeList As New ListView
        Dim monthList As New ListView
        If Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "bg" Then
            opertypeList.Items.Add("Продажба")
            opertypeList.Items.Add("Производство")
            opertypeList.Items.Add("Касова книга")
            ' Periods run from 12 months down to 1. Each caption starts with its month count,
            ' which CheckForOpertypesFromList maps back to Months.
            monthList.Items.Add("12 месеца")
            monthList.Items.Add("11 месеца")
            monthList.Items.Add("10 месеца")
            monthList.Items.Add("9 месеца")
            monthList.Items.Add("8 месеца")
            monthList.Items.Add("7 месеца")
            monthList.Items.Add("6 месеца")
            monthList.Items.Add("5 месеца")
            monthList.Items.Add("4 месеца")
            monthList.Items.Add("3 месеца")
            monthList.Items.Add("2 месеца")
            monthList.Items.Add("1 месец")
            MsgString = MsgStringBG
            MsgProdString = MsgProdStringBG
            MsgSaleString = MsgSaleStringBG
            MsgDescription = MsgDescriptionBG
            MsgCashbookString = MsgCashbookStringBG
        End If
        If Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "en" Then
            opertypeList.Items.Add("Sale")
            opertypeList.Items.Add("Production")
            opertypeList.Items.Add("Cashbook")
            monthList.Items.Add("12 months")
            monthList.Items.Add("11 months")
            monthList.Items.Add("10 months")
            monthList.Items.Add("9 months")
            monthList.Items.Add("8 months")
            monthList.Items.Add("7 months")
            monthList.Items.Add("6 months")
            monthList.Items.Add("5 months")
            monthList.Items.Add("4 months")
            monthList.Items.Add("3 months")
            monthList.Items.Add("2 months")
            monthList.Items.Add("1 month")
            MsgString = MsgStringEN
            MsgProdString = MsgProdStringEN
            MsgSaleString = MsgSaleStringEN
            MsgDescription = MsgDescriptionEN
            MsgCashbookString = MsgCashbookStringEN
        End If
        If Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ru" Then
            opertypeList.Items.Add("Продажа")
            opertypeList.Items.Add("Производство")
            opertypeList.Items.Add("Кассовьй журнал")
            monthList.Items.Add("12 месяцев")
            monthList.Items.Add("11 месяцев")
            monthList.Items.Add("10 месяцев")
            monthList.Items.Add("9 месяцев")
            monthList.Items.Add("8 месяцев")
            monthList.Items.Add("7 месяцев")
            monthList.Items.Add("6 месяцев")
            monthList.Items.Add("5 месяцев")
            monthList.Items.Add("4 месяцев")
            monthList.Items.Add("3 месяцев")
            monthList.Items.Add("2 месяцев")
            monthList.Items.Add("1 месяц")
            MsgString = MsgStringRU
            MsgProdString = MsgProdStringRU
            MsgSaleString = MsgSaleStringRU
            MsgDescription = MsgDescriptionRU
            MsgCashbookString = MsgCashbookStringRU
        End If
        If Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ro" Then
            opertypeList.Items.Add("Vănzare")
            opertypeList.Items.Add("Productie")
            opertypeList.Items.Add("Registru de casa")
            monthList.Items.Add("12 luni")
            monthList.Items.Add("11 luni")
            monthList.Items.Add("10 luni")
            monthList.Items.Add("9 luni")
            monthList.Items.Add("8 luni")
            monthList.Items.Add("7 luni")
            monthList.Items.Add("6 luni")
            monthList.Items.Add("5 luni")
            monthList.Items.Add("4 luni")
            monthList.Items.Add("3 luni")
            monthList.Items.Add("2 luni")
            monthList.Items.Add("1 lună")
            MsgString = MsgStringRO
            MsgProdString = MsgProdStringRO
            MsgSaleString = MsgSaleStringRO
            MsgDescription = MsgDescriptionRO
            MsgCashbookString = MsgCashbookStringRO
        End If
        opertypeList.CheckBoxes = True
        opertypeList.MultiSelect = True
        opertypeList.Scrollable = True
        opertypeList.Height = 200
        opertypeList.View = View.List
        GlobalData.ListViewOption = opertypeList
        ' CheckForOpertypesFromList accepts exactly one checked period. Any other value of
        ' OptionList1 falls back to 3 months.
        monthList.CheckBoxes = True
        monthList.MultiSelect = False
        monthList.Scrollable = True
        monthList.Height = 200
        monthList.View = View.List
        GlobalData.ListViewOption1 = monthList
    End Sub

    ''' <summary>
    ''' Runs on each timer tick and uses StartTypeSendData to decide whether this tick starts a run.
    ''' Every run makes the same three calls in order: CheckDates needs the flags and Months from
    ''' the first call, and MergeOperations needs the window and Merge from the second.
    ''' </summary>
    Private Sub myTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles myTimer.Elapsed
        Try
            Select Case StartTypeSendData
                Case StartTypes.Cycle
                    CheckForOpertypesFromList()
                    CheckDates()
                    MergeOperations()
                Case StartTypes.EveryDayAtExactTime
                    ' With the one-second interval, this fires on the tick whose clock time
                    ' matches the configured time of day to the second. A tick that skips that
                    ' second can miss the day's run.
                    If DateTime.Now.ToString("HH:mm:ss") = TimeToSendData.ToString("HH:mm:ss") Then
                        CheckForOpertypesFromList()
                        CheckDates()
                        MergeOperations()
                    End If
                Case StartTypes.ExactDateTime
                    ' The same check with the full date included, so only the configured day and
                    ' second qualify.
                    If (DateTime.Now).ToString("dd/MM/yyyy HH:mm:ss") = (TimeToSendData).ToString("dd/MM/yyyy HH:mm:ss") Then
                        CheckForOpertypesFromList()
                        CheckDates()
                        MergeOperations()
                    End If
            End Select
        Catch ex As Exception
            ' Any failure in a run is logged and stops the server. StopWorking is called while
            ' Started is still True, which it needs in order to stop the timer. Started is cleared
            ' only afterwards.
            JalreTia.Managers.Logger.RegisterMessage(Me, ex.Message)
            Me.StopWorking()
            Me.Started = False
            Me.ServerMessage = "Error: " & vbCrLf & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the operation flags and Months from the two option strings before each run.
    ''' </summary>
    Private Sub CheckForOpertypesFromList()
        ' OptionList holds the checked captions separated by ";", in any of the four languages.
        ' They must match the captions added in Initialize character for character. The flags are
        ' cleared first, so a type unchecked later no longer runs.
        Opertype = 0 : Opertype1 = 0 : Opertype2 = 0
        For Each item In Me.OptionList.Split(";")
            Select Case item
                Case "Продажба", "Sale", "Продажа", "Vănzare"
                    Opertype = 1
                Case "Производство", "Production", "Productie"
                    Opertype1 = 1
                Case "Касова книга", "Cashbook", "Кассовьй журнал", "Registru de casa"
                    Opertype2 = 1
            End Select
        Next
        ' OptionList1 must be exactly one caption followed by ';'. For example, '6 months;' gives
        ' 6. An empty string, or two checked periods such as '6 months;5 months;', falls to the
        ' default of 3.
        Select Case Me.OptionList1
            Case "12 месеца;", "12 months;", "12 luni;", "12 месяцев;"
                Months = 12
            Case "11 месеца;", "11 months;", "11 luni;", "11 месяцев;"
                Months = 11
            Case "10 months;", "10 месеца;", "10 luni;", "10 месяцев;"
                Months = 10
            Case "9 месеца;", "9 months;", "9 luni;", "9 месяцев;"
                Months = 9
            Case "8 месеца;", "8 months;", "8 luni;", "8 месяцев;"
                Months = 8
            Case "7 месеца;", "7 months;", "7 luni;", "7 месяцев;"
                Months = 7
            Case "6 месеца;", "6 months;", "6 luni;", "6 месяцев;"
                Months = 6
            Case "5 месеца;", "5 months;", "5 luni;", "5 месяцев;"
                Months = 5
            Case "4 месеца;", "4 months;", "4 luni;", "4 месяцев;"
                Months = 4
            Case "3 месеца;", "3 months;", "3 luni;", "3 месяцев;"
                Months = 3
            Case "2 месеца;", "2 months;", "2 luni;", "2 месяцев;"
                Months = 2
            Case "1 месец;", "1 month;", "1 lună;", "1 месяц;"
                Months = 1
            Case Else
                Months = 3
        End Select
    End Sub

    ''' <summary>
    ''' Only in automatic mode (AlternativeUnload) does this pick the window. It sets StartDate,
    ''' EndDate and Merge, or stops the server when there is nothing to merge. Otherwise nothing
    ''' changes, and MergeOperations uses the configured dates and the last Merge value.
    ''' </summary>
    Public Sub CheckDates()
        If AlternativeUnload Then
            Dim datesTable As New DataTable
            ' A floor for the latest logged end. Ends not later than it are ignored, and if every
            ' logged end is ignored, StartDate becomes this floor.
            Dim minfromdate As DateTime = New DateTime(2000, 1, 1)
            Dim DateFound As Boolean = False
            ' Reads back the rows that MergeOperations writes after each window. LIKE has no
            ' wildcard here, so the source text must match the one written there exactly.
            datesTable = GlobalData.WHPro.dbApp.ExecuteDataset("select message from applicationlog where MessageSource like 'Utility Center Merge Operations'").Tables(0)
            For Each dr As DataRow In datesTable.Rows
                DateFound = True
                ' Each message has the form 'caption,start>end' with both dates as dd.MM.yyyy.
                ' Piece 1 of the comma split is therefore 'start>end', and piece 1 of that split
                ' on '>' is the end date.
                Dim st() As String = (dr.Item(0).ToString).Split(",")
                Dim mstr = st(1)
                Dim minMaxDate() As String = (mstr).Split(">")
                ' The end of every logged period is read back from its dd.MM.yyyy text, and the
                ' latest one wins. If the last logged period ends on day D, the new window runs
                ' from D to D plus 7 days.
                If DateTime.Compare(Date.ParseExact(minMaxDate(1), "dd.MM.yyyy", Globalization.CultureInfo.InvariantCulture), minfromdate) > 0 Then
                    Dim min = Date.ParseExact(minMaxDate(0), "dd.MM.yyyy", Globalization.CultureInfo.InvariantCulture)
                    minfromdate = Date.ParseExact(minMaxDate(1), "dd.MM.yyyy", Globalization.CultureInfo.InvariantCulture)
                End If
            Next
            If DateFound Then
                StartDate = minfromdate
                EndDate = DateAdd(DateInterval.Day, 7, StartDate)
            Else
                ' No window has been logged yet, so the first window starts at the earliest
                ' operation of the selected kinds. The codes are 2 for sales and 5 and 6 for
                ' production, the same codes the merge methods read.
                datesTable = Nothing
                Dim str1 As String = ""
                If Opertype = 1 And Opertype1 = 1 Then
                    str1 = "2,5,6"
                End If
                If Opertype = 1 And Opertype1 = 0 Then
                    str1 = "2"
                End If
                If Opertype = 0 And Opertype1 = 1 Then
                    str1 = "5,6"
                End If
                ' Operations with PartnerID 0 are left out here, just as the merge methods leave
                ' them out. StartDate takes min(date) as it is, including any time of day it
                ' carries.
                datesTable = GlobalData.WHPro.dbApp.ExecuteDataset("select min(date) from operations where partnerid<>0 and opertype in (" & str1 & ")").Tables(0)
                If Not IsDBNull(datesTable.Rows(0).Item(0)) Then
                    StartDate = CDate(datesTable.Rows(0).Item(0))
                    EndDate = DateAdd(DateInterval.Day, 7, StartDate)
                Else
                    ' No operation of the selected kinds exists. Merge is cleared first so that
                    ' the MergeOperations call that follows in the tick returns at once. The
                    ' server then stops, and the period check below is skipped.
                    Merge = False
                    ServerMessage = "Няма операции за избраните типове данни..."
                    Me.ServerActiveState = ServerActiveState.Stopped
                    Me.StopWorking()
                    Exit Sub
                End If
            End If
            ' Only windows that end at least Months months before today are merged. With Months 3,
            ' an EndDate one day later than today minus 3 months makes Compare return a value
            ' above 0, so Merge is False and the run waits until that window is old enough.
            If DateTime.Compare(EndDate, DateAdd(DateInterval.Month, CInt(Months) * -1, DateTime.Today)) > 0 Then
                Merge = False
            Else
                Merge = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Merges each day from StartDate to EndDate inclusive and then logs the window; with EndDate
    ''' seven days after StartDate, the loop covers eight days. The timer is stopped for the whole
    ''' run and restarted only when the run ends normally. An exception leaves it stopped and goes
    ''' up to the caller's handler.
    ''' </summary>
    Sub MergeOperations()
        If Merge = False Then
            Exit Sub
        Else
            myTimer.Stop()
            Me.ServerActiveState = ServerActiveState.DataProcessing
            Dim backgroundworker1 As New System.ComponentModel.BackgroundWorker()
            backgroundworker1.WorkerReportsProgress = True
            backgroundworker1.WorkerSupportsCancellation = True
            Dim i As DateTime = StartDate
            ' The day step keeps any time of day that StartDate carries. When CheckDates derived
            ' EndDate, it carries the same time, so the last day is still included.
            While i <= EndDate
                If Opertype = 1 Then
                    MergeSalesToDate(backgroundworker1, GlobalData.WHPro.dbApp, GlobalData.WHPro.config, i)
                    ' The progress text shows the section's caption and the day just finished.
                    ServerMessage = MsgSaleString & i.ToString("dd.MM.yyyy")
                    ' The cash book is merged only on days whose sales were merged, and after
                    ' them.
                    If Opertype2 = 1 Then
                        CheckCashBook(backgroundworker1, GlobalData.WHPro.dbApp, GlobalData.WHPro.config, i)
                        ServerMessage = MsgCashbookString & i.ToString("dd.MM.yyyy")
                    End If
                End If
                If Opertype1 = 1 Then
                    ' Raw materials (OperType 5) are merged before production (OperType 6). Each
                    ' method commits its own transaction, so a failure in production leaves that
                    ' day's raw-material merge committed.
                    MergeRawMaterials(backgroundworker1, GlobalData.WHPro.dbApp, GlobalData.WHPro.config, i)
                    MergeProduction(backgroundworker1, GlobalData.WHPro.dbApp, GlobalData.WHPro.config, i)
                    ServerMessage = MsgProdString & i.ToString("dd.MM.yyyy")
                End If
                i = i.AddDays(1)
            End While
            ' Written only after every day has succeeded. CheckDates reads this row next time and
            ' takes its end date as the next StartDate, so the last day of one window is also the
            ' first day of the next.
            GlobalData.WHPro.dbApp.ExecuteNonQuery("INSERT INTO ApplicationLog ([Message],[UserID],[UserRealtime],[MessageSource]) VALUES ('" & MsgString & "," & StartDate.ToString("dd.MM.yyyy") & ">" & EndDate.ToString("dd.MM.yyyy") & "',1,getdate(),'Utility Center Merge Operations')")
            Me.ServerActiveState = ServerActiveState.Idle
            myTimer.Start()
        End If
    End Sub

    ''' <summary>
    ''' Replaces all cash-book rows of one date with one row per ObjectID that holds the day's
    ''' signed total for that object. The totals are read before the transaction opens. The delete
    ''' and the inserts run inside it, and a failure rolls both back and rethrows to
    ''' MergeOperations.
    ''' </summary>
    Sub CheckCashBook(ByVal worker As System.ComponentModel.BackgroundWorker, _
                             ByVal db As Telbebex.Data.Database, _
                             ByVal cfg As Telbebex.Setup.Configuration, _
                             ByVal toDate As Date)
        Dim sqlStr As String
        ' For example, object 3 with Profit 100 at Sign 1 and Profit 30 at Sign -1 sums to 70. It
        ' is rewritten as a single row of 70.
        sqlStr = "select sum(profit*sign) as sum,objectid from cashbook where [Date] = ? group by objectid"
        Dim cashbook As DataTable = db.ExecuteDataset(sqlStr, toDate).Tables(0)

        Try
            db.BeginTransaction()
            db.ExecuteNonQuery("delete from cashbook where [Date] = '" & toDate.ToString("yyyy-MM-dd") & "'")

            For Each dr As DataRow In cashbook.Rows
                ' A positive total becomes one OperType 7 row with Sign 1. A zero or negative
                ' total becomes OperType 5 with Sign -1 and the amount as Profit, so that
                ' Profit*Sign keeps the day's total.
                If CDbl(dr("sum")) > 0 Then
                    ' The amount is written with the invariant culture, so a value such as 12.5
                    ' stays '12.5' in the SQL text. A culture's '12,5' would split into two
                    ' values.
                    db.ExecuteNonQuery("INSERT INTO CashBook ([Date],[Desc],OperType,[Sign],Profit,UserID,UserRealtime,ObjectID) VALUES ('" & toDate.ToString("yyyy-MM-dd") & "','" & _
                                    MsgDescription & "',7,1," & CDbl(dr("sum")).ToString(Globalization.CultureInfo.InvariantCulture) & ",1,Getdate()," & CInt(dr.Item("ObjectID")).ToString & ")")
                Else
                    db.ExecuteNonQuery("INSERT INTO CashBook ([Date],[Desc],OperType,[Sign],Profit,UserID,UserRealtime,ObjectID) VALUES ('" & toDate.ToString("yyyy-MM-dd") & "','" & _
                                    MsgDescription & "',5,-1," & (-CDbl(dr("sum"))).ToString(Globalization.CultureInfo.InvariantCulture) & ",1,Getdate()," & CInt(dr.Item("ObjectID")).ToString & ")")

                End If
            Next
            db.CommitTransaction()
        Catch ex As Exception
            db.RollBackTransaction()

            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Merges one day's production rows (OperType 6, PartnerID not 0) in two passes. The first pass
    ''' groups rows in memory by key and by good. The second pass, inside one transaction, deletes
    ''' each group's original rows and inserts one row per good under the group's document number,
    ''' with Sign 1. Any failure rolls back the whole day and rethrows.
    ''' </summary>
    Shared Sub MergeProduction(ByVal worker As System.ComponentModel.BackgroundWorker, ByVal db As Telbebex.Data.Database, ByVal cfg As Telbebex.Setup.Configuration, ByVal toDate As Date)

        Dim curPercent As Integer = 0
        Dim Key As String
        Dim sqlStr As String
        ' The query orders by Date, ObjectID, PartnerID and Acct. All rows of one key share date,
        ' object and partner, so their documents arrive in ascending Acct, and MaxDocNumber ends
        ' as the highest of them.
        sqlStr = "SELECT o.ID, o.Date, o.ObjectID, o.PartnerID, o.Acct, o.GoodID, o.PriceIn, o.PriceOut, o.Qtty, o.VATIn, o.VATOut, o.Discount, Lot, LotID FROM operations o WHERE o.OperType = 6 And o.PartnerID <> 0 AND [Date] = ? ORDER BY 2, 3, 4, 5"
        Dim dt As DataTable = db.ExecuteDataset(sqlStr, toDate).Tables(0)

        Dim mergedSalesHash As Hashtable
        mergedSalesHash = New Hashtable()

        Dim curRecord As Integer = 0
        Dim sCount As Integer = dt.Rows.Count
        For Each dr As DataRow In dt.Rows
            Dim isCancel As Boolean = True
            Dim isPaid As Boolean = False
            Dim saleDocNumber As Integer = CInt(dr("Acct"))

            If isCancel AndAlso Not isPaid Then
                Dim helper As MergeSalesHelper = Nothing
                Dim item As New MergeSalesItem
                Dim operationId As Integer = CInt(dr("ID"))

                ' В MergeSalesHelper държим елементи, върху които ще правим обединяването
                item.Date = CDate(dr("Date"))
                item.LocationID = CInt(dr("ObjectID"))
                item.CustomerID = CInt(dr("PartnerID"))
                item.ItemID = CInt(dr("GoodID"))
                item.Quantity = CDbl(dr("Qtty"))
                item.PriceIn = CDbl(dr("PriceIn"))
                item.PriceOut = CDbl(dr("PriceOut"))
                item.VATIn = CDbl(dr("VATIn"))
                item.VATOut = CDbl(dr("VATOut"))
                item.Discount = CDbl(dr("Discount"))
                item.LotName = CType(dr("Lot"), String)
                item.LotID = CInt(dr("LotID"))

                ' Формиране на ключ според който се определя дали два реда са от една и съща продажба
                If cfg.Lot = False Then
                    ' GoodID is not part of the key. Rows for different goods at the same prices
                    ' share a group and become separate items in it, while rows for the same good
                    ' add their quantities.
                    Key = String.Join("_", New String(5) {item.Date.ToShortDateString, item.LocationID, item.CustomerID, item.PriceIn, item.PriceOut, item.Discount})
                Else
                    ' With cfg.Lot set, lot name and lot ID join the key. Rows of different lots
                    ' then stay in separate groups even when their prices match.
                    Key = String.Join("_", New String(7) {item.Date.ToShortDateString, item.LocationID, item.CustomerID, item.PriceIn, item.PriceOut, item.Discount, item.LotName, item.LotID})
                End If


                If Not mergedSalesHash.ContainsKey(Key) Then
                    ' Ако записът за този ключ не е намерен, се създава нов
                    helper = New MergeSalesHelper
                    helper.Key = Key

                    helper.SaleItemsList.Add(item)
                    mergedSalesHash.Add(Key, helper)
                Else
                    ' Ако записът за този ключ е намерен, стойностите се обедияват
                    helper = CType(mergedSalesHash.Item(Key), MergeSalesHelper)

                    ' For example, documents 10 and 11 each sell good 7 at equal prices to the
                    ' same partner, with quantities 2 and 3. They end as one item of quantity 5,
                    ' with both row IDs to delete, documents {10, 11} and MaxDocNumber 11. Only
                    ' Quantity is summed; the VAT and other values of the first row for that good
                    ' are kept.
                    Dim saleItem = helper.SaleItemsList.Find(Function(i) i.ItemID = item.ItemID)

                    If saleItem Is Nothing Then
                        helper.SaleItemsList.Add(item)
                    Else
                        saleItem.Quantity += item.Quantity
                    End If
                End If

                If Not helper.DocNumbersToDelete.Contains(saleDocNumber) Then
                    helper.DocNumbersToDelete.Add(saleDocNumber)
                End If

                ' След обединяване на стойностите се изтриват и двата реда от операциите. ID-тата и документните номера трябва да се запаметят
                helper.IDsToDelete.Add(operationId)
                ' Overwritten by each row. With the query's ordering, this leaves the largest Acct
                ' of the group.
                helper.MaxDocNumber = saleDocNumber
            End If

            curRecord += 1
        Next
        curPercent += 50
        Try
            db.BeginTransaction()

            curRecord = 0
            sCount = mergedSalesHash.Count

            Dim deletedDocs As New List(Of Integer)

            ' Hashtable enumeration order is not defined, so groups are written in no set order.
            ' Each group has its old rows deleted before its merged rows are inserted.
            For Each saleEntry As DictionaryEntry In mergedSalesHash
                Dim mergedSale As MergeSalesHelper
                mergedSale = CType(saleEntry.Value, MergeSalesHelper)

                Dim idsToDelete() As String = Array.ConvertAll(Of Integer, String)(mergedSale.IDsToDelete.ToArray, AddressOf ConvertIntToString)
                Dim docsToDelete() As String = Array.ConvertAll(Of Integer, String)(mergedSale.DocNumbersToDelete.ToArray, AddressOf ConvertIntToString)

                If mergedSale.DocNumbersToDelete.Count > 0 Then
                    Dim isPaid As Boolean = False
                    For Each saleDocNumber In mergedSale.DocNumbersToDelete
                        If deletedDocs.Contains(saleDocNumber) Then
                            isPaid = True
                        End If
                    Next
                End If
                deletedDocs.AddRange(mergedSale.DocNumbersToDelete)

                ' Изтриване на старите записи
                sqlStr = "DELETE FROM operations WHERE ID IN (" & String.Join(", ", idsToDelete) & ")"
                db.ExecuteNonQuery(sqlStr)

                ' Вмъкване на новите записи
                For Each realSale In mergedSale.SaleItemsList
                    ' The date is written as yyyy-MM-dd text, so new rows carry the day with no
                    ' time of day. The other values are positional parameters in the order of the
                    ' column list. OperType 6 with Sign 1 sets these rows apart from raw materials
                    ' (5, -1) and sales (2, -1). CurrencyID and CurrencyRate are 1, Note is a
                    ' single space and SrcDocID is 0.
                    sqlStr = "INSERT INTO operations (OperType, Acct, PartnerID, ObjectID, OperatorID, GoodID, Qtty, Sign, PriceIn, PriceOut, VATIn, VATOut, Discount, CurrencyID, CurrencyRate, [Date], Lot, LotID, [Note], SrcDocID, UserID, UserRealTime) " & _
                             " VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, '" & realSale.Date.ToString("yyyy-MM-dd") & "', ?, ?, ?, ?, ?, GETDATE())"
                    Dim parameter() As Object = {6, mergedSale.MaxDocNumber, realSale.CustomerID, realSale.LocationID, cfg.ActiveUserID, realSale.ItemID, realSale.Quantity, _
                                                 1, realSale.PriceIn, realSale.PriceOut, realSale.VATIn, realSale.VATOut, realSale.Discount, 1, 1, realSale.LotName, realSale.LotID, " ", 0, cfg.ActiveUserID}
                    db.ExecuteNonQuerySpecial(sqlStr, parameter)

                Next

                curRecord += 1

            Next

            db.CommitTransaction()

        Catch ex As Exception
            db.RollBackTransaction()

            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Does the same two passes as MergeProduction, but for OperType 5 rows, and the rows it
    ''' inserts carry Sign -1. For a given day it runs, and commits, before MergeProduction.
    ''' </summary>
    Shared Sub MergeRawMaterials(ByVal worker As System.ComponentModel.BackgroundWorker, ByVal db As Telbebex.Data.Database, ByVal cfg As Telbebex.Setup.Configuration, ByVal toDate As Date)

        Dim curPercent As Integer = 0
        Dim Key As String
        Dim sqlStr As String
        sqlStr = "SELECT o.ID, o.Date, o.ObjectID, o.PartnerID, o.Acct, o.GoodID, o.PriceIn, o.PriceOut, o.Qtty, o.VATIn, o.VATOut, o.Discount, Lot, LotID FROM operations o WHERE o.OperType = 5 And o.PartnerID <> 0 AND [Date] = ? ORDER BY 2, 3, 4, 5"
        Dim dt As DataTable = db.ExecuteDataset(sqlStr, toDate).Tables(0)

        Dim mergedSalesHash As Hashtable
        mergedSalesHash = New Hashtable()

        Dim curRecord As Integer = 0
        Dim sCount As Integer = dt.Rows.Count
        For Each dr As DataRow In dt.Rows
            Dim isCancel As Boolean = True
            Dim isPaid As Boolean = False
            Dim saleDocNumber As Integer = CInt(dr("Acct"))

            If isCancel AndAlso Not isPaid Then
                Dim helper As MergeSalesHelper = Nothing
                Dim item As New MergeSalesItem
                Dim operationId As Integer = CInt(dr("ID"))

                ' В MergeSalesHelper държим елементи, върху които ще правим обединяването
                item.Date = CDate(dr("Date"))
                item.LocationID = CInt(dr("ObjectID"))
                item.CustomerID = CInt(dr("PartnerID"))
                item.ItemID = CInt(dr("GoodID"))
                item.Quantity = CDbl(dr("Qtty"))
                item.PriceIn = CDbl(dr("PriceIn"))
                item.PriceOut = CDbl(dr("PriceOut"))
                item.VATIn = CDbl(dr("VATIn"))
                item.VATOut = CDbl(dr("VATOut"))
                item.Discount = CDbl(dr("Discount"))
                item.LotName = CType(dr("Lot"), String)
                item.LotID = CInt(dr("LotID"))

                ' Формиране на ключ според който се определя дали два реда са от една и съща продажба
                If cfg.Lot = False Then
                    ' The same key rules apply as in MergeProduction: the good is left out of the
                    ' key, and the lot joins it only when cfg.Lot is set.
                    Key = String.Join("_", New String(5) {item.Date.ToShortDateString, item.LocationID, item.CustomerID, item.PriceIn, item.PriceOut, item.Discount})
                Else
                    Key = String.Join("_", New String(7) {item.Date.ToShortDateString, item.LocationID, item.CustomerID, item.PriceIn, item.PriceOut, item.Discount, item.LotName, item.LotID})
                End If

                If Not mergedSalesHash.ContainsKey(Key) Then
                    ' Ако записът за този ключ не е намерен, се създава нов
                    helper = New MergeSalesHelper
                    helper.Key = Key

                    helper.SaleItemsList.Add(item)
                    mergedSalesHash.Add(Key, helper)
                Else
                    ' Ако записът за този ключ е намерен, стойностите се обедияват
                    helper = CType(mergedSalesHash.Item(Key), MergeSalesHelper)

                    Dim saleItem = helper.SaleItemsList.Find(Function(i) i.ItemID = item.ItemID)

                    If saleItem Is Nothing Then
                        helper.SaleItemsList.Add(item)
                    Else
                        saleItem.Quantity += item.Quantity
                    End If
                End If

                If Not helper.DocNumbersToDelete.Contains(saleDocNumber) Then
                    helper.DocNumbersToDelete.Add(saleDocNumber)
                End If

                ' След обединяване на стойностите се изтриват и двата реда от операциите. ID-тата и документните номера трябва да се запаметят
                helper.IDsToDelete.Add(operationId)
                ' As in MergeProduction, the ordering makes this the group's highest document
                ' number, which every merged row of the group then shares.
                helper.MaxDocNumber = saleDocNumber
            End If

            curRecord += 1
        Next
        curPercent += 50
        Try
            db.BeginTransaction()

            curRecord = 0
            sCount = mergedSalesHash.Count

            Dim deletedDocs As New List(Of Integer)

            For Each saleEntry As DictionaryEntry In mergedSalesHash
                Dim mergedSale As MergeSalesHelper
                mergedSale = CType(saleEntry.Value, MergeSalesHelper)

                Dim idsToDelete() As String = Array.ConvertAll(Of Integer, String)(mergedSale.IDsToDelete.ToArray, AddressOf ConvertIntToString)
                Dim docsToDelete() As String = Array.ConvertAll(Of Integer, String)(mergedSale.DocNumbersToDelete.ToArray, AddressOf ConvertIntToString)

                If mergedSale.DocNumbersToDelete.Count > 0 Then
                    Dim isPaid As Boolean = False
                    For Each saleDocNumber In mergedSale.DocNumbersToDelete
                        If deletedDocs.Contains(saleDocNumber) Then
                            isPaid = True
                        End If
                    Next
                End If
                deletedDocs.AddRange(mergedSale.DocNumbersToDelete)

                ' Изтриване на старите записи
                sqlStr = "DELETE FROM operations WHERE ID IN (" & String.Join(", ", idsToDelete) & ")"
                db.ExecuteNonQuery(sqlStr)

                ' Вмъкване на новите записи
                For Each realSale In mergedSale.SaleItemsList
                    sqlStr = "INSERT INTO operations (OperType, Acct, PartnerID, ObjectID, OperatorID, GoodID, Qtty, Sign, PriceIn, PriceOut, VATIn, VATOut, Discount, CurrencyID, CurrencyRate, [Date], Lot, LotID, [Note], SrcDocID, UserID, UserRealTime) " & _
                             " VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, '" & realSale.Date.ToString("yyyy-MM-dd") & "', ?, ?, ?, ?, ?, GETDATE())"
                    Dim parameter() As Object = {5, mergedSale.MaxDocNumber, realSale.CustomerID, realSale.LocationID, cfg.ActiveUserID, realSale.ItemID, realSale.Quantity, _
                                                 -1, realSale.PriceIn, realSale.PriceOut, realSale.VATIn, realSale.VATOut, realSale.Discount, 1, 1, realSale.LotName, realSale.LotID, " ", 0, cfg.ActiveUserID}
                    db.ExecuteNonQuerySpecial(sqlStr, parameter)

                Next

                curRecord += 1

            Next

            db.CommitTransaction()

        Catch ex As Exception
            db.RollBackTransaction()

            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Merges one day's sales (OperType 2, PartnerID not 0) as MergeProduction does, but only rows
    ''' whose document is fully paid and has no invoice take part. For each group, the payments and
    ''' ECR receipts of its documents are moved to the group's document number before its operation
    ''' rows are replaced. The two dictionaries cache the paid and invoiced answers per document,
    ''' for this call only.
    ''' </summary>
    Shared Sub MergeSalesToDate(ByVal worker As System.ComponentModel.BackgroundWorker, ByVal db As Telbebex.Data.Database, ByVal cfg As Telbebex.Setup.Configuration, ByVal toDate As Date)

        Dim curPercent As Integer = 0
        Dim Key As String
        Dim sqlStr As String
        sqlStr = "SELECT o.ID, o.Date, o.ObjectID, o.PartnerID, o.Acct, o.GoodID, o.PriceIn, o.PriceOut, o.Qtty, o.VATIn, o.VATOut, o.Discount, Lot, LotID FROM operations o WHERE o.OperType = 2 And o.PartnerID <> 0 AND [Date] = ? ORDER BY 2, 3, 4, 5"
        Dim dt As DataTable = db.ExecuteDataset(sqlStr, toDate).Tables(0)

        Dim mergedSalesHash As Hashtable
        mergedSalesHash = New Hashtable()

        Dim docsPaymentStatus As New Dictionary(Of Integer, Boolean)
        Dim saleInvoiceStatus As New Dictionary(Of Integer, Boolean)

        Dim curRecord As Integer = 0
        Dim sCount As Integer = dt.Rows.Count
        For Each dr As DataRow In dt.Rows
            Dim saleDocNumber As Integer = CInt(dr("Acct"))
            ' Both checks run for every row, but the caches keep each document to at most one
            ' query of each kind per day.
            Dim isPaid As Boolean = IsDocumentPaid(db, docsPaymentStatus, saleDocNumber)
            Dim isInvoiced As Boolean = IsSaleInvoiced(db, saleInvoiceStatus, saleDocNumber)

            ' A document that is unpaid or invoiced keeps its rows untouched, so a partly paid
            ' sale is never merged.
            If isPaid AndAlso Not isInvoiced Then
                Dim helper As MergeSalesHelper = Nothing
                Dim item As New MergeSalesItem
                Dim operationId As Integer = CInt(dr("ID"))

                ' В MergeSalesHelper държим елементи, върху които ще правим обединяването
                item.Date = CDate(dr("Date"))
                item.LocationID = CInt(dr("ObjectID"))
                item.CustomerID = CInt(dr("PartnerID"))
                item.ItemID = CInt(dr("GoodID"))
                item.Quantity = CDbl(dr("Qtty"))
                item.PriceIn = CDbl(dr("PriceIn"))
                item.PriceOut = CDbl(dr("PriceOut"))
                item.VATIn = CDbl(dr("VATIn"))
                item.VATOut = CDbl(dr("VATOut"))
                item.Discount = CDbl(dr("Discount"))
                item.LotName = CType(dr("Lot"), String)
                item.LotID = CInt(dr("LotID"))

                ' Формиране на ключ според който се определя дали два реда са от една и съща продажба
                If cfg.Lot = False Then
                    Key = String.Join("_", New String(5) {item.Date.ToShortDateString, item.LocationID, item.CustomerID, item.PriceIn, item.PriceOut, item.Discount})
                Else
                    Key = String.Join("_", New String(7) {item.Date.ToShortDateString, item.LocationID, item.CustomerID, item.PriceIn, item.PriceOut, item.Discount, item.LotName, item.LotID})
                End If


                If Not mergedSalesHash.ContainsKey(Key) Then
                    ' Ако записът за този ключ не е намерен, се създава нов
                    helper = New MergeSalesHelper
                    helper.Key = Key

                    helper.SaleItemsList.Add(item)
                    mergedSalesHash.Add(Key, helper)
                Else
                    ' Ако записът за този ключ е намерен, стойностите се обедияват
                    helper = CType(mergedSalesHash.Item(Key), MergeSalesHelper)

                    Dim saleItem = helper.SaleItemsList.Find(Function(i) i.ItemID = item.ItemID)

                    If saleItem Is Nothing Then
                        helper.SaleItemsList.Add(item)
                    Else
                        saleItem.Quantity += item.Quantity
                    End If
                End If

                If Not helper.DocNumbersToDelete.Contains(saleDocNumber) Then
                    helper.DocNumbersToDelete.Add(saleDocNumber)
                End If

                ' След обединяване на стойностите се изтриват и двата реда от операциите. ID-тата и документните номера трябва да се запаметят
                helper.IDsToDelete.Add(operationId)
                helper.MaxDocNumber = saleDocNumber

                If Not helper.DocNumbersToDelete.Contains(saleDocNumber) Then
                    helper.DocNumbersToDelete.Add(saleDocNumber)
                End If
            End If

            curRecord += 1
        Next
        curPercent += 50
        Try
            db.BeginTransaction()

            curRecord = 0
            sCount = mergedSalesHash.Count

            ' deletedDocs collects the documents already handled by earlier groups. A document can
            ' have rows in two groups, for example one row at price 5 and one at price 6. Its
            ' payments are then rebuilt only by the first of those groups to be enumerated. The
            ' local isPaid below marks that case and skips the rebuild for later groups.
            Dim deletedDocs As New List(Of Integer)

            For Each saleEntry As DictionaryEntry In mergedSalesHash
                Dim mergedSale As MergeSalesHelper
                mergedSale = CType(saleEntry.Value, MergeSalesHelper)

                Dim idsToDelete() As String = Array.ConvertAll(Of Integer, String)(mergedSale.IDsToDelete.ToArray, AddressOf ConvertIntToString)
                Dim docsToDelete() As String = Array.ConvertAll(Of Integer, String)(mergedSale.DocNumbersToDelete.ToArray, AddressOf ConvertIntToString)

                If mergedSale.DocNumbersToDelete.Count > 0 Then
                    Dim isPaid As Boolean = False
                    For Each saleDocNumber In mergedSale.DocNumbersToDelete
                        If deletedDocs.Contains(saleDocNumber) Then
                            isPaid = True
                        End If
                    Next
                    If Not isPaid Then
                        ' Debts (Mode -1) are summed into one amount with the earliest EndDate.
                        ' Payments (Mode 1) are summed per Type and PartnerID. Both cover OperType
                        ' 2 and 16 for every document in the group, and both are read before those
                        ' rows are deleted below.
                        sqlStr = "SELECT SUM(Qtty) AS DebtAmount, MIN(EndDate) AS EndDate FROM payments WHERE [Mode] = -1 AND (OperType = ? OR OperType = ?) AND Acct IN (" & String.Join(", ", docsToDelete) & ")"
                        Dim dtDebts As DataTable = db.ExecuteDataset(sqlStr, 2, 16).Tables(0)
                        sqlStr = "SELECT [Type], PartnerID, MIN(EndDate) AS EndDate, SUM(Qtty) AS PaidAmount FROM payments WHERE [Mode] = 1 AND (OperType = ? OR OperType = ?) AND Acct IN (" & String.Join(", ", docsToDelete) & ") GROUP BY [Type], PartnerID"
                        Dim dtPayments As DataTable = db.ExecuteDataset(sqlStr, 2, 16).Tables(0)

                        sqlStr = "DELETE FROM payments WHERE OperType IN (?, ?) AND Acct IN (" & String.Join(", ", docsToDelete) & ")"
                        db.ExecuteNonQuery(sqlStr, 2, 16)

                        ' Ако има вноски за вземане, продажбата става на вземане от същият партньор
                        If dtDebts.Rows.Count > 0 Then
                            Dim drDebt As System.Data.DataRow
                            drDebt = dtDebts.Rows(0)
                            ' One debt row is written for the whole group when a debt existed. SUM
                            ' over no rows gives NULL, and this check turns that into no row.
                            If drDebt.Item("DebtAmount") IsNot Convert.DBNull Then
                                Dim dbDebt As Double = CDbl(drDebt.Item("DebtAmount"))

                                sqlStr = "INSERT INTO payments (Acct, OperType, PartnerID, Qtty, [Mode], [Sign], [Date], UserID, ObjectID, [Type], TransactionNumber, EndDate, UserRealTime) " & _
                                         "VALUES  (?, ?, ?, ?, ?, ?, '" & mergedSale.SaleItemsList.Item(0).Date.ToString("yyyy-MM-dd") & "' , ?, ?, ?, ?, ?, GETDATE())"
                                ' The debt goes to the first item's customer under Type 1, with
                                ' Mode -1 and Sign 1, dated the merge day.
                                Dim parameter() As Object = {mergedSale.MaxDocNumber, 2, mergedSale.SaleItemsList.Item(0).CustomerID, dbDebt, -1, 1, cfg.ActiveUserID, mergedSale.SaleItemsList.Item(0).LocationID, 1, String.Empty, CDate(drDebt.Item("EndDate"))}
                                db.ExecuteNonQuerySpecial(sqlStr, parameter)
                            End If
                        End If

                        ' Each payment group becomes one row under the merged document and keeps
                        ' its original Type and PartnerID. For example, two documents paid 20 and
                        ' 30 with the same Type and partner become one payment of 50.
                        For Each drPayment As DataRow In dtPayments.Rows
                            sqlStr = "INSERT INTO payments (Acct, OperType, PartnerID, Qtty, [Mode], [Sign], [Date], UserID, ObjectID, [Type], TransactionNumber, EndDate, UserRealTime) " & _
                                     "VALUES  (?, ?, ?, ?, ?, ?, '" & mergedSale.SaleItemsList.Item(0).Date.ToString("yyyy-MM-dd") & "' , ?, ?, ?, ?, ?, GETDATE())"
                            Dim parameter() As Object = {mergedSale.MaxDocNumber, 2, CInt(drPayment.Item("PartnerID")), CDbl(drPayment.Item("PaidAmount")), 1, 1, cfg.ActiveUserID, mergedSale.SaleItemsList.Item(0).LocationID, CInt(drPayment.Item("Type")), String.Empty, CDate(drPayment.Item("EndDate"))}
                            db.ExecuteNonQuerySpecial(sqlStr, parameter)
                        Next

                        ' Receipts of the replaced documents are re-pointed to MaxDocNumber, the
                        ' same number the payments and merged operations now use.
                        sqlStr = "UPDATE ecrreceipts SET Acct = ? WHERE OperType IN (?, ?) AND Acct IN (" & String.Join(", ", docsToDelete) & ")"
                        db.ExecuteNonQuery(sqlStr, mergedSale.MaxDocNumber, 2, 16)
                    End If
                End If
                deletedDocs.AddRange(mergedSale.DocNumbersToDelete)

                ' Изтриване на старите записи
                sqlStr = "DELETE FROM operations WHERE ID IN (" & String.Join(", ", idsToDelete) & ")"
                db.ExecuteNonQuery(sqlStr)

                ' Вмъкване на новите записи
                For Each realSale In mergedSale.SaleItemsList
                    sqlStr = "INSERT INTO operations (OperType, Acct, PartnerID, ObjectID, OperatorID, GoodID, Qtty, Sign, PriceIn, PriceOut, VATIn, VATOut, Discount, CurrencyID, CurrencyRate, [Date], Lot, LotID, [Note], SrcDocID, UserID, UserRealTime) " & _
                             " VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, '" & realSale.Date.ToString("yyyy-MM-dd") & "', ?, ?, ?, ?, ?, GETDATE())"
                    ' Sales rows go back in as OperType 2 with Sign -1, under the same
                    ' MaxDocNumber as the payments above.
                    Dim parameter() As Object = {2, mergedSale.MaxDocNumber, realSale.CustomerID, realSale.LocationID, cfg.ActiveUserID, realSale.ItemID, realSale.Quantity, _
                                                 -1, realSale.PriceIn, realSale.PriceOut, realSale.VATIn, realSale.VATOut, realSale.Discount, 1, 1, realSale.LotName, realSale.LotID, " ", 0, cfg.ActiveUserID}
                    db.ExecuteNonQuerySpecial(sqlStr, parameter)

                Next

                curRecord += 1

            Next

            db.CommitTransaction()

        Catch ex As Exception
            db.RollBackTransaction()

            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Holds one merge group: its key, the merged items, the IDs of the original rows to delete,
    ''' the documents they came from, and the number the merged rows and payments receive. The lists
    ''' are created on first read and have no setters, so they are never Nothing.
    ''' </summary>
    Public Class MergeSalesHelper
        Private m_key As String
        Private listSaleItems As List(Of MergeSalesItem)
        Private m_idsToDelete As List(Of Integer)
        Private m_maxDocNumber As Integer
        Private m_docNumbersToDelete As List(Of Integer)

        Public Property Key() As String
            Get
                Return m_key
            End Get
            Set(ByVal value As String)
                m_key = value
            End Set
        End Property

        Public ReadOnly Property SaleItemsList() As List(Of MergeSalesItem)
            Get
                If listSaleItems Is Nothing Then
                    listSaleItems = New List(Of MergeSalesItem)
                End If

                Return listSaleItems
            End Get
        End Property


        Public ReadOnly Property IDsToDelete() As List(Of Integer)
            Get
                If m_idsToDelete Is Nothing Then
                    m_idsToDelete = New List(Of Integer)
                End If

                Return m_idsToDelete
            End Get
        End Property

        ''' <summary>
        ''' A plain setter that keeps whatever was assigned last, not a computed maximum. It holds
        ''' the highest number only because of the ordering in the merge queries.
        ''' </summary>
        Public Property MaxDocNumber() As Integer

            Get
                Return m_maxDocNumber
            End Get
            Set(ByVal value As Integer)
                m_maxDocNumber = value
            End Set

        End Property

        Public ReadOnly Property DocNumbersToDelete() As List(Of Integer)
            Get
                If m_docNumbersToDelete Is Nothing Then
                    m_docNumbersToDelete = New List(Of Integer)
                End If

                Return m_docNumbersToDelete
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Holds one merged line: the values of the first original row for a good within a group, with
    ''' Quantity raised by each later row for the same good.
    ''' </summary>
    Public Class MergeSalesItem
        Private m_Date As DateTime
        Private m_locationID As Integer
        Private m_customerID As Integer
        Private m_itemID As Integer
        Private m_qtty As Double
        Private m_priceIn As Double
        Private m_priceOut As Double
        Private m_vatIn As Double
        Private m_vatOut As Double
        Private m_discount As Double
        Private m_lot As String
        Private m_lotID As Integer

        Public Property [Date]() As DateTime
            Get
                Return m_Date
            End Get
            Set(ByVal value As DateTime)
                m_Date = value
            End Set
        End Property

        Public Property LocationID() As Integer
            Get
                Return m_locationID
            End Get
            Set(ByVal value As Integer)
                m_locationID = value
            End Set
        End Property

        Public Property CustomerID() As Integer
            Get
                Return m_customerID
            End Get
            Set(ByVal value As Integer)
                m_customerID = value
            End Set
        End Property

        Public Property ItemID() As Integer
            Get
                Return m_itemID
            End Get
            Set(ByVal value As Integer)
                m_itemID = value
            End Set
        End Property

        Public Property Quantity() As Double
            Get
                Return m_qtty
            End Get
            Set(ByVal value As Double)
                m_qtty = value
            End Set
        End Property

        Public Property PriceIn() As Double
            Get
                Return m_priceIn
            End Get
            Set(ByVal value As Double)
                m_priceIn = value
            End Set
        End Property

        Public Property PriceOut() As Double
            Get
                Return m_priceOut
            End Get
            Set(ByVal value As Double)
                m_priceOut = value
            End Set
        End Property

        Public Property VATIn() As Double
            Get
                Return m_vatIn
            End Get
            Set(ByVal value As Double)
                m_vatIn = value
            End Set
        End Property

        Public Property VATOut() As Double
            Get
                Return m_vatOut
            End Get
            Set(ByVal value As Double)
                m_vatOut = value
            End Set
        End Property

        Public Property Discount() As Double
            Get
                Return m_discount
            End Get
            Set(ByVal value As Double)
                m_discount = value
            End Set
        End Property

        Public Property LotName() As String
            Get
                Return m_lot
            End Get
            Set(ByVal value As String)
                m_lot = value
            End Set
        End Property

        Public Property LotID() As Integer
            Get
                Return m_lotID
            End Get
            Set(ByVal value As Integer)
                m_lotID = value
            End Set
        End Property


    End Class

    ''' <summary>
    ''' A document counts as paid when its payments for OperType 2 or 16, each Qtty multiplied by
    ''' Mode, sum to zero after rounding to 2 decimals. For example, a debt of 50 at Mode -1 paid by
    ''' 30 and 20 at Mode 1 gives -50 + 50 = 0, so the document is paid. With only 30 paid, the sum
    ''' is -20 and it is not. The result is cached per document number.
    ''' </summary>
    Private Shared Function IsDocumentPaid(ByRef db As Database, ByRef docPaymentStatus As Dictionary(Of Integer, Boolean), ByVal docNo As Integer) As Boolean
        If docPaymentStatus.ContainsKey(docNo) Then
            ' Ако плащанета за документа с този номер вече са проверявани, то резултатът се взема от хеш-таблицата
            Return docPaymentStatus.Item(docNo)
        Else
            ' Ако плащанета за документа с този номер не са проверявани, то се проверява, запаметява се в хеш-таблицата и се връща
            Dim sqlStr As String
            sqlStr = "SELECT ROUND(SUM(Qtty * Mode), 2) FROM payments WHERE OperType IN (?, ?) AND Acct = ? GROUP BY OperType, Acct"

            Dim pay As Double = CDbl(db.ExecuteScalar(sqlStr, 2, 16, docNo))

            ' Any balance other than zero counts as not paid, in either direction, so an overpaid
            ' document is not merged either.
            Dim isPaid As Boolean = (pay = 0)

            docPaymentStatus.Add(docNo, isPaid)

            Return isPaid
        End If
    End Function

    ''' <summary>
    ''' A sale counts as invoiced when the documents lookup for its Acct under OperType 2 or 16
    ''' returns anything other than Nothing. The answer is cached per document number, as in
    ''' IsDocumentPaid.
    ''' </summary>
    Private Shared Function IsSaleInvoiced(ByRef db As Database, ByRef docInvoiceStatus As Dictionary(Of Integer, Boolean), ByVal docNo As Integer) As Boolean
        If docInvoiceStatus.ContainsKey(docNo) Then
            ' Ако проверката еда ли е фактурирана продажба вече е проверавана, то резултатът се взема от хеш-таблицата
            Return docInvoiceStatus.Item(docNo)
        Else
            ' Ако проверката еда ли е фактурирана продажба вече НЕ е проверавана, то се проверява, 
            ' запаметява се в хеш-таблицата и се връща
            Dim sqlStr As String
            sqlStr = "SELECT InvoiceNumber FROM documents WHERE Acct = ? AND OperType IN (?, ?)"

            Dim invoiceNumber = db.ExecuteScalar(sqlStr, docNo, 2, 16)
            Dim isInvoiced As Boolean = (invoiceNumber IsNot Nothing)

            docInvoiceStatus.Add(docNo, isInvoiced)

            Return isInvoiced
        End If
    End Function

    ''' <summary>
    ''' Used with Array.ConvertAll to turn row IDs and document numbers into the text of SQL IN
    ''' lists.
    ''' </summary>
    Private Shared Function ConvertIntToString(ByVal intParameter As Integer) As String
        Return intParameter.ToString
    End Function

    ''' <summary>
    ''' Refreshes the message texts for the current UI language. On the first start only, it then
    ''' marks the server Started and starts the timer, and in WithServerStart mode it runs once and
    ''' stops.
    ''' </summary>
    Public Overrides Sub StartWorking()
        MyBase.StartWorking()

        If Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "bg" Then
            MsgDocsString = MsgDocsStringBG
            MsgString = MsgStringBG
            MsgProdString = MsgProdStringBG
            MsgSaleString = MsgSaleStringBG
        End If
        If Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "en" Then
            MsgString = MsgStringEN
            MsgProdString = MsgProdStringEN
            MsgSaleString = MsgSaleStringEN
            MsgDocsString = MsgDocsStringEN
        End If
        If Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ru" Then
            MsgString = MsgStringRU
            MsgDocsString = MsgDocsStringRU
            MsgProdString = MsgProdStringRU
            MsgSaleString = MsgSaleStringRU
        End If
        If Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ro" Then
            MsgString = MsgStringRO
            MsgDocsString = MsgDocsStringRO
            MsgProdString = MsgProdStringRO
            MsgSaleString = MsgSaleStringRO
        End If
        defString = Encoding.GetEncoding(GlobalData.EncodingDictionary.Item(ServerEncoding))


        Try
            ' Started is set before the timer starts and before the one-off run. The StopWorking
            ' call at the end of a WithServerStart run therefore finds it True and actually stops.
            If Not Started Then
                Started = True
                GlobalData.WHProInit(True)

                ' SendDataInterval is in minutes, e.g. 5 gives 300000 ms. In the other modes the
                ' timer ticks every second.
                myTimer.Interval = If(StartTypeSendData = StartTypes.Cycle, SendDataInterval * 60000, 1000)
                myTimer.Enabled = True
                myTimer.Start()


                ' WithServerStart does one run straight away and then stops the server.
                If StartTypeSendData = StartTypes.WithServerStart Then
                    CheckForOpertypesFromList()
                    CheckDates()
                    MergeOperations()

                    StopWorking()
                End If

                Managers.Logger.RegisterMessage(Me, "Started")
            End If
        Catch ex As Exception
            Managers.Logger.RegisterMessage(Me, ex)
            Me.StopWorking()
        End Try

        GC.Collect()
    End Sub

    ''' <summary>
    ''' Guarded by Started, so a second call does nothing. The timer stops before the base class is
    ''' stopped, and the state is then reported as Stopped.
    ''' </summary>
    Public Overrides Sub StopWorking()
        Try
            If Started Then
                Started = False

                myTimer.Stop()
                System.GC.Collect()

                MyBase.StopWorking()

                Managers.Logger.RegisterMessage(Me, "Stopped")
                Me.ServerActiveState = ServerActiveState.Stopped
            End If
        Catch ex As Exception
            Managers.Logger.RegisterMessage(Me, ex)
        End Try
        GC.Collect()
    End Sub

    ''' <summary>
    ''' The constructor calls this for its translation key before anything else is set up, which
    ''' works because it returns only the constant.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return SERVER_TYPE_NAME
    End Function
End Class
